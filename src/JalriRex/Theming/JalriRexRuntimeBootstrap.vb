' Runs one-time startup for theming: theme core setup, architecture validation, a contract check
' that can throw, two diagnostic report writes whose output paths are discarded, and icon catalog
' registration.
Imports JalriRex.Architecture

Namespace JalriRex.Theming

Friend NotInheritable Class JalriRexRuntimeBootstrap

  Private Sub New()
  End Sub

  Private Shared _initialized As Boolean
  Private Shared ReadOnly _gate As New Object()

  Public Shared Sub EnsureInitialized()
    If _initialized Then Exit Sub

    ' This is a double-checked lock. The flag is set only after every step succeeds, so a throw
    ' leaves it false and the next call retries the whole sequence.
    SyncLock _gate
      If _initialized Then Exit Sub

      ThemeManager.EnsureInitializedCore()
      DRAVOLIOArchitectureRuntime.EnsureValidated()
      DRAVOLIOContractConsumptionGuard.ValidateOrThrow()

      Dim reportPath As String = Nothing
      Dim jsonPath As String = Nothing
      DRAVOLIOArchitectureRuntime.TryWriteDiagnosticsReport(reportPath, jsonPath, Nothing, Nothing)

      Dim deepReportPath As String = Nothing
      Dim deepJsonPath As String = Nothing
      DRAVOLIOArchitectureDeepDiagnostics.TryWriteReport(deepReportPath, deepJsonPath)

      JalriRex.Icons.DRAVOLIOSvgProjectIconProvider.RegisterDefaultCatalog()
      _initialized = True
    End SyncLock
  End Sub

End Class

End Namespace
