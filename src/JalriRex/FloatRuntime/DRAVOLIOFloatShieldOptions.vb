' Describes a shield for a float: its mode and reason, plus flags for cancel, escape, outside
' dismissal, replacement, close-all, and blocking higher layers. Clone passes the mode through the
' constructor and then copies every other property.
Namespace JalriRex.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatShieldOptions
        ''' <summary>
        ''' A shared instance with mode None. Its properties stay settable, and request copies clone
        ''' it rather than share it.
        ''' </summary>
        Public Shared ReadOnly Property None As DRAVOLIOFloatShieldOptions = New DRAVOLIOFloatShieldOptions(DRAVOLIOFloatShieldMode.None)

        Public Property Mode As DRAVOLIOFloatShieldMode
        Public Property Reason As DRAVOLIOFloatShieldReason = DRAVOLIOFloatShieldReason.None
        ''' <summary>
        ''' AllowCancel starts True, while every other flag starts False.
        ''' </summary>
        Public Property AllowCancel As Boolean = True
        Public Property AllowEscape As Boolean = False
        Public Property AllowOutsideDismiss As Boolean = False
        Public Property AllowReplace As Boolean = False
        Public Property AllowCloseAll As Boolean = False
        Public Property BlockHigherLayer As Boolean = False

        Public Sub New(mode As DRAVOLIOFloatShieldMode)
            Me.Mode = mode
        End Sub

        Public Function Clone() As DRAVOLIOFloatShieldOptions
            Return New DRAVOLIOFloatShieldOptions(Mode) With {
                .Reason = Reason,
                .AllowCancel = AllowCancel,
                .AllowEscape = AllowEscape,
                .AllowOutsideDismiss = AllowOutsideDismiss,
                .AllowReplace = AllowReplace,
                .AllowCloseAll = AllowCloseAll,
                .BlockHigherLayer = BlockHigherLayer
            }
        End Function
    End Class
End Namespace
