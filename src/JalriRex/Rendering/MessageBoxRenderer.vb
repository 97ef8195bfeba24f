' Paints a message box onto a SkiaSharp canvas from a layout computed elsewhere. Render checks its
' inputs and substitutes a default request and interaction state when they are missing. It then
' draws the panel shell, the company icon, the scrollable message and detail text with edge fades,
' the optional check box and the button row, in that order, so each later layer draws over the
' shell. All geometry comes from MessageBoxLayoutResult; this code only snaps it to half pixels
' and paints it. Button rendering also resizes the interaction state's ButtonStates list, and
' after Dispose, Render returns without painting.
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Components
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Values
Imports JalriRex.Values.Typography

Namespace JalriRex.Rendering
Friend NotInheritable Class MessageBoxRenderer
    Implements IDisposable

    ''' <summary>
    ''' Owned by this instance and disposed in Dispose; DrawButtons passes it the whole button row
    ''' in one RenderMany call.
    ''' </summary>
    Private ReadOnly _buttonRenderer As New DRAVOLIOButtonRenderer()
    ''' <summary>
    ''' Owned by this instance and disposed in Dispose; DrawCheckBox hands the check-box row to it.
    ''' </summary>
    Private ReadOnly _checkBoxPainter As New CheckBoxPainter()
    ''' <summary>
    ''' Set once by Dispose; Render, DrawCheckBox and DrawButtons check it and return without
    ''' drawing.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Shared by all instances, so the button contract is resolved once, on the first DrawButtons
    ''' call that reaches RenderMany. In Lazy's default thread-safe mode, an exception thrown by the
    ''' resolver is cached and rethrown on every later access.
    ''' </summary>
    Private Shared ReadOnly _buttonContractLazy As New Lazy(Of DRAVOLIOResolvedComponentContract)(
        Function() DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton)))

    ''' <summary>
    ''' Same pattern for the check-box contract, which is first resolved only when a check box is
    ''' actually drawn.
    ''' </summary>
    Private Shared ReadOnly _checkBoxContractLazy As New Lazy(Of DRAVOLIOResolvedComponentContract)(
        Function() DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCheckBox)))

    ''' <summary>
    ''' The caller supplies the layout and the panel contract; the button and check-box contracts
    ''' are resolved internally.
    ''' </summary>
    Public Sub Render(canvas As SKCanvas,
                          ctx As ThemeContext,
                          panelRectPx As SKRect,
                          request As MessageBoxRequest,
                          state As MessageBoxInteractionState,
                          layout As MessageBoxLayoutResult,
                          contract As DRAVOLIOResolvedComponentContract)

        ' A disposed renderer, any missing essential input, or a zero or negative panel size
        ' returns here before any drawing, so nothing is partially painted.
        If _disposed OrElse
           canvas Is Nothing OrElse
           ctx Is Nothing OrElse
           ctx.Typography Is Nothing OrElse
           panelRectPx.IsEmpty OrElse
           panelRectPx.Width <= 0 OrElse
           panelRectPx.Height <= 0 OrElse
           layout Is Nothing OrElse
           contract Is Nothing Then
            Return
        End If

        ' Runs before anything touches the canvas, so a contract that fails this check stops the
        ' frame before any layer is drawn.
        contract.AssertConsumable()

        ' Null request or state become fresh defaults so the helpers can rely on both; DrawButtons
        ' in particular returns when state is Nothing.
        If request Is Nothing Then request = New MessageBoxRequest()
        If state Is Nothing Then state = New MessageBoxInteractionState()

        Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
        ' Half-pixel snapping aligns 1 px strokes with device pixels; the icon rect and content
        ' viewport are snapped the same way below.
        panelRectPx = PixelSnap.SnapRectHalf(panelRectPx)

        ' A metrics object supplied on the request wins; otherwise a new default set is created
        ' for this frame.
        Dim metrics = If(Not request.MetricsOverride Is Nothing,
                         request.MetricsOverride,
                         MessageBoxMetricsDefaults.Create())

        ' The shell spec is built from the snapped rect, so the shell outline lines up with the
        ' snapped content rects.
        Dim spec = MessageBoxShellAdapter.CreateSpec(
        panelRectPx,
        request,
        state)

        ' The shell is drawn first, so everything after it sits on top of its surface.
        DRAVOLIOPanelShellRenderer.Draw(
        canvas,
        ctx,
        dpi,
        spec,
        contract)

        ' The remaining layers draw in this order over the shell, with the buttons last.
        DrawCompanyIcon(canvas, ctx, layout.CompanyIconRect, dpi, request)
        DrawContent(canvas, ctx, layout, dpi, state, metrics)
        DrawCheckBox(canvas, ctx, layout, dpi, request, state)
        DrawButtons(canvas, ctx, layout, dpi, request, state)
    End Sub

    ''' <summary>
    ''' Walks ctx.Theme.PanelShell and returns Nothing if ctx or its Theme is missing; callers treat
    ''' Nothing as a reason to skip their layer.
    ''' </summary>
    Private Shared Function ResolveShellTheme(ctx As ThemeContext) As IPanelShellTheme
        Return If(ctx Is Nothing, Nothing, If(ctx.Theme Is Nothing, Nothing, ctx.Theme.PanelShell))
    End Function

    ''' <summary>
    ''' Draws the request's image scaled into the snapped rect, or, in fallback mode, a tinted disc
    ''' with a ring and the first letter of FallbackText. ShowImage without an image draws nothing,
    ''' because it falls through to the ShowFallback test and returns.
    ''' </summary>
    Private Shared Sub DrawCompanyIcon(canvas As SKCanvas,
                                       ctx As ThemeContext,
                                       companyIconRect As SKRect,
                                       dpi As Single,
                                       request As MessageBoxRequest)

        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If companyIconRect.IsEmpty OrElse request Is Nothing Then Return
        If request.CompanyIcon Is Nothing Then Return

        Dim iconSpec = request.CompanyIcon
        Dim rect = PixelSnap.SnapRectHalf(companyIconRect)
        If rect.IsEmpty OrElse rect.Width <= 0 OrElse rect.Height <= 0 Then Return

        If iconSpec.Mode = MessageBoxCompanyIconMode.ShowImage AndAlso Not iconSpec.Image Is Nothing Then
            canvas.DrawImage(iconSpec.Image, rect)
            Return
        End If

        If iconSpec.Mode <> MessageBoxCompanyIconMode.ShowFallback Then Return

        Dim shell = ResolveShellTheme(ctx)
        If shell Is Nothing Then Return

        ' Null or blank fallback text leaves no letter to show, so the disc is skipped as well.
        Dim text = If(iconSpec.FallbackText, String.Empty).Trim()
        If text.Length = 0 Then Return

        ' The title text colour is the accent for the fill, the ring and the letter, each with its
        ' own alpha value, so the badge follows the theme's text colour.
        Dim accent = shell.Text.Title
        Dim fill = ColorMath.WithAlpha(accent, 28.0F)
        Dim ring = ColorMath.WithAlpha(accent, 92.0F)

        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = fill
        }
            canvas.DrawOval(rect, paint)
        End Using

        ' The ring stroke scales with dpi but never drops below one pixel: dpi 2 gives 2.2 px, and
        ' dpi 0.5 gives 1 px instead of 0.55.
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.1F * dpi),
            .Color = ring
        }
            canvas.DrawOval(rect, paint)
        End Using

        ' The disc and ring are still drawn when Typography is missing; only the letter is
        ' skipped.
        If ctx.Typography Is Nothing Then Return

        ' Only the first character of the trimmed text is shown, upper-cased
        ' culture-independently, so "  zeta" becomes "Z".
        Dim glyph = text.Substring(0, 1).ToUpperInvariant()
        TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                    ctx.Typography,
                                                    glyph,
                                                    rect,
                                                    dpi,
                                                    TextStyle.Small,
                                                    accent,
                                                    TypographyTextPrimitives.TextAlign.Center,
                                                    False,
                                                    Nothing,
                                                    0.6F,
                                                    18,
                                                    0,
                                                    0.75F,
                                                    Nothing,
                                                    Nothing)
    End Sub


    ''' <summary>
    ''' Draws the message and detail paragraphs inside the content viewport, shifted up by the
    ''' scroll offset, then overlays top and bottom fades that show more content is hidden.
    ''' </summary>
    Private Shared Sub DrawContent(canvas As SKCanvas,
                                ctx As ThemeContext,
                                layout As MessageBoxLayoutResult,
                                dpi As Single,
                                state As MessageBoxInteractionState,
                                metrics As MessageBoxMetrics)

        If canvas Is Nothing OrElse
        ctx Is Nothing OrElse
        layout Is Nothing OrElse
        ctx.Typography Is Nothing OrElse
        layout.ContentViewportRect.IsEmpty Then
            Return
        End If

        Dim panelShell = ResolveShellTheme(ctx)
        If panelShell Is Nothing Then Return

        Dim viewport = PixelSnap.SnapRectHalf(layout.ContentViewportRect)
        If viewport.IsEmpty OrElse viewport.Width <= 0 OrElse viewport.Height <= 0 Then Return

        ' The offset is clamped into 0..MaxContentScrollOffsetY so an overshooting value cannot
        ' scroll past the text. A value of 120 with a maximum of 80 draws at 80, and -5 draws at
        ' 0.
        Dim scrollY = If(Not state Is Nothing, state.ContentScrollOffsetY, 0.0F)
        scrollY = Math.Max(0.0F, Math.Min(scrollY, layout.MaxContentScrollOffsetY))

        ' Save/Restore inside Try/Finally keeps the viewport clip from carrying over to the check
        ' box and buttons, even if a text draw throws.
        canvas.Save()
        Try
            ' The clip is not antialiased, so lines scrolled outside the viewport are cut off with
            ' a hard edge instead of drawing over the rows below.
            canvas.ClipRect(viewport, SKClipOperation.Intersect, False)

            If Not layout.MessageRect.IsEmpty AndAlso
               Not layout.MessageLines Is Nothing AndAlso
               layout.MessageLines.Count > 0 Then

                ' Message text uses the Body style in the title colour with 1.35 dpi-scaled extra
                ' leading; detail text uses the Small style in the detail colour with 1.28.
                Dim bodyPaint = ctx.Typography.GetPaint(TextStyle.Body, panelShell.Text.Title)

                If bodyPaint IsNot Nothing Then
                    ' Both paragraphs move by the same -scrollY, so they scroll together as one
                    ' block.
                    DrawParagraphLines(canvas,
                                       OffsetRect(layout.MessageRect, 0, -scrollY),
                                       layout.MessageLines,
                                       bodyPaint,
                                       1.35F * dpi)


                End If
            End If

            If Not layout.DetailRect.IsEmpty AndAlso
               Not layout.DetailLines Is Nothing AndAlso
               layout.DetailLines.Count > 0 Then

                Dim detailPaint = ctx.Typography.GetPaint(TextStyle.Small, panelShell.Text.Detail)
                If detailPaint IsNot Nothing Then
                    DrawParagraphLines(canvas,
                                       OffsetRect(layout.DetailRect, 0, -scrollY),
                                       layout.DetailLines,
                                       detailPaint,
                                       1.28F * dpi)


                End If
            End If
        Finally
            canvas.Restore()
        End Try

        ' Drawn after Restore, so the fades are not clipped, but their rects are built inside the
        ' viewport.
        DrawContentScrollFades(canvas,
                               ctx,
                               viewport,
                               scrollY,
                               layout.MaxContentScrollOffsetY,
                               dpi,
                               metrics)
    End Sub

