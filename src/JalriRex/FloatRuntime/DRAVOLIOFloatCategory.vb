' Categories a float can belong to, with Passive as the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Friend Enum DRAVOLIOFloatCategory
    Passive
    Popup
    Menu
    Panel
    Dialog
    Picker
    Explorer
    Message
    Toast
    System
End Enum
End Namespace
