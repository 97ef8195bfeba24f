' Command that applies a selection start and length, captured at construction, to the state
' through SetSelection.
Option Strict On
Option Explicit On

#Region " Private Classes "
Namespace ZenleNor.TextInput

Friend NotInheritable Class DRAVOLIOTextSetSelectionCommand
    Inherits DRAVOLIOTextStateCommandBase

#Region " Fields "

    Private ReadOnly _start As Integer
    Private ReadOnly _length As Integer

#End Region

#Region " Constructor "

    Friend Sub New(start As Integer, length As Integer)
        _start = start
        _length = length
    End Sub

#End Region

#Region " Overrides "

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)

        ' The stored values are passed as they are, with no clamping here, so the same instance
        ' reapplies identical numbers each time.
        state.SetSelection(_start, _length)

    End Sub

#End Region

End Class

End Namespace
#End Region