''' <summary>
''' Draws pre-wrapped lines downward from rect.Top. The rect's bottom and right edges are never
''' checked, so overflow is limited only by the caller's clip.
''' </summary>
Private Shared Sub DrawParagraphLines(canvas As SKCanvas,
                                      rect As SKRect,
                                      lines As List(Of String),
                                      paint As SKPaint,
                                      extraLeading As Single)

    If canvas Is Nothing OrElse
       rect.IsEmpty OrElse
       paint Is Nothing OrElse
       lines Is Nothing OrElse
       lines.Count = 0 Then
        Return
    End If

    Dim metrics = paint.FontMetrics
    ' SkiaSharp's Ascent is negative, so the first baseline sits one ascent below the top. With
    ' Ascent -12, Descent 4 and 1.35 extra leading, the baselines fall at Top+12, Top+29.35 and
    ' Top+46.7.
    Dim lineHeight = (-metrics.Ascent + metrics.Descent) + extraLeading
    Dim y = rect.Top - metrics.Ascent

    For Each lineText In lines
        ' A null entry draws as an empty line but still advances y, so the later lines stay in
        ' place.
        canvas.DrawText(If(lineText, String.Empty), rect.Left, y, paint)
        y += lineHeight
    Next
End Sub


''' <summary>
''' Returns a translated copy; DrawContent passes dy = -scrollY so the text moves up as the content
''' scrolls down.
''' </summary>
Private Shared Function OffsetRect(r As SKRect, dx As Single, dy As Single) As SKRect
    Return New SKRect(
        r.Left + dx,
        r.Top + dy,
        r.Right + dx,
        r.Bottom + dy
    )
