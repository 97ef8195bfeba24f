' List theme split into list surface, row surface and row text parts.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface IListTheme
    ReadOnly Property Surface As ListSurfaceTheme
    ReadOnly Property RowSurface As ListRowSurfaceTheme
    ReadOnly Property RowText As ListRowTextTheme
End Interface
End Namespace
