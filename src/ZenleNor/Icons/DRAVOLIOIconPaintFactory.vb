' Creates the SkiaSharp paints the icon painters draw with: a main round-capped stroke, a
' translucent support stroke drawn under it, and a plain fill. Stroke widths come from
' DRAVOLIOIconMetrics, scaled by weight and by the dpi that DRAVOLIOIconMetrics.SafeDpi returns,
' and each call returns a new SKPaint that the caller disposes.
Imports SkiaSharp

Namespace ZenleNor.Icons
Friend NotInheritable Class DRAVOLIOIconPaintFactory

    Private Sub New()
    End Sub

    Public Shared Function CreateStroke(color As SKColor, dpi As Single, Optional weight As Single = 1.0F) As SKPaint
        dpi = DRAVOLIOIconMetrics.SafeDpi(dpi)

        ' Width is StrokeNormal × weight × dpi, with a floor of 1.15 so that a small weight or dpi
        ' never gives a hairline.
        Return New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.15F, DRAVOLIOIconMetrics.StrokeNormal * weight * dpi),
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round,
            .Color = color
        }
    End Function

    Public Shared Function CreateSupportStroke(color As SKColor, dpi As Single, Optional weight As Single = 1.0F) As SKPaint
        dpi = DRAVOLIOIconMetrics.SafeDpi(dpi)

        ' StrokeSupportExtra is added before the dpi multiply, the floor is the higher 1.45, and
        ' StrokeSupportAlpha replaces the colour's own alpha.
        Return New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.45F, (DRAVOLIOIconMetrics.StrokeNormal * weight + DRAVOLIOIconMetrics.StrokeSupportExtra) * dpi),
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round,
            .Color = DRAVOLIOIconMetrics.WithAlpha(color, DRAVOLIOIconMetrics.StrokeSupportAlpha)
        }
    End Function

    ''' <summary>
    ''' Takes no dpi because a fill has no width.
    ''' </summary>
    Public Shared Function CreateFill(color As SKColor) As SKPaint
        Return New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = color
        }
    End Function

End Class
End Namespace
