Namespace ZenleNor.Components

''' <summary>
''' Interaction kind of the specialised input boxes. The password box keeps the plain input box
''' value, 16.
''' </summary>
Friend Enum InputControlKind
    PasswordTextBox = DRAVOLIOComponentInteractionKind.InputBox
End Enum

End Namespace
