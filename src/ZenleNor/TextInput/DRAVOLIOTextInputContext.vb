' Ties a text-input controller to its host by holding state flags and delegate callbacks for
' focus, remaining capacity, text normalization, clipboard actions, visual caret movement and IME
' composition. The three helper methods read the focus and normalization settings and supply
' defaults when their delegate is not set.
Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputContext

        Friend Property Controller As DRAVOLIOTextInputController
        Friend Property IsEnabled As Boolean
        Friend Property HasKeyboardFocus As Boolean
        Friend Property IsReadOnly As Boolean

        ''' <summary>
        ''' Any of these delegates may be left as Nothing. The helpers below check the three they
        ''' use before invoking them.
        ''' </summary>
        Friend Property RequestFocus As Action
        Friend Property GetRemainingCapacity As Func(Of Integer)
        Friend Property NormalizeIncomingText As Func(Of String, Integer, String)

        Friend Property CopySelection As Func(Of Boolean)
        Friend Property CutSelection As Func(Of Boolean)
        Friend Property PasteClipboard As Func(Of Boolean)

        Friend Property MoveVisualCaret As Func(Of Integer, Boolean, Boolean)

        Friend Property BeginComposition As Func(Of String, Integer, Integer, Boolean)
        Friend Property UpdateComposition As Func(Of String, Integer, Integer, Boolean)
        Friend Property CommitComposition As Func(Of String, Boolean)
        Friend Property CancelComposition As Func(Of Boolean)

        Friend Sub EnsureKeyboardFocus()
            ' No focus request is made when focus is already held, so the host is not asked again.
            If HasKeyboardFocus Then Return
            If RequestFocus IsNot Nothing Then RequestFocus.Invoke()
        End Sub

        Friend Function RemainingCapacity() As Integer
            ' With no capacity provider the result is 0, meaning no room for new text.
            If GetRemainingCapacity Is Nothing Then Return 0
            Return GetRemainingCapacity.Invoke()
        End Function

        Friend Function NormalizeText(value As String, allowedSpace As Integer) As String
            ' Without a normalizer, all incoming text is turned into an empty string, so nothing
            ' gets inserted.
            If NormalizeIncomingText Is Nothing Then Return String.Empty
            ' A Nothing result from the normalizer is also turned into an empty string, so callers
            ' never receive Nothing.
            Return If(NormalizeIncomingText.Invoke(value, allowedSpace), String.Empty)
        End Function

    End Class

End Namespace
