' Consumer categories for responsive layout, numbered 0 to 14 without gaps; an unset value reads
' as Media.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOResponsiveLayoutConsumerKind
    Media = 0
    LargeData = 1
    Composite = 2
    DateAndForm = 3
    LightSurface = 4
    Navigation = 5
    Button = 6
    Container = 7
    Editor = 8
    Feedback = 9
    Input = 10
    Menu = 11
    Selector = 12
    Surface = 13
    Reusable = 14
End Enum
End Namespace
