' Holds the shield settings an application dialog asks for and translates them into the float
' runtime's shield options. Callers set a mode, a reason and allow flags. ToFloatShieldOptions
' copies each flag across unchanged and maps the mode and reason by explicit Select Case, so any
' value without a matching case becomes None on the float side. Clone gives an independent copy,
' because every property is an enum or a Boolean.
Imports ZenleNor.FloatRuntime

Namespace ZenleNor.Application
Public NotInheritable Class DRAVOLIOApplicationDialogShieldOptions
    ''' <summary>
    ''' Created once per type with mode None and the property defaults. The None property returns
    ''' this same instance on every read, so a change made through it is seen by every later reader;
    ''' Clone gives a separate copy.
    ''' </summary>
    Private Shared _None As New DRAVOLIOApplicationDialogShieldOptions(DRAVOLIOApplicationDialogShieldMode.None)
    Public Shared ReadOnly Property None As DRAVOLIOApplicationDialogShieldOptions
        Get
            Return _None
        End Get
    End Property

    Public Property Mode As DRAVOLIOApplicationDialogShieldMode
    Public Property Reason As DRAVOLIOApplicationDialogShieldReason = DRAVOLIOApplicationDialogShieldReason.None
    ''' <summary>
    ''' With these defaults only cancel is allowed, and escape, outside dismiss, replace, close-all
    ''' and higher-layer blocking all start off.
    ''' </summary>
    Public Property AllowCancel As Boolean = True
    Public Property AllowEscape As Boolean = False
    Public Property AllowOutsideDismiss As Boolean = False
    Public Property AllowReplace As Boolean = False
    Public Property AllowCloseAll As Boolean = False
    Public Property BlockHigherLayer As Boolean = False

    Public Sub New(mode As DRAVOLIOApplicationDialogShieldMode)
        Me.Mode = mode
    End Sub

    ''' <summary>
    ''' Copies all eight settable values, so changing the clone leaves the original untouched.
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

    ''' <summary>
    ''' Six of the eight values pass through as they are; mode and reason go through the mapping
    ''' helpers below.
    ''' </summary>
    Friend Function ToFloatShieldOptions() As DRAVOLIOFloatShieldOptions
        Return New DRAVOLIOFloatShieldOptions(ToFloatShieldMode(Mode)) With {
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
    ''' Maps by member name, not by numeric value, so the two enums do not need matching underlying
    ''' numbers. For example, DecisionRequired maps to the float DecisionRequired.
    ''' </summary>
    Private Shared Function ToFloatShieldMode(mode As DRAVOLIOApplicationDialogShieldMode) As DRAVOLIOFloatShieldMode
        Select Case mode
            Case DRAVOLIOApplicationDialogShieldMode.Soft
                Return DRAVOLIOFloatShieldMode.Soft
            Case DRAVOLIOApplicationDialogShieldMode.DecisionRequired
                Return DRAVOLIOFloatShieldMode.DecisionRequired
            Case DRAVOLIOApplicationDialogShieldMode.SystemLocked
                Return DRAVOLIOFloatShieldMode.SystemLocked
            ' Covers None and any value not listed above, including an integer cast to the enum
            ' that names no member.
            Case Else
                Return DRAVOLIOFloatShieldMode.None
        End Select
    End Function

    ''' <summary>
    ''' Maps the five named reasons one-to-one; everything else, None included, falls through to the
    ''' float None.
    ''' </summary>
    Private Shared Function ToFloatShieldReason(reason As DRAVOLIOApplicationDialogShieldReason) As DRAVOLIOFloatShieldReason
        Select Case reason
            Case DRAVOLIOApplicationDialogShieldReason.RequiresUserDecision
                Return DRAVOLIOFloatShieldReason.RequiresUserDecision
            Case DRAVOLIOApplicationDialogShieldReason.CriticalConfirmation
                Return DRAVOLIOFloatShieldReason.CriticalConfirmation
            Case DRAVOLIOApplicationDialogShieldReason.InProgressOperation
                Return DRAVOLIOFloatShieldReason.InProgressOperation
            Case DRAVOLIOApplicationDialogShieldReason.PreventDataLoss
                Return DRAVOLIOFloatShieldReason.PreventDataLoss
            Case DRAVOLIOApplicationDialogShieldReason.OwnedModalFlow
                Return DRAVOLIOFloatShieldReason.OwnedModalFlow
            Case Else
                Return DRAVOLIOFloatShieldReason.None
        End Select
    End Function
End Class
End Namespace
