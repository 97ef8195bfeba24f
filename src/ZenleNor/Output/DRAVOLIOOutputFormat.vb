' Public output formats, from PlainText 0 through Printer 4.
Option Strict On
Option Explicit On

Namespace ZenleNor.Output
Public Enum DRAVOLIOOutputFormat
    PlainText = 0
    Json = 1
    Png = 2
    Pdf = 3
    Printer = 4
End Enum
End Namespace
