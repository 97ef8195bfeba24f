' Gates access to architecture contracts behind a one-time validation pass. EnsureValidated resets
' the descriptor cache, runs the validator, and then builds the cache. Only after all three
' succeed does it set the flag that lets later calls skip the work. GetDescriptor,
' TryGetDescriptor, the Resolve paths and the render-scope factories call it first, so the first
' of them to run bears the cost and surfaces any validation failure as an
' InvalidOperationException. Throwing methods have Try twins that report failure through a Boolean
' and ByRef outputs. ResetForTests clears the flag, the strict-mode setting, the cache and the
' registry under the same lock.
Option Strict On
Option Explicit On

Imports System.Text
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Architecture

    Friend NotInheritable Class DRAVOLIOArchitectureRuntime

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Shared by EnsureValidated and ResetForTests, so a reset cannot interleave with a
        ''' validation pass that is half done.
        ''' </summary>
        Private Shared ReadOnly _gate As New Object
        ''' <summary>
        ''' Becomes True only once validation and the cache build have both succeeded. If
        ''' ValidateOrThrow throws, it stays False and the next call retries the whole sequence.
        ''' </summary>
        Private Shared _validated As Boolean

        ''' <summary>
        ''' Written without taking _gate. ResetForTests puts it back to False together with the rest
        ''' of the shared state.
        ''' </summary>
        Friend Shared Property FailFastOnConstructionProbeFailure As Boolean = False

        Friend Shared Sub EnsureValidated()

            ' This fast path reads the flag without locking. The flag is checked again inside the
            ' lock because another thread may have finished validating while this one waited.
            If _validated Then Return

            SyncLock _gate

                If _validated Then Return

                ' The cache is cleared before validation, and EnsureBuilt runs only after
                ' ValidateOrThrow returns normally. When validation throws, the cache is left
                ' reset and unbuilt.
                DRAVOLIODescriptorCache.Reset()
                ValidateOrThrow()
                DRAVOLIODescriptorCache.EnsureBuilt()
                _validated = True

            End SyncLock

        End Sub

        ''' <summary>
        ''' Clears the state that drives first-use validation, so the next EnsureValidated repeats
        ''' the full reset, validate and build sequence.
        ''' </summary>
        Friend Shared Sub ResetForTests()
            SyncLock _gate
                _validated = False
                FailFastOnConstructionProbeFailure = False
                DRAVOLIODescriptorCache.Reset()
                DRAVOLIOComponentRegistry.ResetForTests()
            End SyncLock
        End Sub

        Friend Shared Sub ConfigureConstructionProbeStrictMode(enabled As Boolean)
            FailFastOnConstructionProbeFailure = enabled
        End Sub


        Friend Shared Function GetDescriptor(componentType As Type) As DRAVOLIOComponentDescriptor

            ' The argument is checked before validation is triggered, so a Nothing type fails
            ' without running the validator.
            If componentType Is Nothing Then Throw New ArgumentNullException(NameOf(componentType))

            EnsureValidated()

            Return DRAVOLIODescriptorCache.GetRegistered(componentType)

        End Function

        Friend Shared Function TryGetDescriptor(componentType As Type,
                                            ByRef descriptor As DRAVOLIOComponentDescriptor) As Boolean

            ' The out value is cleared up front, and a Nothing type returns False without running
            ' validation.
            descriptor = Nothing
            If componentType Is Nothing Then Return False

            EnsureValidated()
            Return DRAVOLIODescriptorCache.TryGetRegistered(componentType, descriptor)

        End Function

        ''' <summary>
        ''' Builds the cache but never calls ValidateOrThrow, so this probe can run before full
        ''' validation has happened. It also skips AssertConsumable, unlike TryResolve. A Nothing
        ''' type, an unregistered type, a Nothing contract and any exception all come back as False
        ''' with a message.
        ''' </summary>
        Friend Shared Function TryResolveContractForConstruction(componentType As Type,
                                                                 ByRef resolved As DRAVOLIOResolvedComponentContract,
                                                                 ByRef errorMessage As String) As Boolean

            resolved = Nothing
            errorMessage = Nothing

            If componentType Is Nothing Then
                errorMessage = "Component type is Nothing."
                Return False
            End If

            Try

                DRAVOLIODescriptorCache.EnsureBuilt()

                Dim descriptor As DRAVOLIOComponentDescriptor = Nothing
                If Not DRAVOLIODescriptorCache.TryGetRegistered(componentType, descriptor) Then
                    errorMessage = "Architectural component is not registered for construction probe: " & componentType.FullName
                    Return False
                End If

                resolved = DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(descriptor)

                If resolved Is Nothing Then
                    errorMessage = "Architecture construction probe returned no contract for component type: " & componentType.FullName
                    Return False
                End If

                Return True

            Catch ex As Exception

                ' The exception text becomes the error message, and the exception goes to the
                ' silencer instead of propagating. resolved is forced back to Nothing so a False
                ' result never carries a contract.
                errorMessage = ex.Message
                resolved = Nothing
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "ArchitectureRuntime.ConstructionProbe", "TryResolveContractForConstruction")
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Has the same behaviour as ValidateComponentOrThrow, including its exceptions.
        ''' </summary>
        Friend Shared Function AdmitComponentOrThrow(component As IMASArchitecturalComponent) As DRAVOLIOResolvedComponentContract
            Return ValidateComponentOrThrow(component)
        End Function

        Friend Shared Function ValidateComponentOrThrow(component As IMASArchitecturalComponent) _
            As DRAVOLIOResolvedComponentContract

            If component Is Nothing Then Throw New ArgumentNullException(NameOf(component))

            ' Validates through the guard rather than the descriptor cache and does not call
            ' EnsureValidated. Both a Nothing result and a failing AssertConsumable end in an
            ' exception.
            Dim resolved = DRAVOLIOArchitectureGuard.ValidateComponent(component)
            If resolved Is Nothing Then Throw New InvalidOperationException("Architecture validation returned no contract for component instance: " & component.GetType().FullName)
            resolved.AssertConsumable()
            Return resolved
        End Function

        Friend Shared Function ValidateComponentTypeOrThrow(componentType As Type) _
            As DRAVOLIOResolvedComponentContract

            If componentType Is Nothing Then Throw New ArgumentNullException(NameOf(componentType))

            ' Type-based counterpart of ValidateComponentOrThrow: it also goes through the guard
            ' and throws when the guard returns Nothing or the contract is not consumable.
            Dim resolved = DRAVOLIOArchitectureGuard.ValidateComponentType(componentType)
            If resolved Is Nothing Then Throw New InvalidOperationException("Architecture validation returned no contract for component type: " & componentType.FullName)
            resolved.AssertConsumable()
            Return resolved
        End Function

        Friend Shared Function TryValidateComponentType(componentType As Type,
                                                        ByRef resolved As DRAVOLIOResolvedComponentContract,
                                                        ByRef errorMessage As String) As Boolean
            resolved = Nothing
            errorMessage = Nothing

            If componentType Is Nothing Then
                errorMessage = "Component type is Nothing."
                Return False
            End If

            ' When the guard reports failure, its own error message is kept and only resolved is
            ' cleared.
            If Not DRAVOLIOArchitectureGuard.TryValidateComponentType(componentType, resolved, errorMessage) Then
                resolved = Nothing
                Return False
            End If

            If resolved Is Nothing Then
                errorMessage = "Architecture validation returned no contract for component type: " & componentType.FullName
                Return False
            End If

            Try
                resolved.AssertConsumable()
                Return True
            Catch ex As InvalidOperationException
                errorMessage = ex.Message
                resolved = Nothing
                Return False
            End Try
        End Function

        Friend Shared Function Resolve(component As IMASArchitecturalComponent) As DRAVOLIOResolvedComponentContract

            If component Is Nothing Then Throw New ArgumentNullException(NameOf(component))

            ' The lookup uses the instance's runtime type, so a derived instance is looked up
            ' under its own type, not a base type.
            Return ResolveContractOrThrow(component.GetType())

        End Function

        Friend Shared Function Resolve(componentType As Type) As DRAVOLIOResolvedComponentContract
            Return ResolveContractOrThrow(componentType)
        End Function

        Friend Shared Function TryResolve(componentType As Type,
                                          ByRef resolved As DRAVOLIOResolvedComponentContract) As Boolean

            resolved = Nothing
            If componentType Is Nothing Then Return False

            ' May still throw if first-use validation fails. After that, an unregistered type
            ' returns False rather than throwing.
            EnsureValidated()

            Dim descriptor As DRAVOLIOComponentDescriptor = Nothing
            If Not DRAVOLIODescriptorCache.TryGetRegistered(componentType, descriptor) Then Return False

            Try

                resolved = DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(descriptor)
                If resolved Is Nothing Then Return False
                resolved.AssertConsumable()
                Return True

            Catch ex As InvalidOperationException

                resolved = Nothing
                Return False

            End Try

        End Function


        Friend Shared Function ResolveContractOrThrow(componentType As Type) _
            As DRAVOLIOResolvedComponentContract

            If componentType Is Nothing Then Throw New ArgumentNullException(NameOf(componentType))

            EnsureValidated()

            ' GetRegistered runs first, so an unregistered type fails there. A Nothing contract
            ' from the resolver becomes the InvalidOperationException below.
            Dim resolved =
            DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(
            DRAVOLIODescriptorCache.GetRegistered(componentType))
            If resolved Is Nothing Then Throw New InvalidOperationException("No architecture contract registered for component type: " & componentType.FullName)
            resolved.AssertConsumable()

            Return resolved

        End Function

        Friend Shared Function CreateRenderScope(rendererName As String,
                                                 contract As DRAVOLIOResolvedComponentContract,
                                                 ParamArray requiredLayers As DRAVOLIORenderLayer()) As DRAVOLIOContractRenderScope
            ' Validation runs before the scope is created. Argument checks are left to
            ' DRAVOLIOContractRenderScope.
            EnsureValidated()
            Return DRAVOLIOContractRenderScope.ForRenderer(rendererName, contract, requiredLayers)
        End Function

        Friend Shared Function CreateRenderScopeForComponent(rendererName As String,
                                                             contract As DRAVOLIOResolvedComponentContract,
                                                             expectedComponentType As Type,
                                                             ParamArray requiredLayers As DRAVOLIORenderLayer()) As DRAVOLIOContractRenderScope
            EnsureValidated()
            Return DRAVOLIOContractRenderScope.ForComponent(rendererName, contract, expectedComponentType, requiredLayers)
        End Function

        ''' <summary>
        ''' The generic overload takes the expected component type from TComponent instead of a Type
        ''' argument.
        ''' </summary>
        Friend Shared Function CreateRenderScopeForComponent(Of TComponent As IMASArchitecturalComponent)(
            rendererName As String,
            contract As DRAVOLIOResolvedComponentContract,
            ParamArray requiredLayers As DRAVOLIORenderLayer()) As DRAVOLIOContractRenderScope
            EnsureValidated()
            Return DRAVOLIOContractRenderScope.ForComponent(Of TComponent)(rendererName, contract, requiredLayers)
        End Function


        ''' <summary>
        ''' A Nothing, empty or whitespace fileName falls back to "DRAVOLIOArchitectureDiagnostics.log".
        ''' directoryPath is passed through unchanged, including Nothing.
        ''' </summary>
        Friend Shared Function WriteDiagnosticsReport(Optional directoryPath As String = Nothing,
                                                      Optional fileName As String = Nothing) As String

            ' A whitespace-only name such as "  " also takes the default file name.
            If String.IsNullOrWhiteSpace(fileName) Then
                Return DRAVOLIOArchitectureDiagnostics.WriteStartupReport(directoryPath, "DRAVOLIOArchitectureDiagnostics.log")
            End If
            Return DRAVOLIOArchitectureDiagnostics.WriteStartupReport(directoryPath, fileName)

        End Function

        ''' <summary>
        ''' Uses the same file-name fallback as WriteDiagnosticsReport. The out values are set by
        ''' DRAVOLIOArchitectureDiagnostics.
        ''' </summary>
        Friend Shared Function TryWriteDiagnosticsReport(ByRef writtenPath As String,
                                                         ByRef errorMessage As String,
                                                         Optional directoryPath As String = Nothing,
                                                         Optional fileName As String = Nothing) As Boolean

            ' Uses the same default file name as WriteDiagnosticsReport and applies the same
            ' whitespace check.
            If String.IsNullOrWhiteSpace(fileName) Then
                Return DRAVOLIOArchitectureDiagnostics.TryWriteStartupReport(writtenPath, errorMessage, directoryPath, "DRAVOLIOArchitectureDiagnostics.log")
            End If

            Return DRAVOLIOArchitectureDiagnostics.TryWriteStartupReport(writtenPath, errorMessage, directoryPath, fileName)

        End Function

        Private Shared Sub ValidateOrThrow()
            Dim result = DRAVOLIOArchitectureValidator.Validate()
            ' A Nothing result passes silently. Otherwise only issues of Error severity go into
            ' the message: one header line, then one "- " line per error. For example, two errors
            ' and one warning yield three lines.
            If result IsNot Nothing AndAlso result.HasErrors Then
                Dim sb As New StringBuilder
                sb.AppendLine("DRAVOLIOArchitectureContractSystem validation failed:")
                For Each issue In result.Issues
                    If issue IsNot Nothing AndAlso issue.Severity = DRAVOLIOArchitectureValidationSeverity.Error Then
                        sb.AppendLine("- " & issue.ToString())
                    End If
                Next
                Throw New InvalidOperationException(sb.ToString())
            End If
        End Sub

    End Class

End Namespace
