' Holds the validation state and message shown by a text input; both setters report whether
' anything changed.
Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputValidationVisualState

        Friend Property State As DRAVOLIOTextValidationState = DRAVOLIOTextValidationState.None
        Friend Property Message As String = String.Empty
        Friend Property ShowIndicator As Boolean = True

        Friend Function Clear() As Boolean
            ' ShowIndicator is left untouched; the result is True only if the state or the message
            ' actually differed.
            Dim changed = State <> DRAVOLIOTextValidationState.None OrElse Not String.IsNullOrEmpty(Message)
            State = DRAVOLIOTextValidationState.None
            Message = String.Empty
            Return changed
        End Function

        Friend Function SetValidation(ByVal state As DRAVOLIOTextValidationState, ByVal message As String) As Boolean
            Dim resolvedState = state
            ' Nothing becomes empty, so setting Nothing over an empty message counts as no change;
            ' messages are compared ordinally, so case matters.
            Dim resolvedMessage = If(message, String.Empty)
            Dim changed = resolvedState <> Me.State OrElse Not String.Equals(Me.Message, resolvedMessage, StringComparison.Ordinal)
            Me.State = resolvedState
            Me.Message = resolvedMessage
            Return changed
        End Function

    End Class

End Namespace
