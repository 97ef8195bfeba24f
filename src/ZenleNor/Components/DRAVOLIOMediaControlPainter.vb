' Paints a rounded chip: a filled round rect, coloured by the selected flag, and then a stroked
' border over the same rect, both using colours from the style's Control theme.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.General

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOMediaControlPainter

        Private Sub New()
        End Sub

        Friend Shared Sub DrawChipSurface(ByVal canvas As SKCanvas,
                                          ByVal rect As SKRect,
                                          ByVal style As DRAVOLIOMediaVisualStyle,
                                          ByVal dpi As Single,
                                          ByVal selected As Boolean)

            ' Nothing is drawn for a missing canvas or style, or for a rect no more than one unit
            ' wide or tall.
            If canvas Is Nothing OrElse style Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            ' Corner radius scales with height: a chip 30 units tall asks for 9.6 before
            ' PixelSnap.SafeRadius adjusts it.
            Dim radius As Single = PixelSnap.SafeRadius(rect.Height * 0.32F)
            Dim fill As SKColor = If(selected, style.Control.FillSelected, style.Control.Fill)

            Using fillPaint As New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Color = fill}
                canvas.DrawRoundRect(rect, radius, radius, fillPaint)
            End Using

            ' The border is drawn after the fill so it sits on top; its width is the value from
            ' PixelSnap.SafeDpi, but never below 1.
            Using borderPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, PixelSnap.SafeDpi(dpi)), .Color = style.Control.Border}
                canvas.DrawRoundRect(rect, radius, radius, borderPaint)
            End Using

        End Sub

    End Class

End Namespace
