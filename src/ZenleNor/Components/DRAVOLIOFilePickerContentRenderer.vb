' Draws two parts of the file picker's inner chrome onto a SkiaSharp canvas: a footer separator,
' and the "File name" label in save mode only. Both are placed from rectangles in a
' FilePickerLayoutInfo. Each draw entry point first checks for disposal, a null canvas or context
' and an empty target rect. It then snaps the rect through PixelSnap and gives up if the result is
' 1 pixel or less on either side. The label reuses one SKPaint that the instance owns and releases
' in Dispose, while the two footer lines build a short-lived paint per call, with colours taken
' from the theme objects on the JalriRexContext.
Imports SkiaSharp
Imports ZenleNor.Theming

Namespace ZenleNor.Components

    ''' <summary>
    ''' Renderer specializzato per il contenuto visuale interno del picker:
    ''' footer, label nome file e affini.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerContentRenderer
        Implements IDisposable

        ''' <summary>
        ''' Only DrawSaveFileNameLabel uses this paint, and it overwrites TextSize and Color before
        ''' every draw, so the constructor's size and colour never reach the canvas.
        ''' </summary>
        Private ReadOnly _labelPaint As SKPaint

        Friend Sub New()
            _labelPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = SKColors.White,
                .TextSize = 11.5F,
                .Typeface = SKTypeface.Default
            }
        End Sub

        Friend Sub DrawFooterRegion(canvas As SKCanvas, ctx As JalriRexContext, layout As FilePickerLayoutInfo, dpi As Single)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse layout.FooterVisualRect.IsEmpty Then Return

            Dim safeDpi As Single = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            Dim footerRect As SKRect = ZenleNor.General.PixelSnap.SnapRectHalf(layout.FooterVisualRect)
            If footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return

            ' The divider sits 4 dpi-scaled units above the snapped footer top; for example, a top
            ' of 100 at dpi 1.5 gives 94 before SnapHalf.
            Dim dividerY As Single = ZenleNor.General.PixelSnap.SnapHalf(footerRect.Top - 4.0F * safeDpi)

            ' Separatore con glow leggero per staccare il contenuto centrale
            ' senza gradiente di superficie.
            Call DrawFooterGlowLine(canvas, ctx, footerRect, dividerY, safeDpi)
            ' The glow is drawn first, then the divider. The glow sits one dpi unit higher, is 2
            ' units shorter at each end, and uses alpha 12 against the divider's 32, so it shows
            ' as a faint line just above the main one.
            Call DrawFooterDividerLine(canvas, ctx, footerRect, dividerY, safeDpi)
        End Sub

        Private Shared Sub DrawFooterGlowLine(canvas As SKCanvas, ctx As JalriRexContext, footerRect As SKRect, y As Single, dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse footerRect.IsEmpty Then Return

            Dim safeDpi As Single = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            ' The stroke width never drops below 1, even when the dpi factor is smaller; the
            ' divider paint follows the same rule.
            Using p As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, safeDpi),
                .Color = ctx.SurfaceTheme.BorderInner.WithAlpha(12)
            }
                canvas.DrawLine(footerRect.Left + 2.0F * safeDpi, y - 1.0F * safeDpi, footerRect.Right - 2.0F * safeDpi, y - 1.0F * safeDpi, p)
            End Using
        End Sub

        Private Shared Sub DrawFooterDividerLine(canvas As SKCanvas, ctx As JalriRexContext, footerRect As SKRect, y As Single, dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse footerRect.IsEmpty Then Return

            Dim safeDpi As Single = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            Using p As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, safeDpi),
                .Color = ctx.SurfaceTheme.BorderOuter.WithAlpha(32)
            }
                canvas.DrawLine(footerRect.Left, y, footerRect.Right, y, p)
            End Using
        End Sub

        Friend Sub DrawSaveFileNameLabel(canvas As SKCanvas, ctx As JalriRexContext, layout As FilePickerLayoutInfo, isSaveMode As Boolean, dpi As Single)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse Not isSaveMode OrElse layout.FileNameLabelRect.IsEmpty Then Return

            Dim safeDpi As Single = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            Dim labelRect As SKRect = ZenleNor.General.PixelSnap.SnapRectHalf(layout.FileNameLabelRect)
            If labelRect.Width <= 1.0F OrElse labelRect.Height <= 1.0F Then Return

            ' The size is recomputed from the 11.5 base on every call, so dpi 2 gives 23, and a
            ' previous call's dpi does not linger in the shared paint.
            _labelPaint.TextSize = 11.5F * safeDpi
            _labelPaint.Color = ResolveLabelColor(ctx)

            ' The baseline sits 3 dpi units above the label rect's bottom, and the text starts at
            ' the rect's left edge. The text is neither measured nor clipped to the rect.
            Dim baselineY As Single = ZenleNor.General.PixelSnap.SnapHalf(labelRect.Bottom - 3.0F * safeDpi)
            canvas.DrawText("File name", labelRect.Left, baselineY, _labelPaint)
        End Sub

        ''' <summary>
        ''' Colour precedence is: the input theme's normal text colour when an input theme exists,
        ''' otherwise TextColorTheme's secondary text, with white for a null context. Every case
        ''' uses alpha 185.
        ''' </summary>
        Private Shared Function ResolveLabelColor(ctx As JalriRexContext) As SKColor
            If ctx Is Nothing Then Return SKColors.White.WithAlpha(185)
            If ctx.InputTheme IsNot Nothing Then
                Return ctx.InputTheme.Text.Normal.WithAlpha(185)
            End If

            Return ctx.TextColorTheme.SecondaryText.WithAlpha(185)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second Dispose does nothing. The flag is set before the paint is released, so
            ' later draw calls return early even if releasing the paint throws.
            If _disposed Then Return
            _disposed = True

            Try
                _labelPaint.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
        End Sub

        Private _disposed As Boolean
    End Class

End Namespace
