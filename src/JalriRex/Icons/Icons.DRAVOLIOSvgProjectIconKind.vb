' Categories of project SVG icons, All being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Icons
Public Enum DRAVOLIOSvgProjectIconKind
    All
    UI
    Files
    Media
    Communication
    Security
    Network
    Devices
    System
    Unsorted
End Enum
End Namespace
