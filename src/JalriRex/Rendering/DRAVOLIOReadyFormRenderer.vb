' Draws a centred panel shell onto a cleared, transparent canvas and returns its panel and content
' rects. DrawShell sizes the panel with GetPanelRect, builds the header and shell specs in
' DrawPanelShell, and lets DRAVOLIOPanelShellRenderer draw them and choose the content rect.
' MeasureShell computes the same panel rect without drawing, using fixed content insets. Both
' return empty rects when the input is invalid.
Imports SkiaSharp

Imports JalriRex.General
Imports JalriRex.Icons
Imports JalriRex.Theming

Namespace JalriRex.Rendering
''' <summary>
''' Low-level renderer that draws a generic DRAVOLIOPanelShell and exposes a stable content rect.
''' </summary>
Friend NotInheritable Class DRAVOLIOReadyFormRenderer
    ''' <summary>
    ''' The private constructor prevents instances; the class is used only through its shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Any previous content is cleared first. If the shell renderer reports an empty content rect,
    ''' the whole panel rect is used instead.
    ''' </summary>
    Public Shared Function DrawShell(canvas As SKCanvas,
                                     width As Integer,
                                     height As Integer,
                                     ctx As ThemeContext,
                                     Optional shellTitle As String = "DRAVOLIO",
                                     Optional dpi As Single = 1.0F) As DRAVOLIOReadyFormShellResult
        If canvas Is Nothing Then Return EmptyResult()
        If ctx Is Nothing OrElse ctx.Theme Is Nothing Then Return EmptyResult()
        If width <= 0 OrElse height <= 0 Then Return EmptyResult()

        dpi = PixelSnap.SafeDpi(dpi)
        canvas.Clear(SKColors.Transparent)

        Dim panelRect = GetPanelRect(width, height, dpi)
        Dim shellResult = DrawPanelShell(canvas, ctx, panelRect, shellTitle, dpi)

        ' DRAVOLIOPanelShellRenderer decides the useful content rect. Keep a defensive fallback
        ' only if the shell cannot provide an explicit non-empty rect.
        Dim contentRect = If(Not shellResult.ContentRectPx.IsEmpty, shellResult.ContentRectPx, panelRect)

        Return New DRAVOLIOReadyFormShellResult() With {
            .PanelRect = panelRect,
            .ContentRect = contentRect
        }
    End Function

    ''' <summary>
    ''' Uses fixed DPI-scaled insets, 34 px on each side, 72 px at the top and 24 px at the bottom,
    ''' without consulting the shell renderer.
    ''' </summary>
    Public Shared Function MeasureShell(width As Integer,
                                        height As Integer,
                                        Optional dpi As Single = 1.0F) As DRAVOLIOReadyFormShellResult
        If width <= 0 OrElse height <= 0 Then Return EmptyResult()

        dpi = PixelSnap.SafeDpi(dpi)

        Dim panelRect = GetPanelRect(width, height, dpi)
        Dim contentRect = New SKRect(
            panelRect.Left + (34.0F * dpi),
            panelRect.Top + (72.0F * dpi),
            panelRect.Right - (34.0F * dpi),
            panelRect.Bottom - (24.0F * dpi))

        Return New DRAVOLIOReadyFormShellResult() With {
            .PanelRect = panelRect,
            .ContentRect = contentRect
        }
    End Function

    Private Shared Function DrawPanelShell(canvas As SKCanvas,
                                           ctx As ThemeContext,
                                           panelRect As SKRect,
                                           shellTitle As String,
                                           dpi As Single) As DRAVOLIOPanelShellResult
        ' A blank title falls back to "DRAVOLIO". Any other title is trimmed.
        Dim headerSpec = DRAVOLIOPanelShellHeaderSpec.Create(
            If(String.IsNullOrWhiteSpace(shellTitle), "DRAVOLIO", shellTitle.Trim()),
            String.Empty,
            DRAVOLIOIconKind.Info,
            False,
            False,
            DRAVOLIOPanelShellHeaderSize.Normal,
            DRAVOLIOPanelShellDensity.Normal
            ).Copy(Nothing,
                   Nothing,
                   Nothing,
                   Nothing,
                   Nothing,
                   Nothing,
                   Nothing,
                   Nothing,
                   False,
                   Nothing,
                   Nothing,
                   Nothing,
                   True,
                   True,
                   True,
                   True,
                   True)

        ' The shell uses Normal density, Level5 for both surface and border, and the "theme.frame"
        ' material key.
        Dim shellSpec = DRAVOLIOPanelShellSpec.
            Create(panelRect).
            WithDensity(DRAVOLIOPanelShellDensity.Normal).
            WithHeader(headerSpec).
            WithSurfaceStrength(DRAVOLIOPanelShellStrength.Level5).
            WithBorderStrength(DRAVOLIOPanelShellStrength.Level5).
            WithSurfaceMaterialKey("theme.frame").
            Build()

        Return DRAVOLIOPanelShellRenderer.Draw(canvas, ctx, dpi, shellSpec)
    End Function

    ''' <summary>
    ''' Example at DPI 1 with an 800×600 form: 520×280 at (140,160). The minimums of 320×180 apply
    ''' when the form is small. The final clamp then keeps a 12 px margin, so a 300×200 form gets
    ''' 276×176 at (12,12).
    ''' </summary>
    Private Shared Function GetPanelRect(width As Integer, height As Integer, dpi As Single) As SKRect
        Dim formWidth = Math.Max(1.0F, CSng(width))
        Dim formHeight = Math.Max(1.0F, CSng(height))

        Dim panelWidth = Math.Min(formWidth - (48.0F * dpi), 520.0F * dpi)
        Dim panelHeight = Math.Min(formHeight - (48.0F * dpi), 280.0F * dpi)

        panelWidth = Math.Max(320.0F * dpi, panelWidth)
        panelHeight = Math.Max(180.0F * dpi, panelHeight)

        panelWidth = Math.Min(panelWidth, formWidth - (24.0F * dpi))
        panelHeight = Math.Min(panelHeight, formHeight - (24.0F * dpi))

        Dim left = (formWidth - panelWidth) * 0.5F
        Dim top = (formHeight - panelHeight) * 0.5F

        Return New SKRect(left, top, left + panelWidth, top + panelHeight)
    End Function

    ''' <summary>
    ''' Both rects are SKRect.Empty, which callers receive for a null canvas, a missing theme, or a
    ''' non-positive size.
    ''' </summary>
    Private Shared Function EmptyResult() As DRAVOLIOReadyFormShellResult
        Return New DRAVOLIOReadyFormShellResult() With {
            .PanelRect = SKRect.Empty,
            .ContentRect = SKRect.Empty
        }
    End Function

End Class
End Namespace
