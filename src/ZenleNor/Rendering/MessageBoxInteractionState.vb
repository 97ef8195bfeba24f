' Holds the mutable hover, pressed and scroll state of a message box, and starts it from the same
' cleared values that Reset restores.
Imports ZenleNor.Components

Namespace ZenleNor.Rendering
Friend NotInheritable Class MessageBoxInteractionState

    Friend Sub New()
        ' Calling Reset here means ButtonStates is a non-null empty list right after construction.
        Reset()
    End Sub

    Friend Property CloseHover As Boolean
    Friend Property ClosePressed As Boolean
    Friend Property ButtonStates As List(Of DRAVOLIOButtonState)
    Friend Property ContentScrollOffsetY As Single
    Friend Property CheckBoxHover As Boolean
    Friend Property CheckBoxPressed As Boolean

    Friend Sub Reset()
        CloseHover = False
        ClosePressed = False

        ' An existing list is cleared rather than replaced, so anyone holding a reference to it
        ' sees the cleared contents.
        If ButtonStates Is Nothing Then
            ButtonStates = New List(Of DRAVOLIOButtonState)()
        Else
            ButtonStates.Clear()
        End If

        ContentScrollOffsetY = 0F
        CheckBoxHover = False
        CheckBoxPressed = False
    End Sub
End Class
End Namespace
