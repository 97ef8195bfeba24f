' Contract for reporting preferred and minimum layout sizes, both computed from the same measure
' context type.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Composition
Public Interface IMASLayoutParticipant
    Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
    Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
End Interface
End Namespace
