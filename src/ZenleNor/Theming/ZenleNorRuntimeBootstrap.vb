' Performs one-time, process-wide startup for the library at two levels, guarded by one shared
' lock and two static flags. EnsureCoreInitialized only initializes ThemeManager.
' EnsureInitialized runs core initialization, then architecture and contract validation,
' diagnostics logging setup, optional report writing and icon catalog registration. These steps
' are driven by the static options class below, which must be configured before the first full
' initialization.
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.Icons

Namespace ZenleNor.Theming

    Friend NotInheritable Class ZenleNorRuntimeBootstrap

        Private Shared _coreInitialized As Boolean
        Private Shared _fullInitialized As Boolean
        Private Shared ReadOnly _gate As New Object()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The flag is checked before and again inside the lock, so concurrent callers initialize
        ''' ThemeManager once. The flag is set only after the call returns, so an initialization
        ''' that throws is retried on the next call.
        ''' </summary>
        Friend Shared Sub EnsureCoreInitialized()
            If _coreInitialized Then
                Return
            End If

            SyncLock _gate
                If _coreInitialized Then
                    Return
                End If

                ThemeManager.EnsureInitializedCore()
                _coreInitialized = True
            End SyncLock
        End Sub

        Friend Shared Sub EnsureInitialized()
            If _fullInitialized Then
                Return
            End If

            SyncLock _gate
                If _fullInitialized Then
                    Return
                End If

                ' SyncLock on the same object is re-entrant for the same thread, so taking _gate
                ' again inside EnsureCoreInitialized does not deadlock.
                EnsureCoreInitialized()

                ' If either validation throws, _fullInitialized stays False and the next call
                ' repeats the whole sequence, while core initialization stays done.
                DRAVOLIOArchitectureRuntime.EnsureValidated()
                DRAVOLIOContractConsumptionGuard.ValidateOrThrow()

                DRAVOLIOExceptionSilencer.DiagnosticsDiskLoggingEnabled =
                    ZenleNorRuntimeBootstrapOptions.EnableDiagnosticsDiskLogging

                If ZenleNorRuntimeBootstrapOptions.WriteArchitectureReportsOnStartup Then
                    Dim jsonPath As String = Nothing
                    Dim textPath As String = Nothing
                    ' The returned paths are not used; only the write itself matters here.
                    DRAVOLIOArchitectureRuntime.TryWriteDiagnosticsReport(jsonPath, textPath, Nothing, Nothing)
                End If

                If ZenleNorRuntimeBootstrapOptions.WriteDeepArchitectureReportsOnStartup Then
                    Dim jsonPath As String = Nothing
                    Dim textPath As String = Nothing
                    DRAVOLIOArchitectureDeepDiagnostics.TryWriteReport(jsonPath, textPath)
                End If

                If ZenleNorRuntimeBootstrapOptions.RegisterDefaultIconCatalogOnStartup Then
                    DRAVOLIOSvgProjectIconProvider.RegisterDefaultCatalog()
                End If

                _fullInitialized = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Only clears the two flags, so the next calls rerun every initialization step.
        ''' </summary>
        Friend Shared Sub ResetForTests()
            SyncLock _gate
                _coreInitialized = False
                _fullInitialized = False
            End SyncLock
        End Sub

    End Class

    Friend NotInheritable Class ZenleNorRuntimeBootstrapOptions
        Friend Shared Property WriteArchitectureReportsOnStartup As Boolean = False
        Friend Shared Property WriteDeepArchitectureReportsOnStartup As Boolean = False
        Friend Shared Property RegisterDefaultIconCatalogOnStartup As Boolean = True
        Friend Shared Property EnableDiagnosticsDiskLogging As Boolean = False

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The options are read when EnsureInitialized runs, so changes made after full
        ''' initialization do not reach those startup steps unless ResetForTests clears the flags.
        ''' </summary>
        Friend Shared Sub Configure(writeArchitectureReportsOnStartup As Boolean,
                                    writeDeepArchitectureReportsOnStartup As Boolean,
                                    registerDefaultIconCatalogOnStartup As Boolean,
                                    enableDiagnosticsDiskLogging As Boolean)
            ZenleNorRuntimeBootstrapOptions.WriteArchitectureReportsOnStartup = writeArchitectureReportsOnStartup
            ZenleNorRuntimeBootstrapOptions.WriteDeepArchitectureReportsOnStartup = writeDeepArchitectureReportsOnStartup
            ZenleNorRuntimeBootstrapOptions.RegisterDefaultIconCatalogOnStartup = registerDefaultIconCatalogOnStartup
            ZenleNorRuntimeBootstrapOptions.EnableDiagnosticsDiskLogging = enableDiagnosticsDiskLogging
        End Sub

        ''' <summary>
        ''' Restores the same values the property initializers set.
        ''' </summary>
        Friend Shared Sub ResetToDefaults()
            WriteArchitectureReportsOnStartup = False
            WriteDeepArchitectureReportsOnStartup = False
            RegisterDefaultIconCatalogOnStartup = True
            EnableDiagnosticsDiskLogging = False
        End Sub

    End Class

End Namespace
