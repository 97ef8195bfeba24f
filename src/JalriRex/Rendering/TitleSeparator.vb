Imports SkiaSharp
Imports JalriRex.Values

Namespace JalriRex.Rendering
''' <summary>
''' Specialized painter for title text rows with a trailing separator/divider line.
''' Keeps the divider glued to the title baseline and close to the text.
''' </summary>
Public NotInheritable Class TitleSeparator
    Implements IDisposable

    Private ReadOnly _stroke As SKPaint
    Private _disposed As Boolean

    Public Sub New()
        _stroke = New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeCap = SKStrokeCap.Round
        }
    End Sub

    ''' <summary>
    ''' Draw a title text and trailing divider line compactly below it.
    ''' Both elements are positioned tightly around the title baseline.
    ''' </summary>
    Public Sub DrawTitleWithSeparator(canvas As SKCanvas,
                                     ctx As Theming.ThemeContext,
                                     bounds As SKRect,
                                     dpi As Single,
                                     titleText As String,
                                     textColor As SKColor,
                                     dividerColor As SKColor,
                                     Optional drawDivider As Boolean = True)
        ' A disposed painter, a missing canvas or a missing context draws nothing, and no
        ' exception is raised.
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
        If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

        dpi = General.PixelSnap.SafeDpi(dpi)

        Dim t As String = If(titleText, String.Empty)
        ' A Nothing or empty title is drawn as a single space, so the text calls always get a
        ' non-empty string and the divider still follows.
        If t.Length = 0 Then t = " "

        Dim paint = ctx.Typography.GetPaint(Values.Typography.TextStyle.Title, textColor)
        If paint Is Nothing Then Return

        ' Inset from left; leave 14dp gap before the title text starts.
        Dim insetX As Single = Math.Max(12.0F * dpi, 18.0F * dpi)
        ' The divider starts at x, while the title starts 14*dpi further right at lineStartX. At
        ' dpi 1 these are Left+18 and Left+32.
        Dim x As Single = bounds.Left + insetX
        Dim gapToLine As Single = 14.0F * dpi
        Dim lineStartX As Single = x + gapToLine

        ' Use Typography.BaselineY for accurate font ascent compensation
        Dim baselineY As Single = ctx.Typography.BaselineY(bounds, paint)

        ' Title uses the shared typography stack. Keep embossing here for the
        ' title/separator family, while other callers can still use outline or shadows.
        Dim embossAlpha As Byte = DeriveEmbossAlpha(dividerColor, textColor)
        ' The emboss passes run before the main text so the final draw sits on top of the offset
        ' copies.
        If embossAlpha > 0 Then
            Dim embossOffset As Single = Math.Max(0.75F * dpi, 0.75F)
            Dim highlight = ColorMath.WithAlpha(ColorMath.Mix(textColor, SKColors.White, 0.25F), embossAlpha)
            Dim shadow = ColorMath.WithAlpha(ColorMath.Mix(SKColors.Black, textColor, 0.2F), embossAlpha)
            Dim savedColor = paint.Color
            paint.Color = highlight
            canvas.DrawText(t, lineStartX, baselineY - embossOffset, paint)
            paint.Color = shadow
            canvas.DrawText(t, lineStartX, baselineY + embossOffset, paint)
            ' The colour is restored so the main pass uses the colour the paint came with.
            paint.Color = savedColor
        End If

        canvas.DrawText(t, lineStartX, baselineY, paint)

        ' Draw divider if enabled
        If Not drawDivider Then Return

        ' Stronger divider: thicker line (1.75-2dp), positioned closely below
        Dim strokeWidth As Single = Math.Max(1.75F * dpi, 2.0F)
        ' The line is clamped to at least 2px above the bottom, snapped to a half pixel, then
        ' pushed down by half the stroke. Math.Round uses banker's rounding, so 33.25 becomes
        ' 33.0. Example at dpi 1 with baseline 20 and bottom 40: min(33, 38) = 33, plus 1 = 34.
        Dim lineY As Single = CSng(Math.Round(Math.Min(baselineY + Math.Max(13.0F * dpi, 13.0F), bounds.Bottom - Math.Max(2.0F * dpi, 2.0F)) * 2.0F) / 2.0R) + 0.5F * strokeWidth

        Dim strongDivider = dividerColor
        ' Ensure minimum visibility for divider - fallback to ~33% alpha
        Dim lineAlpha As Integer = strongDivider.Alpha
        ' A fully transparent divider still shows at alpha 85 of 255, keeping the divider's RGB.
        If lineAlpha = 0 Then lineAlpha = 85
        lineAlpha = Math.Max(0, Math.Min(255, lineAlpha))

        _stroke.StrokeWidth = strokeWidth
        _stroke.Color = SKColors.White

        Dim startX As Single = x
        Dim endX As Single = bounds.Right - insetX
        ' Lines shorter than 6*dpi are skipped entirely.
        If endX <= startX + 6.0F * dpi Then Return

        Dim fadeLen As Single = Math.Max(18.0F * dpi, 18.0F)
        Dim width As Single = endX - startX
        If width <= fadeLen * 2.2F Then fadeLen = width * 0.22F
        ' fadeT is clamped to 0.08-0.28, which keeps the four gradient stops ascending. At dpi 1
        ' and width 300, 18/300 = 0.06 becomes 0.08, so each fade is 24px. At width 30, fadeLen
        ' drops to 6.6 and fadeT is 0.22.
        Dim fadeT As Single = Math.Max(0.08F, Math.Min(0.28F, fadeLen / Math.Max(1.0F, width)))

        Dim fadeColor = ColorMath.WithAlpha(strongDivider, 0.0F)
        Dim peakColor = ColorMath.WithAlpha(strongDivider, CByte(lineAlpha))
        Using shader = SKShader.CreateLinearGradient(New SKPoint(startX, lineY),
                                                     New SKPoint(endX, lineY),
                                                     New SKColor() {fadeColor, peakColor, peakColor, fadeColor},
                                                     New Single() {0F, fadeT, 1F - fadeT, 1F},
                                                     SKShaderTileMode.Clamp)
            _stroke.Shader = shader
            canvas.DrawLine(startX, lineY, endX, lineY, _stroke)
            ' The shader is detached before Using disposes it, so the shared stroke paint never
            ' keeps a disposed shader for later calls.
            _stroke.Shader = Nothing
        End Using
    End Sub

    ''' <summary>
    ''' Draw a strong divider row at the vertical middle of the bounds.
    ''' Uses the dividerColor provided.
    ''' </summary>
    Public Sub DrawSeparator(canvas As SKCanvas, bounds As SKRect, dpi As Single, dividerColor As SKColor)
        If _disposed OrElse canvas Is Nothing Then Return
        If bounds.IsEmpty OrElse bounds.Width <= 1.0F Then Return

        dpi = General.PixelSnap.SafeDpi(dpi)

        ' Stronger divider: 1.75-2dp for title header separator
        Dim strokeWidth As Single = Math.Max(1.75F * dpi, 2.0F)
        ' This variant centres the line on MidY, with no half-pixel snap and no end fades.
        Dim lineY As Single = bounds.MidY

        _stroke.StrokeWidth = strokeWidth
        _stroke.Color = dividerColor

        canvas.DrawLine(bounds.Left, lineY, bounds.Right, lineY, _stroke)
    End Sub

    ''' <summary>
    ''' Uses the divider alpha, falling back to the text alpha, and takes 42% of it clamped to
    ''' 12-44. Divider alpha 255 gives 44, 60 gives 25 and 20 gives 12. The result is zero only when
    ''' both alphas are zero.
    ''' </summary>
    Private Shared Function DeriveEmbossAlpha(divider As SKColor, text As SKColor) As Byte
        Dim alpha As Integer = divider.Alpha
        If alpha <= 0 Then alpha = text.Alpha
        If alpha <= 0 Then Return CByte(0)
        alpha = CInt(alpha * 0.42F)
        alpha = Math.Max(12, Math.Min(44, alpha))
        Return CByte(alpha)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Repeated Dispose calls are ignored.
        If _disposed Then Return
        _disposed = True
        _stroke.Dispose()
    End Sub
End Class
End Namespace
