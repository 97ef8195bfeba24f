' Menu theme split into menu surface, item surface and item text parts.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface IMenuTheme
    ReadOnly Property Surface As MenuSurfaceTheme
    ReadOnly Property ItemSurface As MenuItemSurfaceTheme
    ReadOnly Property ItemText As MenuItemTextTheme
End Interface
End Namespace
