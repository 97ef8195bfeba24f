Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Components
''' <summary>
''' None is zero, so a default DRAVOLIOTreeKeyboardResult reports no action.
''' </summary>
Friend Enum DRAVOLIOTreeKeyboardAction
    None
    SelectionChanged
    ExpansionChanged
    Activated
End Enum
End Namespace
