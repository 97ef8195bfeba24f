' Pairs a keyboard action kind with the tree node it selected, returned as one value.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Components
Friend Structure DRAVOLIOTreeKeyboardResult
    Public Action As DRAVOLIOTreeKeyboardAction
    Public SelectedNode As DRAVOLIOTreeNode
End Structure
End Namespace
