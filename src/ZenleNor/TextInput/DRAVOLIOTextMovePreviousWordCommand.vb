' Command that moves the caret to the previous word boundary through the navigator, extending the
' selection when constructed with True; the editor it receives is not used.
Option Strict On
Option Explicit On

#Region " Private Classes "
Namespace ZenleNor.TextInput

Friend NotInheritable Class DRAVOLIOTextMovePreviousWordCommand
    Inherits DRAVOLIOTextStateCommandBase

#Region " Fields "

    ''' <summary>
    ''' Fixed at construction, so plain and selection-extending moves need separate instances.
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

        navigator.MoveCaretToPreviousWord(state, _extendSelection)

    End Sub

#End Region

End Class

End Namespace
#End Region
