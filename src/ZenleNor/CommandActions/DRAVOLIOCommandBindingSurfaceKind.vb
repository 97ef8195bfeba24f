' Surfaces a command binding can sit on; Programmatic is 0, and the rest follow implicitly.
Option Strict On

Namespace ZenleNor.CommandActions

Friend Enum DRAVOLIOCommandBindingSurfaceKind
    Programmatic = 0
    Button
    Menu
    Shortcut
    Toolbar
    CommandBar
    CommandPalette
    MenuBar
End Enum

End Namespace
