' Maps a key code plus modifier flags to a DRAVOLIOTextShortcutAction. C, X, V, Z, Y and A mean
' something only with Control held. The Left and Right arrows switch to word moves with Control
' held. Home, End, Backspace and Delete map the same whatever modifiers are held. Resolve never
' reads Shift; IsShiftDown reports it separately.
Option Strict On
Option Explicit On

Imports System
Imports System.Windows.Forms

#Region " Private Classes "
Namespace ZenleNor.TextInput

Friend NotInheritable Class DRAVOLIOTextShortcutRouter

#Region " Friend Methods "

    Friend Function Resolve(keyCode As Keys,
                             modifiers As Keys) As DRAVOLIOTextShortcutAction

        Dim ctrl As Boolean = IsControlDown(modifiers)

        ' A letter case whose Control test fails drops out of the Select and reaches the final
        ' return, so plain C returns None.
        Select Case keyCode
            Case Keys.C
                If ctrl Then Return DRAVOLIOTextShortcutAction.Copy
            Case Keys.X
                If ctrl Then Return DRAVOLIOTextShortcutAction.Cut
            Case Keys.V
                If ctrl Then Return DRAVOLIOTextShortcutAction.Paste
            Case Keys.Z
                If ctrl Then Return DRAVOLIOTextShortcutAction.Undo
            Case Keys.Y
                If ctrl Then Return DRAVOLIOTextShortcutAction.Redo
            Case Keys.A
                If ctrl Then Return DRAVOLIOTextShortcutAction.SelectAll
            Case Keys.Left
                If ctrl Then Return DRAVOLIOTextShortcutAction.MovePreviousWord
                Return DRAVOLIOTextShortcutAction.MoveVisualLeft
            Case Keys.Right
                If ctrl Then Return DRAVOLIOTextShortcutAction.MoveNextWord
                Return DRAVOLIOTextShortcutAction.MoveVisualRight
            Case Keys.Home
                Return DRAVOLIOTextShortcutAction.Home
            Case Keys.End
                Return DRAVOLIOTextShortcutAction.EndKey
            Case Keys.Back
                Return DRAVOLIOTextShortcutAction.Backspace
            Case Keys.Delete
                Return DRAVOLIOTextShortcutAction.DeleteForward
        End Select

        Return DRAVOLIOTextShortcutAction.None

    End Function

    Friend Function IsControlDown(modifiers As Keys) As Boolean
        ' Masking keeps only the Control bit, so Control plus Shift still counts as Control down.
        Return (modifiers And Keys.Control) = Keys.Control
    End Function

    Friend Function IsShiftDown(modifiers As Keys) As Boolean
        Return (modifiers And Keys.Shift) = Keys.Shift
    End Function

#End Region

End Class

End Namespace
#End Region
