' Public image export formats: Png 0, Jpeg 1, Webp 2.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components

Public Enum DRAVOLIOImageExportFormat
    Png = 0
    Jpeg = 1
    Webp = 2
End Enum

End Namespace
