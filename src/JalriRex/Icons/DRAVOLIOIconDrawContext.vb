' Bundles everything a drawing routine needs to paint one icon: the target canvas and rectangle, a
' checked DPI value, the base colour, the style and a palette.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Icons
    Friend NotInheritable Class DRAVOLIOIconDrawContext

        Public ReadOnly Property Canvas As SKCanvas
        Public ReadOnly Property Bounds As SKRect
        Public ReadOnly Property Dpi As Single
        Public ReadOnly Property Color As SKColor
        Public ReadOnly Property Style As DRAVOLIOIconStyle
        Public ReadOnly Property Palette As DRAVOLIOIconPalette

        Public Sub New(
        canvas As SKCanvas,
        bounds As SKRect,
        dpi As Single,
        color As SKColor,
        style As DRAVOLIOIconStyle,
        Optional palette As DRAVOLIOIconPalette = Nothing)

            _Canvas = canvas
            _Bounds = bounds
            ' A non-positive, NaN or infinite DPI becomes 1, so scale calculations stay finite.
            _Dpi = DRAVOLIOIconMetrics.SafeDpi(dpi)
            _Color = color
            _Style = style
            ' When no palette is passed, one is derived from the base colour.
            _Palette = If(palette, DRAVOLIOIconPalette.FromColor(color))

        End Sub

    End Class
End Namespace
