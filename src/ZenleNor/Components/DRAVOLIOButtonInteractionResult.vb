' Button interaction result: a DRAVOLIOButtonState plus ShouldInvalidate and IsClick flags, both
' False in a default instance.
Option Strict On

Namespace ZenleNor.Components

Friend Structure DRAVOLIOButtonInteractionResult
    Friend State As DRAVOLIOButtonState
    Friend ShouldInvalidate As Boolean
    Friend IsClick As Boolean
End Structure

End Namespace
