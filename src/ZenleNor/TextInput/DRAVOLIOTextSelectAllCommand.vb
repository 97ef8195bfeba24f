' Holds two commands. One moves the caret to the next word boundary through the navigator,
' extending the selection when constructed with True. The other selects all text through the
' state's SelectAll. Neither uses the editor it is handed.
Option Strict On
Option Explicit On

#Region " Private Classes "
Namespace ZenleNor.TextInput

Friend NotInheritable Class DRAVOLIOTextMoveNextWordCommand
    Inherits DRAVOLIOTextStateCommandBase

#Region " Fields "

    ''' <summary>
    ''' Fixed at construction, as in the previous-word command.
    ''' </summary>
    Private ReadOnly _extendSelection As Boolean

#End Region

#Region " Constructor "

    Friend Sub New(extendSelection As Boolean)
        _extendSelection = extendSelection
    End Sub

#End Region

#Region " Overrides "

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)

        navigator.MoveCaretToNextWord(state, _extendSelection)

    End Sub

#End Region

End Class

''' <summary>
''' Carries no settings of its own; what gets selected is decided entirely by the state.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextSelectAllCommand
    Inherits DRAVOLIOTextStateCommandBase

#Region " Constructor "

    Public Sub New()
    End Sub

#End Region

#Region " Overrides "

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)

        state.SelectAll()

    End Sub

#End Region

End Class

End Namespace
#End Region
