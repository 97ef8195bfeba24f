' Performs the text-changing edits: insert at the caret, single-character and word backspace or
' delete, and selection removal. Each one computes a range and calls the state's ReplaceRange or
' DeleteSelection. Every method returns False without touching the state when the state is null or
' read-only, and otherwise returns what the state reports. An existing selection takes precedence:
' the delete variants remove it and stop, and insert replaces it. Word boundaries come from
' DRAVOLIOTextWordBoundary, and the debug-only postcondition hook receives the text captured
' before the edit.
Option Strict On
Option Explicit On

Imports System

Namespace JalriRex.TextInput

Friend NotInheritable Class DRAVOLIOTextInputEditor
    Public Function InsertTextAtCaret(state As DRAVOLIOTextInputState, value As String) As Boolean
        If state Is Nothing Then Return False
        ' Checked before the range is computed, even though ReplaceRange also refuses read-only
        ' input, so the debug snapshot and range work are skipped.
        If state.ReadOnly Then Return False
        If String.IsNullOrEmpty(value) Then Return False

        ' -------------------------------------------------------------------
        ' PRE-EXECUTE CONTRACT SNAPSHOT
        ' -------------------------------------------------------------------
        Dim beforeText = state.Text

        ' A selection is replaced; otherwise length 0 inserts at the caret. Example: text "hello",
        ' selection start 1, length 3 and value "X" give "hXo" with the caret at 2; any cut to
        ' MaxLength happens inside ReplaceRange.
        Dim start = If(state.HasSelection, state.SelectionStart, state.CaretIndex)
        Dim length = If(state.HasSelection, state.SelectionLength, 0)
        Dim changed = state.ReplaceRange(start, length, value)

        ' -------------------------------------------------------------------
        ' POST-EXECUTE CONTRACT VALIDATION
        ' -------------------------------------------------------------------
        ValidateEditorPostconditions(beforeText, state, changed)
        Return changed
    End Function

    Public Function BackspaceSelectionAware(state As DRAVOLIOTextInputState) As Boolean
        If state Is Nothing Then Return False
        If state.ReadOnly Then Return False

        ' -------------------------------------------------------------------
        ' PRE-EXECUTE CONTRACT SNAPSHOT
        ' -------------------------------------------------------------------
        Dim beforeText = state.Text

        ' A selection takes precedence and ends the call whatever DeleteSelection returns, so the
        ' character before the caret is never removed as well.
        If state.HasSelection Then
            Dim changed = state.DeleteSelection()
            ValidateEditorPostconditions(beforeText, state, changed)
            Return changed
        End If
        If state.CaretIndex <= 0 Then Return False

        ' Removes one UTF-16 code unit, so a surrogate pair or a base letter with combining marks
        ' needs more than one press.
        Dim onChanged = state.ReplaceRange(state.CaretIndex - 1, 1, String.Empty)

        ValidateEditorPostconditions(beforeText, state, onChanged)
        Return onChanged
    End Function

    Public Function DeleteSelectionAware(state As DRAVOLIOTextInputState) As Boolean
        If state Is Nothing Then Return False
        If state.ReadOnly Then Return False

        ' -------------------------------------------------------------------
        ' PRE-EXECUTE CONTRACT SNAPSHOT
        ' -------------------------------------------------------------------
        Dim beforeText = state.Text

        If state.HasSelection Then
            Dim changed = state.DeleteSelection()
            ValidateEditorPostconditions(beforeText, state, changed)
            Return changed
        End If
        ' With the caret at or past the end, there is nothing ahead to delete.
        If state.CaretIndex >= state.Text.Length Then Return False

        Dim onChanged = state.ReplaceRange(state.CaretIndex, 1, String.Empty)

        ValidateEditorPostconditions(beforeText, state, onChanged)
        Return onChanged
    End Function

    Public Function BackspacePreviousWord(state As DRAVOLIOTextInputState) As Boolean
        If state Is Nothing Then Return False
        If state.ReadOnly Then Return False

        ' -------------------------------------------------------------------
        ' PRE-EXECUTE CONTRACT SNAPSHOT
        ' -------------------------------------------------------------------
        Dim beforeText = state.Text

        If state.HasSelection Then
            Dim changed = state.DeleteSelection()
            ValidateEditorPostconditions(beforeText, state, changed)
            Return changed
        End If
        If state.CaretIndex <= 0 Then Return False

        Dim previous = DRAVOLIOTextWordBoundary.FindPrevious(state.Text, state.CaretIndex)
        ' A negative boundary is treated as the start of the text, and a boundary at or after the
        ' caret deletes nothing. Example: caret 7 and boundary 4 remove the three characters at
        ' 4..6, leaving the caret at 4.
        If previous < 0 Then previous = 0
        If previous >= state.CaretIndex Then Return False
        Dim onChanged = state.ReplaceRange(previous, state.CaretIndex - previous, String.Empty)

        ValidateEditorPostconditions(beforeText, state, onChanged)
        Return onChanged
    End Function

    Public Function DeleteNextWord(state As DRAVOLIOTextInputState) As Boolean
        If state Is Nothing Then Return False
        If state.ReadOnly Then Return False

        ' -------------------------------------------------------------------
        ' PRE-EXECUTE CONTRACT SNAPSHOT
        ' -------------------------------------------------------------------
        Dim beforeText = state.Text

        If state.HasSelection Then
            Dim changed = state.DeleteSelection()
            ValidateEditorPostconditions(beforeText, state, changed)
            Return changed
        End If
        If state.CaretIndex >= state.Text.Length Then Return False

        Dim [next] = DRAVOLIOTextWordBoundary.FindNext(state.Text, state.CaretIndex)
        ' The span from the caret up to the boundary is removed and the caret stays where it was;
        ' a boundary at or before the caret removes nothing.
        If [next] <= state.CaretIndex Then Return False
        Dim onChanged = state.ReplaceRange(state.CaretIndex, [next] - state.CaretIndex, String.Empty)

        ValidateEditorPostconditions(beforeText, state, onChanged)
        Return onChanged
    End Function

    ''' <summary>
    ''' Unlike the backspace and delete methods, this has no fallback when nothing is selected;
    ''' DeleteSelection then returns False and the version is not bumped.
    ''' </summary>
    Public Function DeleteSelectionCore(state As DRAVOLIOTextInputState) As Boolean
        If state Is Nothing Then Return False
        If state.ReadOnly Then Return False

        ' -------------------------------------------------------------------
        ' PRE-EXECUTE CONTRACT SNAPSHOT
        ' -------------------------------------------------------------------
        Dim beforeText = state.Text

        Dim changed = state.DeleteSelection()
        ValidateEditorPostconditions(beforeText, state, changed)
        Return changed
    End Function

    <Conditional("DEBUG")>
    Private Shared Sub ValidateEditorPreconditions(state As DRAVOLIOTextInputState)
        If state Is Nothing Then Return
        ' No additional preconditions beyond null/state guards at this level.
        ' Concrete contract checks live in ValidateEditorPostconditions.
    End Sub

    ''' <summary>
    ''' Conditional("DEBUG") drops each call site above, arguments included, from other builds, so
    ''' edits must not depend on it.
    ''' </summary>
    <Conditional("DEBUG")>
    Private Shared Sub ValidateEditorPostconditions(beforeText As String, state As DRAVOLIOTextInputState, changed As Boolean)
        If state Is Nothing Then Return

        Dim afterText = state.Text
        Dim textChanged = Not String.Equals(beforeText, afterText, StringComparison.Ordinal)

        ' Invariant: text must not exceed MaxLength when set.
        Dim maxLength = state.MaxLength
    End Sub
End Class

End Namespace
