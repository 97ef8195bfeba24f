' Moves the caret and selection of a DRAVOLIOTextInputState. Targets are clamped into the range 0
' through the text length. The navigator then either places a bare caret or extends a selection
' from an anchor chosen by ResolveAnchor. Success is judged by comparing state.Version before and
' after, so a move returns True only when the state changed its version, not merely when the
' target differed. Word moves get their target from DRAVOLIOTextWordBoundary, and SelectWordAt
' uses the same class to select the word under an index.
Option Strict On
Option Explicit On

Imports System

#Region " Private Classes "
Namespace ZenleNor.TextInput

Friend NotInheritable Class DRAVOLIOTextInputNavigator

#Region " Friend Methods "

    Friend Function MoveCaretHorizontal(state As DRAVOLIOTextInputState,
                                        delta As Integer,
                                        extendSelection As Boolean) As Boolean

        If state Is Nothing Then
            Return False
        End If

        ' Relative move: caret 4 with delta 3 on a 5-character text targets 7, which MoveCaretTo
        ' clamps to 5.
        Return MoveCaretTo(state, state.CaretIndex + delta, extendSelection)

    End Function

    Friend Function MoveCaretTo(state As DRAVOLIOTextInputState,
                                target As Integer,
                                extendSelection As Boolean) As Boolean

        If state Is Nothing Then
            Return False
        End If

        Dim beforeVersion As Integer = state.Version
        Dim textLength As Integer = state.Text.Length

        ' Out-of-range targets are pulled to the nearest end instead of being rejected, so moving
        ' left at 0 just re-applies 0.
        If target < 0 Then
            target = 0
        End If

        If target > textLength Then
            target = textLength
        End If

        ' With caret 3, no selection and no recorded anchor, ResolveAnchor yields 3, so extending
        ' to 6 passes (3, 6) to ApplySelectionFromAnchor.
        If extendSelection Then
            Dim anchor As Integer = ResolveAnchor(state, target)
            state.ApplySelectionFromAnchor(anchor, target)
        Else
            state.MoveCaretWithoutSelection(target)
        End If

        Return beforeVersion <> state.Version

    End Function

    Friend Function MoveCaretToPreviousWord(state As DRAVOLIOTextInputState,
                                            extendSelection As Boolean) As Boolean

        If state Is Nothing Then
            Return False
        End If

        Dim target As Integer = DRAVOLIOTextWordBoundary.FindPrevious(state.Text, state.CaretIndex)
        Return MoveCaretTo(state, target, extendSelection)

    End Function

    Friend Function MoveCaretToNextWord(state As DRAVOLIOTextInputState,
                                        extendSelection As Boolean) As Boolean

        If state Is Nothing Then
            Return False
        End If

        Dim target As Integer = DRAVOLIOTextWordBoundary.FindNext(state.Text, state.CaretIndex)
        Return MoveCaretTo(state, target, extendSelection)

    End Function

    ''' <summary>
    ''' Uses the same clamping and anchor rule as the extending path of MoveCaretTo, but takes an
    ''' absolute index.
    ''' </summary>
    Friend Function ExtendSelectionTo(state As DRAVOLIOTextInputState,
                                      index As Integer) As Boolean

        If state Is Nothing Then
            Return False
        End If

        Dim beforeVersion As Integer = state.Version

        Dim target As Integer = index
        If target < 0 Then
            target = 0
        End If

        If target > state.Text.Length Then
            target = state.Text.Length
        End If

        Dim anchor As Integer = ResolveAnchor(state, target)

        state.ApplySelectionFromAnchor(anchor, target)
        Return beforeVersion <> state.Version

    End Function

    Friend Function SelectWordAt(state As DRAVOLIOTextInputState,
                                 index As Integer) As Boolean

        If state Is Nothing Then
            Return False
        End If

        Dim beforeVersion As Integer = state.Version

        Dim text As String = state.Text
        ' Empty text has no word to select, so the caret is sent to 0.
        If String.IsNullOrEmpty(text) Then
            state.MoveCaretWithoutSelection(0)
            Return beforeVersion <> state.Version
        End If

        Dim safeIndex As Integer = index
        If safeIndex < 0 Then
            safeIndex = 0
        End If

        If safeIndex > text.Length Then
            safeIndex = text.Length
        End If

        ' An index at the end is moved back onto the last character. Clicking after "foo bar" at 7
        ' therefore selects "bar" rather than nothing.
        If safeIndex = text.Length AndAlso safeIndex > 0 Then
            safeIndex -= 1
        End If

        If safeIndex < 0 OrElse safeIndex >= text.Length Then
            state.MoveCaretWithoutSelection(text.Length)
            Return beforeVersion <> state.Version
        End If

        ' Double-click is designed for word selection; for white-space only
        ' click, it just places the caret.
        If Char.IsWhiteSpace(text(safeIndex)) Then
            state.MoveCaretWithoutSelection(safeIndex)
            Return beforeVersion <> state.Version
        End If

        ' For "foo bar" at index 5, start 4 and end 7 lead to the call (7, 4, 3, 4): the word end
        ' first, the word start second and last, and length 3 between them.
        Dim selectionStart As Integer = DRAVOLIOTextWordBoundary.FindWordStart(text, safeIndex)
        Dim selectionEnd As Integer = DRAVOLIOTextWordBoundary.FindWordEnd(text, safeIndex)

        ' Guards against an empty word span by placing the caret at the index instead.
        If selectionEnd <= selectionStart Then
            state.MoveCaretWithoutSelection(safeIndex)
            Return beforeVersion <> state.Version
        End If

        state.SetCaretAndSelection(selectionEnd,
                                   selectionStart,
                                   selectionEnd - selectionStart,
                                   selectionStart)

        Return beforeVersion <> state.Version

    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' A recorded anchor wins. Otherwise, with a selection, the anchor is the end away from the
    ''' caret. Example: for start 2, length 3 and caret 5, a target of 1 gives anchor 2.
    ''' </summary>
    Private Shared Function ResolveAnchor(state As DRAVOLIOTextInputState,
                                          target As Integer) As Integer

        If state.SelectionAnchor >= 0 Then
            Return state.SelectionAnchor
        End If

        If state.SelectionLength > 0 Then
            If state.CaretIndex = state.SelectionStart Then
                Return state.SelectionStart + state.SelectionLength
            End If

            Return state.SelectionStart
        End If

        ' With no recorded anchor and no selection, the caret itself becomes the anchor.
        Return state.CaretIndex

    End Function

#End Region

End Class

End Namespace
#End Region
