' Holds the chart's layout sizes in device-independent units and turns them into pixel rectangles
' for a given dpi. ToPx does the single DIP-to-pixel scaling. ResolveSurfaceRect insets the
' control bounds to the painted surface. ResolvePlotRect insets that surface further, leaving room
' for the title above and the axis labels below.
Imports SkiaSharp

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Authored tokens for the visual chart surface. This keeps the renderer
    ''' from working against hard-coded pixel values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartControlTokens

        Friend Const SurfaceInsetDip As Single = 4.0F
        Friend Const ContentInsetDip As Single = 16.0F
        Friend Const TitleHeightDip As Single = 28.0F
        Friend Const AxisLabelHeightDip As Single = 18.0F

        ' Geometry counts are resolution/font independent, so they live here
        ' instead of as inline magic numbers in the renderer.
        Friend Const GridLineCount As Integer = 4

        Friend Const SeriesPointRadiusDip As Single = 3.0F
        Friend Const LineStrokeDip As Single = 2.0F
        Friend Const SparklineStrokeDip As Single = 1.6F
        Friend Const BarRadiusDip As Single = 4.0F
        Friend Const SurfaceRadiusDip As Single = 16.0F

        ''' <summary>
        ''' The constructor is private, so the class is only used through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property DesiredSizeDip As SKSize
            Get
                Return New SKSize(360.0F, 220.0F)
            End Get
        End Property

        Friend Shared ReadOnly Property MinimumSizeDip As SKSize
            Get
                Return New SKSize(180.0F, 120.0F)
            End Get
        End Property

        Friend Shared Function ToPx(valueDip As Single, dpi As Single) As Single
            ' Multiplies by whatever SafeDpi returns for dpi; if that is 2, the 16 DIP content
            ' inset becomes 32 px.
            Return valueDip * General.PixelSnap.SafeDpi(dpi)
        End Function

        Friend Shared Function ResolveSurfaceRect(boundsPx As SKRect, dpi As Single) As SKRect
            Dim inset = ToPx(SurfaceInsetDip, dpi)
            Dim rect = boundsPx
            ' Inflate with negative amounts shrinks every side by the inset, so both width and
            ' height lose twice the inset.
            rect.Inflate(-inset, -inset)
            Return rect
        End Function

        ''' <summary>
        ''' Example with bounds 0,0,360,220 and a scale of 1: the surface is 4,4,356,216 and the
        ''' plot is left 20, top 4+16+28 = 48, right 340, bottom 216-16-18 = 182. Bounds smaller
        ''' than the combined insets give a rect whose right or bottom lies before its left or top.
        ''' </summary>
        Friend Shared Function ResolvePlotRect(boundsPx As SKRect, dpi As Single) As SKRect
            Dim surface = ResolveSurfaceRect(boundsPx, dpi)
            Dim padding = ToPx(ContentInsetDip, dpi)
            Dim titleHeight = ToPx(TitleHeightDip, dpi)
            Dim axisHeight = ToPx(AxisLabelHeightDip, dpi)
            Return New SKRect(
                surface.Left + padding,
                surface.Top + padding + titleHeight,
                surface.Right - padding,
                surface.Bottom - padding - axisHeight)
        End Function

    End Class
End Namespace
