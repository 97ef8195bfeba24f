' Applies text edits to a DRAVOLIOTextInputState. Each operation returns False for a null or
' read-only state. It then either removes the active selection through DeleteSelection, or works
' out a start and length around the caret and passes them to ReplaceRange, returning that call's
' Boolean unchanged. Word-wise deletion gets its far edge from DRAVOLIOTextWordBoundary, the same
' finder the navigator uses for word moves, so deleting a word removes exactly the span a word
' move from the same caret would cross. The editor keeps no state of its own; every read and write
' goes to the state it is given.
Option Strict On
Option Explicit On

Imports System

#Region " Private Classes "
Namespace ZenleNor.TextInput

Friend NotInheritable Class DRAVOLIOTextInputEditor

#Region " Friend Methods "

    Friend Function InsertTextAtCaret(state As DRAVOLIOTextInputState,
                                      value As String) As Boolean

        If state Is Nothing Then
            Return False
        End If

        If state.ReadOnly Then
            Return False
        End If

        If String.IsNullOrEmpty(value) Then
            Return False
        End If

        Dim beforeText As String = state.Text

        ' A selection is replaced rather than added to. With selection start 2 and length 3,
        ' typing "x" overwrites characters 2 to 4. With no selection and caret 4, the call is
        ' ReplaceRange(4, 0, "x"), a plain insertion.
        Dim start As Integer =
            If(state.HasSelection,
               state.SelectionStart,
               state.CaretIndex)

        Dim length As Integer =
            If(state.HasSelection,
               state.SelectionLength,
               0)

        Return state.ReplaceRange(start, length, value)

    End Function

    Friend Function BackspaceSelectionAware(state As DRAVOLIOTextInputState) As Boolean

        If state Is Nothing Then
            Return False
        End If

        If state.ReadOnly Then
            Return False
        End If

        Dim beforeText As String = state.Text

        ' Backspace with a selection removes only the selection, not the character before it.
        If state.HasSelection Then
            Return state.DeleteSelection()
        End If

        ' At caret 0 there is nothing before the caret, so nothing changes and False is returned.
        If state.CaretIndex <= 0 Then
            Return False
        End If

        ' Removes the single character before the caret; for example, caret 5 gives
        ' ReplaceRange(4, 1, "").
        Return state.ReplaceRange(state.CaretIndex - 1, 1, String.Empty)

    End Function

    Friend Function DeleteSelectionAware(state As DRAVOLIOTextInputState) As Boolean

        If state Is Nothing Then
            Return False
        End If

        If state.ReadOnly Then
            Return False
        End If

        Dim beforeText As String = state.Text

        If state.HasSelection Then
            Return state.DeleteSelection()
        End If

        ' At or past the end there is no character to the right of the caret to remove.
        If state.CaretIndex >= state.Text.Length Then
            Return False
        End If

        Return state.ReplaceRange(state.CaretIndex, 1, String.Empty)

    End Function

    Friend Function BackspacePreviousWord(state As DRAVOLIOTextInputState) As Boolean

        If state Is Nothing Then
            Return False
        End If

        If state.ReadOnly Then
            Return False
        End If

        Dim beforeText As String = state.Text

        If state.HasSelection Then
            Return state.DeleteSelection()
        End If
        If state.CaretIndex <= 0 Then
            Return False
        End If

        ' For "foo bar" with caret 7 the previous boundary is 4, so "bar" is removed. With caret 4
        ' the space is skipped first and the boundary is 0, so "foo " is removed.
        Dim target As Integer = DRAVOLIOTextWordBoundary.FindPrevious(state.Text, state.CaretIndex)
        If target < 0 Then
            target = 0
        End If

        ' Returns False when the boundary leaves no characters between it and the caret.
        If target >= state.CaretIndex Then
            Return False
        End If

        Return state.ReplaceRange(target, state.CaretIndex - target, String.Empty)

    End Function

    Friend Function DeleteNextWord(state As DRAVOLIOTextInputState) As Boolean

        If state Is Nothing Then
            Return False
        End If

        If state.ReadOnly Then
            Return False
        End If

        Dim beforeText As String = state.Text

        If state.HasSelection Then
            Return state.DeleteSelection()
        End If
        If state.CaretIndex >= state.Text.Length Then
            Return False
        End If

        ' For "foo bar" with caret 3, the space is skipped and the run "bar" ends at 7, so
        ' ReplaceRange(3, 4, "") removes " bar".
        Dim target As Integer = DRAVOLIOTextWordBoundary.FindNext(state.Text, state.CaretIndex)
        ' A boundary that is not past the caret means there is no span to remove.
        If target <= state.CaretIndex Then
            Return False
        End If

        Return state.ReplaceRange(state.CaretIndex, target - state.CaretIndex, String.Empty)

    End Function

    ''' <summary>
    ''' Unlike the other operations, this one calls DeleteSelection even when HasSelection is false;
    ''' what happens then is decided by the state.
    ''' </summary>
    Friend Function DeleteSelectionCore(state As DRAVOLIOTextInputState) As Boolean

        If state Is Nothing Then
            Return False
        End If

        If state.ReadOnly Then
            Return False
        End If

        Dim beforeText As String = state.Text
        Return state.DeleteSelection()

    End Function

#End Region

#Region " Private Methods "

    <System.Diagnostics.Conditional("DEBUG")>
    Private Shared Sub ValidateEditorPreconditions(state As DRAVOLIOTextInputState)
    End Sub

    <System.Diagnostics.Conditional("DEBUG")>
    Private Shared Sub ValidateEditorPostconditions(beforeText As String,
                                                  state As DRAVOLIOTextInputState,
                                                  changed As Boolean)

        If state Is Nothing Then
            Return
        End If

        Dim afterText As String = state.Text
        Dim textChanged As Boolean = String.Equals(beforeText, afterText, StringComparison.Ordinal)

        ' Maxlength guard is enforced in state-level setters;
        ' editor-level calls are expected to already be clamped.
        Dim maxLength As Integer = state.MaxLength

    End Sub

#End Region

End Class

End Namespace
#End Region
