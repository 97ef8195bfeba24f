' Internal contract that exposes a preferred focus control and a FocusDefaultInput call, which
' returns a Boolean result.
Imports System.ComponentModel

Namespace ZenleNor.Controls

  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Interface IMASDefaultFocusProvider

    ReadOnly Property PreferredFocusControl As DRAVOLIOControlBase

    Function FocusDefaultInput() As Boolean

  End Interface

End Namespace
