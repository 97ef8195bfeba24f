Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Rendering
''' <summary>
''' Names two surface recipe kinds; Acrylic, valued zero, is the default.
''' </summary>
Friend Enum DRAVOLIOPanelShellSurfaceRecipeKind
    Acrylic
    ListSurface
End Enum
End Namespace
