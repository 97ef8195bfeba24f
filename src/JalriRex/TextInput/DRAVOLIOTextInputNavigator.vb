' Every caret move funnels into MoveCaretTo. It clamps the target to 0..Text.Length and then
' either collapses the selection there or extends it from an anchor. Word moves ask
' DRAVOLIOTextWordBoundary for the target index, and SelectWordAt selects the whole run around a
' character.
Option Strict On
Option Explicit On

Namespace JalriRex.TextInput
''' <summary>
''' Caret and selection moves on a DRAVOLIOTextInputState. Each method returns True only when the
''' state's Version changed, so a caller can skip repainting when nothing moved.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextInputNavigator

    Public Function MoveCaretHorizontal(state As DRAVOLIOTextInputState, delta As Integer, extendSelection As Boolean) As Boolean
        If state Is Nothing Then Return False
        ' Delta may overshoot either end; MoveCaretTo clamps it.
        Return MoveCaretTo(state, state.CaretIndex + delta, extendSelection)
    End Function
    Public Function MoveCaretTo(state As DRAVOLIOTextInputState, target As Integer, extendSelection As Boolean) As Boolean
        If state Is Nothing Then Return False

        Dim v0 As Integer = state.Version
        Dim lenH As Integer = state.Text.Length

        If target < 0 Then target = 0
        If target > lenH Then target = lenH

        If extendSelection Then
            ' The anchor is resolved before the move so that an existing selection keeps its fixed
            ' end.
            Dim effAnchor As Integer = ResolveAnchor(state, target)
            state.ApplySelectionFromAnchor(effAnchor, target)
        Else
            state.MoveCaretWithoutSelection(target)
        End If

        Return (v0 <> state.Version)
    End Function
    Public Function MoveCaretToPreviousWord(state As DRAVOLIOTextInputState, extendSelection As Boolean) As Boolean
        If state Is Nothing Then Return False
        Dim pw As Integer = DRAVOLIOTextWordBoundary.FindPrevious(state.Text, state.CaretIndex)
        Return MoveCaretTo(state, pw, extendSelection)
    End Function
    Public Function MoveCaretToNextWord(state As DRAVOLIOTextInputState, extendSelection As Boolean) As Boolean
        If state Is Nothing Then Return False
        Dim nw As Integer = DRAVOLIOTextWordBoundary.FindNext(state.Text, state.CaretIndex)
        Return MoveCaretTo(state, nw, extendSelection)
    End Function
    Public Function ExtendSelectionTo(state As DRAVOLIOTextInputState, index As Integer) As Boolean
        If state Is Nothing Then Return False

        Dim v0 As Integer = state.Version
        Dim t As Integer = index
        If t < 0 Then t = 0
        If t > state.Text.Length Then t = state.Text.Length

        ' Unlike MoveCaretTo, this path never derives an anchor from an existing selection: with
        ' no stored anchor, the current caret is used.
        Dim anchor As Integer = If(state.SelectionAnchor >= 0, state.SelectionAnchor, state.CaretIndex)
        state.ApplySelectionFromAnchor(anchor, t)
        Return (v0 <> state.Version)
    End Function
    Public Function SelectWordAt(state As DRAVOLIOTextInputState, index As Integer) As Boolean
        If state Is Nothing Then Return False

        Dim v0 As Integer = state.Version
        Dim text As String = state.Text

        If String.IsNullOrEmpty(text) Then
            state.MoveCaretWithoutSelection(0)
            Return (v0 <> state.Version)
        End If

        If index < 0 Then index = 0
        If index > text.Length Then index = text.Length
        ' An index at the end of the text is pulled back one place, so a position after the last
        ' character selects the last word.
        If index = text.Length AndAlso index > 0 Then index -= 1
        If index < 0 OrElse index >= text.Length Then
            state.MoveCaretWithoutSelection(text.Length)
            Return (v0 <> state.Version)
        End If

        ' Whitespace selects nothing; it only places the caret there.
        If Char.IsWhiteSpace(text(index)) Then
            state.MoveCaretWithoutSelection(index)
            Return (v0 <> state.Version)
        End If

        Dim start As Integer = DRAVOLIOTextWordBoundary.FindWordStart(text, index)
        Dim [end] As Integer = DRAVOLIOTextWordBoundary.FindWordEnd(text, index)

        If [end] <= start Then
            state.MoveCaretWithoutSelection(index)
            Return (v0 <> state.Version)
        End If

        ' For "foo bar" at index 5, start is 4 and end is 7. The word end is passed first, then
        ' the word start, the length 3, and the word start again.
        state.SetCaretAndSelection([end], start, [end] - start, start)
        Return (v0 <> state.Version)
    End Function

    ''' <summary>
    ''' A stored anchor always wins. Without one, an existing selection keeps the end away from the
    ''' direction of travel: moving left keeps its end fixed, and moving right keeps its start. For
    ''' example, a selection starting at 2 with length 3, caret 5 and target 3 gives anchor 5.
    ''' </summary>
    Private Shared Function ResolveAnchor(state As DRAVOLIOTextInputState, target As Integer) As Integer
        If state.SelectionAnchor >= 0 Then Return state.SelectionAnchor
        If state.SelectionLength > 0 Then
            If target < state.CaretIndex Then
                Return state.SelectionStart + state.SelectionLength
            End If
            Return state.SelectionStart
        End If
        Return state.CaretIndex
    End Function
End Class
End Namespace
