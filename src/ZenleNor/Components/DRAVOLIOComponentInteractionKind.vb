Namespace ZenleNor.Components

''' <summary>
''' Interaction kind that a text input reports through InteractionKindValue. 16 is the value the
''' input box base reports for every plain input box.
''' </summary>
Friend Enum DRAVOLIOComponentInteractionKind
    InputBox = 16
End Enum

End Namespace
