' Five chrome states for a menu button; Normal is 0 and the default.
Namespace ZenleNor.WinForms
    Friend Enum DRAVOLIOMenuButtonChromeState
        Normal
        Hover
        Pressed
        Focused
        Disabled
    End Enum
End Namespace
