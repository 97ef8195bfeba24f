Option Strict On
Option Explicit On

Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.General
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Components
Public NotInheritable Class DRAVOLIOToolbarSeparator
    Inherits ControlsBase

    ''' <summary>
    ''' Resolved once for the type and shared by every instance.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToolbarSeparator))

    Public Sub New()
    End Sub

    Protected Overrides Sub Render(canvas As SKCanvas,
                                   ctx As ThemeContext,
                                   pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        ' Slots 1 px or smaller in either dimension draw nothing.
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
        ' The result scales DIP to pixels: at 1.5 the 5 DIP inset becomes 7.5 px.
        Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
        Dim xMid = pixelBounds.MidX
        ' The line stops 5 DIP short of the top and bottom edges, centred horizontally in the
        ' slot.
        Dim top = pixelBounds.Top + (5.0F * dpi)
        ' If the slot is shorter than the two insets (8 px at scale 1), top ends below bottom and
        ' a short reversed segment is drawn.
        Dim bottom = pixelBounds.Bottom - (5.0F * dpi)
        ' The stroke stays 1 px at every scale, and an alpha of 55 out of 255 keeps the muted
        ' colour faint.
        Using separatorPaint = New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = 1.0F,
            .Color = ctx.TextColorTheme.MutedText.WithAlpha(55)
        }
            canvas.DrawLine(xMid, top, xMid, bottom, separatorPaint)
        End Using
    End Sub

    ''' <summary>
    ''' Returns True, so the separator is left out of pointer routing.
    ''' </summary>
    Protected Overrides Function ExcludeFromPointerRouting() As Boolean
        Return True
    End Function
End Class
End Namespace
