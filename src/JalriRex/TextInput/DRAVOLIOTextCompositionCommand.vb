' Immutable message for one IME composition step (begin, update, commit or cancel), carrying the
' preedit text and its selection. Instances come only from the shared factories, which fix the
' fields that matter for each action. Values are stored unclamped, while
' DRAVOLIOTextCompositionState clamps equivalent arguments itself.
Namespace JalriRex.TextInput

    Friend NotInheritable Class DRAVOLIOTextCompositionCommand

        Public ReadOnly Property Action As DRAVOLIOTextCompositionAction
        Public ReadOnly Property Text As String
        Public ReadOnly Property SelectionStart As Integer
        Public ReadOnly Property SelectionLength As Integer

        Private Sub New(action As DRAVOLIOTextCompositionAction, text As String, selectionStart As Integer, selectionLength As Integer)
            Me.Action = action
            Me.Text = text
            Me.SelectionStart = selectionStart
            Me.SelectionLength = selectionLength
        End Sub

        ''' <summary>
        ''' A begin command may carry initial preedit text and a selection, defaulting to empty text
        ''' and a zero selection.
        ''' </summary>
        Public Shared Function Begin(Optional text As String = "", Optional selectionStart As Integer = 0, Optional selectionLength As Integer = 0) As DRAVOLIOTextCompositionCommand
            Return New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Begin, text, selectionStart, selectionLength)
        End Function

        Public Shared Function Update(text As String, selectionStart As Integer, selectionLength As Integer) As DRAVOLIOTextCompositionCommand
            Return New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Update, text, selectionStart, selectionLength)
        End Function

        ''' <summary>
        ''' Text defaults to Nothing rather than empty, matching TakeCommitText, which treats
        ''' Nothing as a request to use the pending composition text. The selection is zero for
        ''' every commit.
        ''' </summary>
        Public Shared Function Commit(Optional text As String = Nothing) As DRAVOLIOTextCompositionCommand
            Return New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Commit, text, 0, 0)
        End Function

        Public Shared Function Cancel() As DRAVOLIOTextCompositionCommand
            ' Cancel carries empty text and a zero selection.
            Return New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Cancel, String.Empty, 0, 0)
        End Function

    End Class

End Namespace
