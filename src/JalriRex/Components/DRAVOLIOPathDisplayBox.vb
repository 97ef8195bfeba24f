' Draws a non-interactive box with a faint rounded background and one line of path text, shortened
' from the front with a leading ellipsis so the end of the path stays visible. Empty or whitespace
' text is shown as "This PC". Setting Text repaints only when the value really changes, and the
' fluent With methods return the same instance so setup can be chained. Render snaps the pixel
' bounds, then draws the background before the text so the text sits on top.
Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.General
Imports JalriRex.Controls
Imports JalriRex.Architecture
Imports JalriRex.Styling
Imports JalriRex.TextRendering
Imports JalriRex.Rendering
Imports JalriRex.Interaction

Namespace JalriRex.Components
Public NotInheritable Class DRAVOLIOPathDisplayBox
    Inherits ControlsBase

    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPathDisplayBox))

    ''' <summary>
    ''' Never Nothing: the Text setter turns Nothing into an empty string.
    ''' </summary>
    Private _text As String = String.Empty

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Passing Nothing keeps the default empty text, which renders as "This PC".
    ''' </summary>
    Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOPathDisplayBox
        Dim result As New DRAVOLIOPathDisplayBox()
        If text IsNot Nothing Then result.Text = text
        Return result
    End Function

    Public Overloads Sub SetBounds(bounds As SKRect)
        SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
    End Sub

    Public Overloads Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
        ' Negative sizes are clamped to zero, so SetBounds(10, 5, -4, 20) gives a zero-width rect
        ' from (10,5) to (10,25).
        Me.BoundsLogical = New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height))
    End Sub

    Public Function WithBounds(bounds As SKRect) As DRAVOLIOPathDisplayBox
        SetBounds(bounds)
        Return Me
    End Function

    Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPathDisplayBox
        SetBounds(x, y, width, height)
        Return Me
    End Function

    Public Function WithText(value As String) As DRAVOLIOPathDisplayBox
        Me.Text = value
        Return Me
    End Function

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            Dim newText As String = If(value, String.Empty)
            ' Ordinal comparison skips InvalidateVisual when the text is unchanged, so repeated
            ' assignment of the same path costs no repaint.
            If String.Equals(_text, newText, StringComparison.Ordinal) Then Exit Property
            _text = newText
            InvalidateVisual()
        End Set
    End Property

#Region "DRAVOLIORenderEngine - Rendering"

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
        ' Bounds of one pixel or less in either direction draw nothing.
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Exit Sub

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        ' Half-pixel snapping keeps the 1-pixel outline stroke sharp.
        Dim snappedBounds As SKRect = PixelSnap.SnapRectHalf(pixelBounds)

        DrawBackground(canvas, ctx, snappedBounds, dpi)
        DrawText(canvas, ctx, snappedBounds, dpi)
    End Sub

    Private Sub DrawBackground(canvas As SKCanvas, ctx As ThemeContext, r As SKRect, dpi As Single)
        ' Corner radius scales with the DPI factor: 8 at 1.0, 12 at 1.5.
        Dim radius As Single = 8.0F * dpi

        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = ctx.TextColorTheme.MutedText.WithAlpha(18)
        }
            canvas.DrawRoundRect(r, radius, radius, fill)
        End Using

        Using stroke As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = 1.0F,
            .Color = ctx.TextColorTheme.MutedText.WithAlpha(45)
        }
            canvas.DrawRoundRect(r, radius, radius, stroke)
        End Using
    End Sub

    Private Sub DrawText(canvas As SKCanvas, ctx As ThemeContext, r As SKRect, dpi As Single)
        Dim padX As Single = 10.0F * dpi
        ' Whitespace-only text also shows the fallback label.
        Dim display As String = If(String.IsNullOrWhiteSpace(_text), "This PC", _text)
        ' Padding is applied only left and right; the text uses the full height for vertical
        ' centering.
        Dim textBounds As New SKRect(r.Left + padX, r.Top, r.Right - padX, r.Bottom)
        If textBounds.Width <= 1.0F OrElse textBounds.Height <= 1.0F Then Exit Sub

        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .SubpixelText = True,
            .LcdRenderText = True,
            .Color = ctx.TextColorTheme.PrimaryText.WithAlpha(210),
            .TextSize = 12.0F * dpi,
            .Typeface = SKTypeface.FromFamilyName("Segoe UI")
        }
            ' Falls back to the default typeface when the named family cannot be found.
            If paint.Typeface Is Nothing Then paint.Typeface = SKTypeface.Default

            Dim fitted As String = FitTextEndEllipsis(display, paint, textBounds.Width)
            Dim metrics As SKFontMetrics = paint.FontMetrics
            ' Skia's Ascent is negative, so subtracting half of Ascent+Descent centers the glyph
            ' box; with ascent -11 and descent 3 the baseline is MidY + 4.
            Dim y As Single = textBounds.MidY - ((metrics.Ascent + metrics.Descent) * 0.5F)
            ' Rounds the baseline to the nearest half pixel: 20.3 becomes 20.5.
            y = CSng(Math.Round(y * 2.0F, MidpointRounding.AwayFromZero) / 2.0)
            DRAVOLIOShapedText.DrawLeftToRight(canvas, fitted, textBounds.Left, y, paint)
        End Using
    End Sub

    ''' <summary>
    ''' Always True: the box asks to be left out of pointer routing.
    ''' </summary>
    Protected Overrides Function ExcludeFromPointerRouting() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns the text unchanged when it fits, an empty string when even "..." does not fit, and
    ''' otherwise "..." plus the longest suffix that fits, found by binary search.
    ''' </summary>
    Private Shared Function FitTextEndEllipsis(text As String, paint As SKPaint, maxWidth As Single) As String
        If String.IsNullOrEmpty(text) Then Return String.Empty
        If paint Is Nothing Then Return text
        If maxWidth <= 1.0F Then Return String.Empty
        If DRAVOLIOShapedText.MeasureWidth(text, paint) <= maxWidth Then Return text
        If DRAVOLIOShapedText.MeasureWidth("...", paint) > maxWidth Then Return String.Empty

        Dim lo As Integer = 0
        Dim hi As Integer = text.Length
        While lo < hi
            ' lo holds a suffix length known to fit and hi an upper bound; rounding mid up lets
            ' the loop end when hi = lo + 1. With length 10 and suffixes up to 4 fitting, mid runs
            ' 5, 2, 3, 4 and ends at lo = 4.
            Dim mid As Integer = (lo + hi + 1) \ 2
            If DRAVOLIOShapedText.MeasureWidth("..." & text.Substring(text.Length - mid), paint) <= maxWidth Then
                lo = mid
            Else
                hi = mid - 1
            End If
        End While
        ' No character fits beside the ellipsis, so only "..." is drawn.
        If lo <= 0 Then Return "..."
        Return "..." & text.Substring(text.Length - lo)
    End Function

#End Region

End Class
End Namespace
