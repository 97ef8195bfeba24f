Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Rendering
''' <summary>
''' A default value leaves both PanelRect and ContentRect at all zeros.
''' </summary>
Public Structure DRAVOLIOReadyFormShellResult

    ''' <summary>Pannello esterno della shell.</summary>
    Public PanelRect As SKRect

    ''' <summary>Area utile interna del contenuto, già ridotta dal padding semantico.</summary>
    Public ContentRect As SKRect

End Structure
End Namespace
