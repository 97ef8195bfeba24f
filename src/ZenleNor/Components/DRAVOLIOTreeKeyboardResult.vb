' Pairs a tree keyboard action with a selected node. A default instance has Action set to None.
Namespace ZenleNor.Components

  Friend Structure DRAVOLIOTreeKeyboardResult
    Friend Action As DRAVOLIOTreeKeyboardAction
    Friend SelectedNode As DRAVOLIOTreeNode
  End Structure

End Namespace
