' Command that, when run, clears the state's selection through ClearSelection; it ignores the
' editor and navigator passed in, so it neither edits text nor moves the caret.
Option Strict On
Option Explicit On

#Region " Private Classes "
Namespace ZenleNor.TextInput

Friend NotInheritable Class DRAVOLIOTextClearSelectionCommand
    Inherits DRAVOLIOTextStateCommandBase

#Region " Constructor "

    Public Sub New()
    End Sub

#End Region

#Region " Overrides "

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)

        state.ClearSelection()

    End Sub

#End Region

End Class

End Namespace
#End Region
