Option Strict On
Option Explicit On

Namespace JalriRex.Composition
''' <summary>
''' Compatibility aliases. Preferred API lives on IMASLayoutNode / DRAVOLIOComposition.
''' </summary>
Public Module DRAVOLIOControlsBaseCompositionExtensions

End Module
End Namespace
