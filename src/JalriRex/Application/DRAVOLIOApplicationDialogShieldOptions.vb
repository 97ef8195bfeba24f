' Describes how a dialog blocks the rest of the window: a mode, a reason and seven permission
' flags, with a shared None preset. Callers build or Clone an instance and set its properties. The
' bridge then calls ToFloatShieldOptions, which maps the mode and the reason through two private
' Select Case lookups and copies the flags across unchanged. Any mode or reason without a matching
' case becomes None on the float side.
Imports FloatRuntime = JalriRex.FloatRuntime

Namespace JalriRex.Application
    ''' <summary>
    ''' SDK-facing dialog shield options. It does not depend on a component tree.
    ''' Internal bridge code maps it to the existing FloatRuntime shield model.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationDialogShieldOptions

        ''' <summary>
        ''' Built once, with mode None and every other property at its initializer: AllowCancel
        ''' True, the other flags False and reason None.
        ''' </summary>
        Private Shared _None As New DRAVOLIOApplicationDialogShieldOptions(DRAVOLIOApplicationDialogShieldMode.None)

        ''' <summary>
        ''' Every call returns the same shared instance, so setting a property on it changes it for
        ''' every caller; use Clone to get a separate copy to edit.
        ''' </summary>
        Public Shared ReadOnly Property None As DRAVOLIOApplicationDialogShieldOptions
            Get
                Return _None
            End Get
        End Property

        Public Property Mode As DRAVOLIOApplicationDialogShieldMode
        Public Property Reason As DRAVOLIOApplicationDialogShieldReason = DRAVOLIOApplicationDialogShieldReason.None
        Public Property AllowCancel As Boolean = True
        Public Property AllowEscape As Boolean = False
        Public Property AllowOutsideDismiss As Boolean = False
        Public Property AllowReplace As Boolean = False
        Public Property AllowCloseAll As Boolean = False
        Public Property BlockHigherLayer As Boolean = False

        ''' <summary>
        ''' Only the mode is required; the other properties keep their initializers until the caller
        ''' overrides them.
        ''' </summary>
        Public Sub New(mode As DRAVOLIOApplicationDialogShieldMode)
            Me.Mode = mode
        End Sub

        ''' <summary>
        ''' Copies all eight properties into a new instance. A property added to this class must
        ''' also be added here and in ToFloatShieldOptions, or copies and bridged options will
        ''' quietly fall back to its default.
        ''' </summary>
        Public Function Clone() As DRAVOLIOApplicationDialogShieldOptions
            Return New DRAVOLIOApplicationDialogShieldOptions(Mode) With {
                .Reason = Reason,
                .AllowCancel = AllowCancel,
                .AllowEscape = AllowEscape,
                .AllowOutsideDismiss = AllowOutsideDismiss,
                .AllowReplace = AllowReplace,
                .AllowCloseAll = AllowCloseAll,
                .BlockHigherLayer = BlockHigherLayer
            }
        End Function

        Friend Function ToFloatShieldOptions() As FloatRuntime.DRAVOLIOFloatShieldOptions
            Return New FloatRuntime.DRAVOLIOFloatShieldOptions(ToFloatShieldMode(Mode)) With {
                .Reason = ToFloatShieldReason(Reason),
                .AllowCancel = AllowCancel,
                .AllowEscape = AllowEscape,
                .AllowOutsideDismiss = AllowOutsideDismiss,
                .AllowReplace = AllowReplace,
                .AllowCloseAll = AllowCloseAll,
                .BlockHigherLayer = BlockHigherLayer
            }
        End Function

        ''' <summary>
        ''' Soft, DecisionRequired and SystemLocked map by name. None, and any integer cast to the
        ''' enum that matches no named member, fall through to the float None mode.
        ''' </summary>
        Private Shared Function ToFloatShieldMode(mode As DRAVOLIOApplicationDialogShieldMode) As FloatRuntime.DRAVOLIOFloatShieldMode
            Select Case mode
                Case DRAVOLIOApplicationDialogShieldMode.Soft
                    Return FloatRuntime.DRAVOLIOFloatShieldMode.Soft
                Case DRAVOLIOApplicationDialogShieldMode.DecisionRequired
                    Return FloatRuntime.DRAVOLIOFloatShieldMode.DecisionRequired
                Case DRAVOLIOApplicationDialogShieldMode.SystemLocked
                    Return FloatRuntime.DRAVOLIOFloatShieldMode.SystemLocked
                Case Else
                    Return FloatRuntime.DRAVOLIOFloatShieldMode.None
            End Select
        End Function

        ''' <summary>
        ''' Five reasons map one-to-one by name; everything else, including None, becomes the float
        ''' None reason.
        ''' </summary>
        Private Shared Function ToFloatShieldReason(reason As DRAVOLIOApplicationDialogShieldReason) As FloatRuntime.DRAVOLIOFloatShieldReason
            Select Case reason
                Case DRAVOLIOApplicationDialogShieldReason.RequiresUserDecision
                    Return FloatRuntime.DRAVOLIOFloatShieldReason.RequiresUserDecision
                Case DRAVOLIOApplicationDialogShieldReason.CriticalConfirmation
                    Return FloatRuntime.DRAVOLIOFloatShieldReason.CriticalConfirmation
                Case DRAVOLIOApplicationDialogShieldReason.InProgressOperation
                    Return FloatRuntime.DRAVOLIOFloatShieldReason.InProgressOperation
                Case DRAVOLIOApplicationDialogShieldReason.PreventDataLoss
                    Return FloatRuntime.DRAVOLIOFloatShieldReason.PreventDataLoss
                Case DRAVOLIOApplicationDialogShieldReason.OwnedModalFlow
                    Return FloatRuntime.DRAVOLIOFloatShieldReason.OwnedModalFlow
                Case Else
                    Return FloatRuntime.DRAVOLIOFloatShieldReason.None
            End Select
        End Function

    End Class
End Namespace
