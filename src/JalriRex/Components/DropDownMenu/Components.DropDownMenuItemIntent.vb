' Intent of a drop-down menu item, Default or Danger; Default is zero.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Components.DropDownMenu
Public Enum DropDownMenuItemIntent
    [Default]
    Danger
End Enum
End Namespace
