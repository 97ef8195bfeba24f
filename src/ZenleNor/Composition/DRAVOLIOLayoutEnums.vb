' Declares the internal layout vocabulary: dock edges, screen-region roles, alignment, size
' policies, spacing for hidden items and diagnostic severity. Each enum starts at 0 with explicit
' values. Each is also marked EditorBrowsable Advanced, which hides it from default completion
' lists in the editor.
Imports System.ComponentModel

Namespace ZenleNor.Composition

  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Enum DRAVOLIOLayoutDock
    Top = 0
    Bottom = 1
    Left = 2
    Right = 3
    Center = 4
  End Enum

  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Enum DRAVOLIOScreenRegionRole
    Header = 0
    Command = 1
    Navigation = 2
    Content = 3
    Inspector = 4
    Footer = 5
  End Enum

  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Enum DRAVOLIOLayoutAlignment
    Start = 0
    Center = 1
    [End] = 2
    Stretch = 3
  End Enum

  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Enum DRAVOLIOSizePolicyKind
    Auto = 0
    Fill = 1
    Fixed = 2
    Range = 3
    Stretch = 4
  End Enum

  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Enum DRAVOLIOLayoutVisibilityPolicy
    HiddenDoesNotTakeSpace = 0
    ReserveSpaceWhenHidden = 1
  End Enum

  ''' <summary>
  ''' Severity values rise in order, so comparing values gives Info &lt; Warning &lt; Error.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Enum DRAVOLIOLayoutDiagnosticSeverity
    Info = 0
    Warning = 1
    [Error] = 2
  End Enum

End Namespace
