' Bundles everything one icon draw needs into a single immutable object: canvas, target bounds,
' DPI, color, style and palette. The constructor passes DPI through SafeDpi, so 0 becomes 1. When
' no palette is given, it builds one from the same color.
Imports SkiaSharp

Namespace ZenleNor.Icons
	''' <summary>
	''' Immutable per-draw payload bundled into a single argument.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOIconDrawContext
		Friend ReadOnly Property Canvas As SKCanvas
		Friend ReadOnly Property Bounds As SKRect
		Friend ReadOnly Property Dpi As Single
		Friend ReadOnly Property Color As SKColor
		Friend ReadOnly Property Style As DRAVOLIOIconStyle
		Friend ReadOnly Property Palette As DRAVOLIOIconPalette

		Friend Sub New(
			canvas As SKCanvas,
			bounds As SKRect,
			dpi As Single,
			color As SKColor,
			style As DRAVOLIOIconStyle,
			Optional palette As DRAVOLIOIconPalette = Nothing)

			Me.Canvas = canvas
			Me.Bounds = bounds
			Me.Dpi = DRAVOLIOIconMetrics.SafeDpi(dpi)
			Me.Color = color
			Me.Style = style
			Me.Palette = If(palette, DRAVOLIOIconPalette.FromColor(color))
		End Sub
	End Class
End Namespace
