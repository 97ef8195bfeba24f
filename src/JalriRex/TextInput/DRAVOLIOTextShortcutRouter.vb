' Translates a key code plus modifier flags into an editing action. Resolve only checks Control;
' Shift is reported separately through IsShiftDown so callers can decide whether to extend the
' selection.
Option Strict On
Option Explicit On

Namespace JalriRex.TextInput
Friend NotInheritable Class DRAVOLIOTextShortcutRouter

    Public Function Resolve(keyCode As Keys, modifiers As Keys) As DRAVOLIOTextShortcutAction
        Dim ctrl As Boolean = IsControlDown(modifiers)
        Select Case keyCode
            ' VB Select Case does not fall through, so C without Ctrl leaves the Select and
            ' returns None.
            Case Keys.C : If ctrl Then Return DRAVOLIOTextShortcutAction.Copy
            Case Keys.X : If ctrl Then Return DRAVOLIOTextShortcutAction.Cut
            Case Keys.V : If ctrl Then Return DRAVOLIOTextShortcutAction.Paste
            Case Keys.Z : If ctrl Then Return DRAVOLIOTextShortcutAction.Undo
            Case Keys.Y : If ctrl Then Return DRAVOLIOTextShortcutAction.Redo
            Case Keys.A : If ctrl Then Return DRAVOLIOTextShortcutAction.SelectAll

            Case Keys.Left
                If ctrl Then Return DRAVOLIOTextShortcutAction.MovePreviousWord
                Return DRAVOLIOTextShortcutAction.MoveVisualLeft

            Case Keys.Right
                If ctrl Then Return DRAVOLIOTextShortcutAction.MoveNextWord
                Return DRAVOLIOTextShortcutAction.MoveVisualRight

            ' Home, End, Backspace and Delete map the same way whatever modifiers are held.
            Case Keys.Home : Return DRAVOLIOTextShortcutAction.Home
            Case Keys.End : Return DRAVOLIOTextShortcutAction.EndKey
            Case Keys.Back : Return DRAVOLIOTextShortcutAction.Backspace
            Case Keys.Delete : Return DRAVOLIOTextShortcutAction.DeleteForward
        End Select

        Return DRAVOLIOTextShortcutAction.None
    End Function

    Public Function IsControlDown(modifiers As Keys) As Boolean
        ' A masked compare, so this stays true when Shift or Alt is also held.
        Return (modifiers And Keys.Control) = Keys.Control
    End Function

    Public Function IsShiftDown(modifiers As Keys) As Boolean
        Return (modifiers And Keys.Shift) = Keys.Shift
    End Function
End Class
End Namespace
