' Draws a centered, fixed-style panel shell for a ready form and reports the panel rectangle and
' the content rectangle inside it. DrawShell clears the canvas, then sizes and centers the panel
' with GetPanelRect. It then has the panel shell renderer draw the panel with a plain header that
' holds only the title. MeasureShell computes the same panel rectangle without drawing, but it
' estimates the content rectangle from fixed insets rather than from the layout engine, so its
' content rectangle can differ from DrawShell's.
Imports ZenleNor.Icons
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOReadyFormRenderer
        Private Sub New()
        End Sub

        Friend Shared Function DrawShell(canvas As SKCanvas,
                                         width As Integer,
                                         height As Integer,
                                         ctx As JalriRexContext,
                                         Optional shellTitle As String = "DRAVOLIO",
                                         Optional dpi As Single = 1.0F) As DRAVOLIOReadyFormShellResult

            If canvas Is Nothing Then Return EmptyResult()
            If ctx Is Nothing OrElse ctx.Theme Is Nothing Then Return EmptyResult()
            If width <= 0 OrElse height <= 0 Then Return EmptyResult()

            dpi = ZenleNor.General.PixelSnap.SafeDpi(dpi)

            ' The whole canvas is cleared to transparent first, so any form content must be drawn
            ' after this call, not before.
            canvas.Clear(SKColors.Transparent)

            Dim panelRect As SKRect = GetPanelRect(width, height, dpi)
            Dim shellLayout As DRAVOLIOPanelShellResult = DrawPanelShell(canvas, ctx, panelRect, shellTitle, dpi)
            Dim contentRect As SKRect =
                If(Not shellLayout.ContentRectPx.IsEmpty,
                    shellLayout.ContentRectPx,
                    panelRect)

            Return New DRAVOLIOReadyFormShellResult() With {
                .PanelRect = panelRect,
                .ContentRect = contentRect
            }
        End Function

        Friend Shared Function MeasureShell(width As Integer,
                                            height As Integer,
                                            Optional dpi As Single = 1.0F) As DRAVOLIOReadyFormShellResult

            If width <= 0 OrElse height <= 0 Then Return EmptyResult()
            dpi = ZenleNor.General.PixelSnap.SafeDpi(dpi)

            Dim panelRect As SKRect = GetPanelRect(width, height, dpi)
            ' Fixed insets of 34 at the sides, 72 at the top and 24 at the bottom, scaled by dpi.
            ' At dpi 1, a panel of (140, 160, 660, 440) gives a content rectangle of (174, 232,
            ' 626, 416).
            Dim contentRect As New SKRect(
                panelRect.Left + 34.0F * dpi,
                panelRect.Top + 72.0F * dpi,
                panelRect.Right - 34.0F * dpi,
                panelRect.Bottom - 24.0F * dpi
            )

            Return New DRAVOLIOReadyFormShellResult() With {
                .PanelRect = panelRect,
                .ContentRect = contentRect
            }
        End Function

        Private Shared Function DrawPanelShell(canvas As SKCanvas,
                                               ctx As JalriRexContext,
                                               panelRect As SKRect,
                                               shellTitle As String,
                                               dpi As Single) As DRAVOLIOPanelShellResult

            ' No icon and no close button, and a blank or null title falls back to "DRAVOLIO". The
            ' five trailing True values sit in the slots the dialog host fills with DrawSeparator
            ' through DrawInnerRim.
            Dim headerSpec As DRAVOLIOPanelShellHeaderSpec = DRAVOLIOPanelShellHeaderSpec.Create(
                If(String.IsNullOrWhiteSpace(shellTitle), "DRAVOLIO", shellTitle.Trim()),
                String.Empty,
                DRAVOLIOIconKind.Info,
                False,
                False,
                DRAVOLIOPanelShellHeaderSize.Normal,
                DRAVOLIOPanelShellDensity.Normal
            ).Copy(
                Nothing,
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
                True
            )

            ' Padding and material key are not set here, so they keep whatever the spec builder
            ' starts with. The dialog host, by contrast, sets both from options.
            Dim spec As DRAVOLIOPanelShellSpec = DRAVOLIOPanelShellSpec.Create(panelRect) _
                .WithDensity(DRAVOLIOPanelShellDensity.Normal) _
                .WithHeader(headerSpec) _
                .WithSurfaceStrength(DRAVOLIOPanelShellStrength.Level5) _
                .WithBorderStrength(DRAVOLIOPanelShellStrength.Level5) _
                .WithSurfaceVisualStyleKey("platform.dialog-frame") _
                .Build()

            Return DRAVOLIOPanelShellRenderer.Draw(canvas, ctx, dpi, spec)
        End Function

        ''' <summary>
        ''' The size is capped at 520 by 280 (times dpi) after leaving a margin of 24 per side. It
        ''' is then raised to at least 320 by 180, and finally cut back so that at least 12 per side
        ''' remains, so the last clamp wins. At dpi 1, an 800 by 600 canvas gives a 520 by 280 panel
        ''' at (140, 160). A 300-wide canvas gives min(252, 520) = 252, which is raised to 320 and
        ''' then cut to 276, leaving 12 on each side.
        ''' </summary>
        Private Shared Function GetPanelRect(width As Integer, height As Integer, dpi As Single) As SKRect
            Dim w As Single = Math.Max(1.0F, CSng(width))
            Dim h As Single = Math.Max(1.0F, CSng(height))

            Dim panelWidth As Single = Math.Min(w - 48.0F * dpi, 520.0F * dpi)
            Dim panelHeight As Single = Math.Min(h - 48.0F * dpi, 280.0F * dpi)

            panelWidth = Math.Max(320.0F * dpi, panelWidth)
            panelHeight = Math.Max(180.0F * dpi, panelHeight)

            panelWidth = Math.Min(panelWidth, w - 24.0F * dpi)
            panelHeight = Math.Min(panelHeight, h - 24.0F * dpi)

            Dim left As Single = (w - panelWidth) * 0.5F
            Dim top As Single = (h - panelHeight) * 0.5F

            Return New SKRect(left, top, left + panelWidth, top + panelHeight)
        End Function

        ''' <summary>
        ''' Both rectangles are SKRect.Empty, so a caller can test either one with IsEmpty to detect
        ''' a rejected call.
        ''' </summary>
        Private Shared Function EmptyResult() As DRAVOLIOReadyFormShellResult
            Return New DRAVOLIOReadyFormShellResult() With {
                .PanelRect = SKRect.Empty,
                .ContentRect = SKRect.Empty
            }
        End Function
    End Class

End Namespace
