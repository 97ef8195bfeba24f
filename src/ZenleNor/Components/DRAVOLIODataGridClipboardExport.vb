' Clipboard export options, a Tab or Comma delimiter and Formatted or Raw values, each with its
' first member at 0.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIODataGridClipboardDelimiter
    Tab = 0
    Comma = 1
End Enum

Friend Enum DRAVOLIODataGridClipboardValueMode
    Formatted = 0
    Raw = 1
End Enum

End Namespace
