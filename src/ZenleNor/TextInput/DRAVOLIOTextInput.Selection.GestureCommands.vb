' Command that, when run, ends the state's current selection gesture through EndSelectionGesture,
' without using the editor or navigator it is handed.
Option Strict On
Option Explicit On

#Region " Private Classes "
Namespace ZenleNor.TextInput

Friend NotInheritable Class DRAVOLIOTextEndSelectionGestureCommand
    Inherits DRAVOLIOTextStateCommandBase

#Region " Constructor "

    Public Sub New()
    End Sub

#End Region

#Region " Overrides "

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)

        state.EndSelectionGesture()

    End Sub

#End Region

End Class

End Namespace
#End Region
