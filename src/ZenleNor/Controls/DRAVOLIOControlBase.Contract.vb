' Resolves each concrete control's architecture contract during construction and records the
' outcome. It also declares the public change events, each with a raise helper that swallows
' exceptions from handlers. The constructor asks the architecture runtime about the runtime type.
' On success the state is ContractResolved; on failure the message is classified and then either
' thrown, when the runtime's fail-fast switch is on, or reported as a diagnostic. The fields are
' ReadOnly, so the outcome is fixed for the life of the object.
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.Controls
    Partial Public MustInherit Class DRAVOLIOControlBase
        Implements Architecture.IMASArchitecturalComponent
        Implements IDisposable

        'Architecture binding resolved once for concrete controls and cached for the live control lifetime.
        Private ReadOnly _architectureContract As Architecture.DRAVOLIOResolvedComponentContract
        ''' <summary>
        ''' Assigned once in the constructor; HasArchitectureContract compares it with
        ''' ContractResolved.
        ''' </summary>
        Private ReadOnly _architectureValidationState As DRAVOLIOControlArchitectureValidationState
        ''' <summary>
        ''' Nothing after a successful resolution; otherwise the probe's message, or a default text
        ''' when the probe gave none.
        ''' </summary>
        Private ReadOnly _architectureValidationMessage As String

        Friend ReadOnly Property ArchitectureContract As Architecture.DRAVOLIOResolvedComponentContract
            Get
                Return _architectureContract
            End Get
        End Property

        'Caches architecture validation result for compatibility, tests, and diagnostics.
        Public ReadOnly Property HasArchitectureContract As Boolean
            Get
                ' MissingRegistration and InvalidContract both report False here.
                Return _architectureValidationState = DRAVOLIOControlArchitectureValidationState.ContractResolved
            End Get
        End Property

        Friend ReadOnly Property ArchitectureValidationState As DRAVOLIOControlArchitectureValidationState
            Get
                Return _architectureValidationState
            End Get
        End Property

        'Stores construction-time architecture validation diagnostics without requiring a running editor runtime.
        Public ReadOnly Property ArchitectureValidationMessage As String
            Get
                Return _architectureValidationMessage
            End Get
        End Property

        ''' <summary>
        ''' Me.GetType() reports the concrete subclass even though this base constructor runs before
        ''' the derived constructor body.
        ''' </summary>
        Protected Sub New()
            'Resolve the declared architecture contract immediately so concrete DRAVOLIO controls cannot drift away from architecture metadata.
            Dim resolvedContract As Architecture.DRAVOLIOResolvedComponentContract = Nothing
            Dim probeFailureMessage As String = Nothing
            If Architecture.DRAVOLIOArchitectureRuntime.TryResolveContractForConstruction(Me.GetType(), resolvedContract, probeFailureMessage) Then
                _architectureContract = resolvedContract
                _architectureValidationState = DRAVOLIOControlArchitectureValidationState.ContractResolved
                _architectureValidationMessage = Nothing
                Return
            End If

            _architectureContract = Nothing
            ' The default text means the stored message and the classifier below never get Nothing
            ' from a failed probe.
            _architectureValidationMessage = If(
                probeFailureMessage,
                "Architecture construction probe failed.")
            _architectureValidationState = ClassifyConstructionProbeFailure(_architectureValidationMessage)

            ' With fail-fast on, the exception leaves the constructor and the object is never
            ' returned to its creator.
            If Architecture.DRAVOLIOArchitectureRuntime.FailFastOnConstructionProbeFailure Then
                'Runtime/Test environments may enable fail-fast to catch registration drift during startup.
                Throw New InvalidOperationException(_architectureValidationMessage)
            End If

            ' With fail-fast off, construction carries on with a Nothing contract and the failure
            ' is only logged.
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(New InvalidOperationException(_architectureValidationMessage), "DRAVOLIOControlBase.ConstructionProbe")
        End Sub

        'Classifies probe failures so registration bootstrap gaps stay diagnosable without entering recovery mode.
        Private Shared Function ClassifyConstructionProbeFailure(message As String) As DRAVOLIOControlArchitectureValidationState
            ' Case-insensitive substring match. For example, "Type NOT REGISTERED in catalog"
            ' gives MissingRegistration, while any other text, or Nothing, gives InvalidContract.
            If message IsNot Nothing AndAlso
               message.IndexOf("not registered", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return DRAVOLIOControlArchitectureValidationState.MissingRegistration
            End If

            Return DRAVOLIOControlArchitectureValidationState.InvalidContract
        End Function

        Public Event TextChanged As EventHandler

        ''' <summary>
        ''' Every Raise*Safe helper catches exceptions from handlers, so the state change that
        ''' raised the event completes. As with any multicast RaiseEvent, a throwing handler stops
        ''' the handlers after it.
        ''' </summary>
        Private Sub RaiseTextChangedSafe()
            Try
                RaiseEvent TextChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.TextChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Public Event GotFocus As EventHandler
        ''' <summary>
        ''' Called from SetKeyboardFocusInternal after OnGotKeyboardFocus has run.
        ''' </summary>
        Private Sub RaiseGotFocusSafe()
            Try
                RaiseEvent GotFocus(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.GotFocus", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Public Event LostFocus As EventHandler
        Private Sub RaiseLostFocusSafe()
            Try
                RaiseEvent LostFocus(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.LostFocus", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Public Event EnabledChanged As EventHandler
        Private Sub RaiseEnabledChangedSafe()
            Try
                RaiseEvent EnabledChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.EnabledChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Public Event VisibleChanged As EventHandler
        Private Sub RaiseVisibleChangedSafe()
            Try
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.VisibleChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Public Event BoundsChanged As EventHandler
        ''' <summary>
        ''' Raised from SetLayoutPlacementInternal only when the outer bounds actually change.
        ''' </summary>
        Private Sub RaiseBoundsChangedSafe()
            Try
                RaiseEvent BoundsChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.BoundsChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub
    End Class
End Namespace