End Function

    ''' <summary>
    ''' Each fade is a gradient from a translucent mid-surface colour to transparent, laid over one
    ''' edge of the text. No fades are drawn when the content fits, that is, when the maximum offset
    ''' is 0.5 px or less.
    ''' </summary>
    Private Shared Sub DrawContentScrollFades(canvas As SKCanvas,
                                              ctx As ThemeContext,
                                              viewport As SKRect,
                                              scrollY As Single,
                                              maxScrollY As Single,
                                              dpi As Single,
                                              metrics As MessageBoxMetrics)

        If canvas Is Nothing OrElse
           ctx Is Nothing OrElse
           viewport.IsEmpty OrElse
           maxScrollY <= 0.5F Then
            Return
        End If

        If metrics Is Nothing Then
            metrics = MessageBoxMetricsDefaults.Create()
        End If

        Dim panelShell = ResolveShellTheme(ctx)
        If panelShell Is Nothing Then Return

        ' Fade height is the metric in DIPs times dpi, but never less than 4 DIPs. A 10 DIP metric
        ' at dpi 1.5 gives 15 px; a 2 DIP metric at the same dpi gives 6 px.
        Dim fadeHeight = Math.Max(4.0F * dpi, metrics.ContentScrollFadeHeightDip * dpi)
        Dim fadeBase = ColorMath.WithAlpha(panelShell.Surface.Mid, 170.0F)

        ' The 0.5 px tolerance keeps the fades stable against float rounding at either end. The
        ' top fade appears once the content is scrolled past 0.5 px, and the bottom fade stays
        ' until the offset is within 0.5 px of the maximum, so both show mid-scroll.
        If scrollY > 0.5F Then
            ' Clamped to the viewport, so a viewport shorter than the fade is not overdrawn.
            Dim topFade As New SKRect(
            viewport.Left,
            viewport.Top,
            viewport.Right,
            Math.Min(viewport.Bottom, viewport.Top + fadeHeight))

            Using shader = SKShader.CreateLinearGradient(
            New SKPoint(topFade.Left, topFade.Top),
            New SKPoint(topFade.Left, topFade.Bottom),
            New SKColor() {fadeBase, SKColors.Transparent},
            New Single() {0.0F, 1.0F},
            SKShaderTileMode.Clamp)

                Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader
            }
                    canvas.DrawRect(topFade, paint)
                End Using
            End Using
        End If

        If scrollY < maxScrollY - 0.5F Then
            Dim bottomFade As New SKRect(
            viewport.Left,
            Math.Max(viewport.Top, viewport.Bottom - fadeHeight),
            viewport.Right,
            viewport.Bottom)

            Using shader = SKShader.CreateLinearGradient(
            New SKPoint(bottomFade.Left, bottomFade.Top),
            New SKPoint(bottomFade.Left, bottomFade.Bottom),
            New SKColor() {SKColors.Transparent, fadeBase},
            New Single() {0.0F, 1.0F},
            SKShaderTileMode.Clamp)

                Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader
            }
                    canvas.DrawRect(bottomFade, paint)
                End Using
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Draws the check-box row only when the request asks for one and the layout reserved a row.
    ''' Without a state, the box is drawn neither hovered nor pressed.
    ''' </summary>
    Private Sub DrawCheckBox(canvas As SKCanvas,
                             ctx As ThemeContext,
                             layout As MessageBoxLayoutResult,
                             dpi As Single,
                             request As MessageBoxRequest,
                             state As MessageBoxInteractionState)

        If _disposed OrElse
           canvas Is Nothing OrElse
           ctx Is Nothing OrElse
           layout Is Nothing OrElse
           request Is Nothing OrElse
           Not request.ShowCheckBox Then
            Return
        End If

        If layout.CheckBoxRowRect.IsEmpty Then Return
        _checkBoxPainter.Draw(canvas,
                              ctx,
                              layout.CheckBoxRowRect,
                              If(request.CheckBoxText, String.Empty),
                              dpi,
                              If(state Is Nothing, False, state.CheckBoxHover),
                              If(state Is Nothing, False, state.CheckBoxPressed),
                              False,
                              True,
                              request.CheckBoxChecked,
                              _checkBoxContractLazy.Value)

    End Sub


    ''' <summary>
    ''' Pairs each button spec with its interaction state and layout rect by index, so all three
    ''' lists must have the same length.
    ''' </summary>
    Private Sub DrawButtons(canvas As SKCanvas,
                            ctx As ThemeContext,
                            layout As MessageBoxLayoutResult,
                            dpi As Single,
                            request As MessageBoxRequest,
                            state As MessageBoxInteractionState)

        If _disposed OrElse
           canvas Is Nothing OrElse
           ctx Is Nothing OrElse
           layout Is Nothing OrElse
           ctx.ButtonTheme Is Nothing Then
            Return
        End If

        Dim buttons = MessageBoxLayoutEngine.GetSafeButtons(request)
        If buttons Is Nothing OrElse buttons.Count = 0 Then Return

        ' Rects from a layout built for a different number of buttons would not line up, so a
        ' count mismatch skips the whole row.
        If layout.ButtonRects Is Nothing OrElse layout.ButtonRects.Count <> buttons.Count OrElse state Is Nothing Then
            Return
        End If

        ' Brings state.ButtonStates to exactly one entry per button before the loop indexes it.
        EnsureButtonStatesCapacity(state, buttons)

        Dim states As New List(Of DRAVOLIOButtonState)(buttons.Count)

        For i As Integer = 0 To buttons.Count - 1

            Dim specButton = buttons(i)
            Dim interactionState = state.ButtonStates(i)

            Dim visualState = interactionState

            ' The enabled flag comes from the spec on every frame, not from the stored state; a
            ' null spec renders as disabled.
            visualState.IsEnabled = specButton IsNot Nothing AndAlso specButton.IsEnabled

            states.Add(visualState)
        Next

        _buttonRenderer.RenderMany(canvas,
                           ctx,
                           layout.ButtonRects,
                           dpi,
                           buttons,
                           states,
                           _buttonContractLazy.Value,
                           Nothing,
                           Nothing)

    End Sub

    ''' <summary>
    ''' Matches the stored list's length to the buttons while keeping existing entries, so hover or
    ''' press state on the remaining buttons carries over. For example, one stored state and three
    ''' buttons adds defaults for indices 1 and 2, each enabled according to its spec; four stored
    ''' states and two buttons drops the last two.
    ''' </summary>
    Private Shared Sub EnsureButtonStatesCapacity(state As MessageBoxInteractionState, buttons As IReadOnlyList(Of DRAVOLIOButtonSpec))
        If state Is Nothing Then Return

        Dim count = If(buttons Is Nothing, 0, buttons.Count)
        If state.ButtonStates Is Nothing Then
            state.ButtonStates = New List(Of DRAVOLIOButtonState)(count)
        End If

        While state.ButtonStates.Count < count
            Dim specButton = buttons(state.ButtonStates.Count)
            Dim enabled = specButton IsNot Nothing AndAlso specButton.IsEnabled
            state.ButtonStates.Add(DRAVOLIOButtonState.CreateDefault(enabled))
        End While

        While state.ButtonStates.Count > count
            state.ButtonStates.RemoveAt(state.ButtonStates.Count - 1)
        End While
    End Sub

    ''' <summary>
    ''' A second call returns at once. Each painter is disposed in its own Try, so a failure in the
    ''' first does not stop the second; exceptions are passed to DRAVOLIOExceptionSilencer.Swallow.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        Try
            _buttonRenderer.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
        End Try

        Try
            _checkBoxPainter.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
        End Try
    End Sub
End Class
End Namespace
