' Paints a MessageBox onto a Skia canvas from an already computed layout, the request and the
' current hover, press and scroll state. Render draws in a fixed order: the panel shell, the
' company icon, the scrolled message and detail text clipped to the content viewport with edge
' fades, the checkbox, and last the buttons, so later layers sit on top. The instance owns a
' button renderer and a checkbox painter that Dispose releases, after which every draw call
' returns without painting. Drawing also resizes the interaction state's button-state list to
' match the current buttons.
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Rendering

    '''<summary>
    ''' Dumb painter for MessageBox.
    ''' </summary>
    Friend NotInheritable Class MessageBoxRenderer
        Implements IDisposable

        ''' <summary>
        ''' Contracts are resolved once, on first use. With the default Lazy mode, an exception from
        ''' ResolveContractOrThrow is cached and thrown again on each later access to Value.
        ''' </summary>
        Private Shared ReadOnly _buttonContractLazy As New Lazy(Of DRAVOLIOResolvedComponentContract)(
            Function()
                Return DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton))
            End Function)
        Private Shared ReadOnly _checkBoxContractLazy As New Lazy(Of DRAVOLIOResolvedComponentContract)(
            Function()
                Return DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCheckBox))
            End Function)

        ''' <summary>
        ''' Both helpers belong to this instance and are released only in Dispose.
        ''' </summary>
        Private ReadOnly _buttonRenderer As New DRAVOLIOButtonRenderer()
        Private ReadOnly _checkBoxPainter As New CheckBoxPainter()
        ''' <summary>
        ''' Set once by Dispose and never cleared; Render, DrawCheckBox and DrawButtons check it.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub Render(canvas As SKCanvas,
                          ctx As JalriRexContext,
                          panelRectPx As SKRect,
                          request As MessageBoxRequest,
                          state As MessageBoxInteractionState,
                          layout As MessageBoxLayoutResult)
            ' Any missing prerequisite makes the whole frame draw nothing, not even the shell.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return
            If panelRectPx.IsEmpty OrElse panelRectPx.Width <= 0.0F OrElse panelRectPx.Height <= 0.0F Then Return
            If layout Is Nothing Then Return

            ' Missing request or state become defaults, so hover and press flags are all off, and
            ' any button states added to that temporary state are not kept by the caller.
            If request Is Nothing Then request = New MessageBoxRequest()
            If state Is Nothing Then state = New MessageBoxInteractionState()

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            ' The panel rect is snapped once here, and the shell spec is built from that snapped
            ' rect.
            panelRectPx = PixelSnap.SnapRectHalf(panelRectPx)
            ' Metrics are used only to size the scroll fades.
            Dim metrics = If(request.MetricsOverride, MessageBoxMetricsDefaults.Create())

            ' The shell goes down first because every later step paints over it.
            Dim shellSpec = MessageBoxShellAdapter.CreateSpec(panelRectPx, request, state)
            DRAVOLIOPanelShellRenderer.Draw(canvas, ctx, dpi, shellSpec)

            DrawCompanyIcon(canvas, ctx, layout.CompanyIconRect, dpi, request)
            DrawContent(canvas, ctx, layout, dpi, state, metrics)
            DrawCheckBox(canvas, ctx, layout, dpi, request, state)
            DrawButtons(canvas, ctx, layout, dpi, request, state)
        End Sub

        ''' <summary>
        ''' Returns Nothing for a null context; every caller then skips its drawing.
        ''' </summary>
        Private Shared Function ResolveSurfaceTheme(ctx As JalriRexContext) As DRAVOLIOSurfaceThemeProfile
            If ctx Is Nothing Then Return Nothing
            Return DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)
        End Function

        ''' <summary>
        ''' Image mode stretches the image into the snapped rect. Fallback mode draws a tinted
        ''' circle with a ring and the first character of the fallback text, upper-cased and
        ''' centred.
        ''' </summary>
        Private Shared Sub DrawCompanyIcon(canvas As SKCanvas,
                                           ctx As JalriRexContext,
                                           companyIconRect As SKRect,
                                           dpi As Single,
                                           request As MessageBoxRequest)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse companyIconRect.IsEmpty OrElse request Is Nothing OrElse request.CompanyIcon Is Nothing Then Return
            Dim iconSpec = request.CompanyIcon
            Dim snappedRect = PixelSnap.SnapRectHalf(companyIconRect)
            If snappedRect.IsEmpty OrElse snappedRect.Width <= 0.0F OrElse snappedRect.Height <= 0.0F Then Return

            ' If the mode is ShowImage but Image is Nothing, the next check fails too, so nothing
            ' is drawn.
            If iconSpec.Mode = MessageBoxCompanyIconMode.ShowImage AndAlso iconSpec.Image IsNot Nothing Then
                canvas.DrawImage(iconSpec.Image, snappedRect)
                Return
            End If

            If iconSpec.Mode <> MessageBoxCompanyIconMode.ShowFallback Then Return
            Dim surfaceTheme = ResolveSurfaceTheme(ctx)
            If surfaceTheme Is Nothing Then Return
            ' Whitespace-only or missing fallback text draws no circle at all.
            Dim fallbackText = If(iconSpec.FallbackText, String.Empty).Trim()
            If fallbackText.Length = 0 Then Return

            Dim border = surfaceTheme.Chrome.TextTitle
            ' Fill and ring share the hue of the title text and differ only in alpha, 28 for the
            ' fill and 92 for the ring.
            Dim fillColor = ColorMath.WithAlpha(border, 28.0F)
            Dim borderColor = ColorMath.WithAlpha(border, 92.0F)

            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = fillColor
            }
                canvas.DrawOval(snappedRect, fillPaint)
            End Using
            Using strokePaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.1F * dpi),
                .Color = borderColor
            }
                canvas.DrawOval(snappedRect, strokePaint)
            End Using

            ' Without typography the circle is still shown and only the letter is skipped.
            If ctx.Typography Is Nothing Then Return

            Dim fallbackGlyph = fallbackText.Substring(0, 1).ToUpperInvariant()
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx.Typography, fallbackGlyph, snappedRect, dpi,
                                          DRAVOLIOTypography.DRAVOLIOTextStyle.Small, surfaceTheme.Chrome.TextTitle,
                                          TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0,
                                          0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Message and detail text are drawn inside a clip of the snapped viewport and shifted up
        ''' by the clamped scroll offset. Fades are drawn afterwards, outside that clip, over the
        ''' viewport edges.
        ''' </summary>
        Private Shared Sub DrawContent(canvas As SKCanvas,
                                       ctx As JalriRexContext,
                                       layout As MessageBoxLayoutResult,
                                       dpi As Single,
                                       state As MessageBoxInteractionState,
                                       metrics As MessageBoxMetrics)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse layout Is Nothing OrElse ctx.Typography Is Nothing Then Return
            If layout.ContentViewportRect.IsEmpty Then Return

            Dim surfaceTheme = ResolveSurfaceTheme(ctx)
            If surfaceTheme Is Nothing Then Return

            Dim viewport = PixelSnap.SnapRectHalf(layout.ContentViewportRect)
            If viewport.IsEmpty OrElse viewport.Width <= 0.0F OrElse viewport.Height <= 0.0F Then Return
            Dim scrollY = 0.0F
            If state IsNot Nothing Then
                scrollY = state.ContentScrollOffsetY
            End If
            ' Clamps the stored offset into the range 0 to MaxContentScrollOffsetY: an offset of
            ' 250 with a maximum of 180 draws at 180, and a negative offset draws at 0.
            scrollY = Math.Max(0.0F, Math.Min(scrollY, layout.MaxContentScrollOffsetY))

            ' Save paired with Restore in Finally keeps the clip from reaching the checkbox and
            ' buttons even if text drawing throws.
            canvas.Save()
            Try
                canvas.ClipRect(viewport, SKClipOperation.Intersect, False)

                If Not layout.MessageRect.IsEmpty AndAlso layout.MessageLines IsNot Nothing AndAlso layout.MessageLines.Count > 0 Then
                    ' The message uses the Body style in the title color, and the detail uses the
                    ' Small style in the detail color.
                    Dim messagePaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, surfaceTheme.Chrome.TextTitle)
                    If messagePaint IsNot Nothing Then
                        ' Leading tokens are in DIPs, so they are multiplied by dpi to get pixels.
                        DrawParagraphLines(canvas, OffsetRect(layout.MessageRect, 0.0F, -scrollY), layout.MessageLines, messagePaint, MessageBoxTokens.MessageLeadingDip * dpi)
                    End If
                End If

                If Not layout.DetailRect.IsEmpty AndAlso layout.DetailLines IsNot Nothing AndAlso layout.DetailLines.Count > 0 Then
                    Dim detailPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, surfaceTheme.Chrome.TextDetail)
                    If detailPaint IsNot Nothing Then
                        DrawParagraphLines(canvas, OffsetRect(layout.DetailRect, 0.0F, -scrollY), layout.DetailLines, detailPaint, MessageBoxTokens.DetailLeadingDip * dpi)
                    End If
                End If
            Finally
                canvas.Restore()
            End Try

            DrawContentScrollFades(canvas, ctx, viewport, scrollY, layout.MaxContentScrollOffsetY, dpi, metrics)
        End Sub

        ''' <summary>
        ''' Skia reports Ascent as negative, so rect.Top minus Ascent places the first baseline one
        ''' ascent below the top. Each later line moves down by descent minus ascent plus
        ''' extraLeading; with ascent -12, descent 4 and leading 2, baselines fall at Top+12,
        ''' Top+30, Top+48. Lines are not limited to rect, so only the caller's clip cuts overflow.
        ''' Null entries draw as empty strings but still take a line.
        ''' </summary>
        Private Shared Sub DrawParagraphLines(canvas As SKCanvas,
                                              rect As SKRect,
                                              lines As List(Of String),
                                              paint As SKPaint,
                                              extraLeading As Single)
            If canvas Is Nothing OrElse rect.IsEmpty OrElse paint Is Nothing OrElse lines Is Nothing OrElse lines.Count = 0 Then Return

            Dim metrics = paint.FontMetrics
            Dim [step] = metrics.Descent - metrics.Ascent + extraLeading
            Dim baseline = rect.Top - metrics.Ascent

            For Each lineText In lines
                canvas.DrawText(If(lineText, String.Empty), rect.Left, baseline, paint)
                baseline += [step]
            Next
        End Sub

        ''' <summary>
        ''' Returns a translated copy; width and height are unchanged.
        ''' </summary>
        Private Shared Function OffsetRect(r As SKRect, dx As Single, dy As Single) As SKRect
            Return New SKRect(r.Left + dx, r.Top + dy, r.Right + dx, r.Bottom + dy)
        End Function

        ''' <summary>
        ''' Fades appear only when the content can scroll more than half a pixel. The top fade shows
        ''' once scrolled past 0.5, and the bottom fade while more than 0.5 remains. With a maximum
        ''' of 180, an offset of 0 gives only the bottom fade, 90 gives both, and 180 gives only the
        ''' top.
        ''' </summary>
        Private Shared Sub DrawContentScrollFades(canvas As SKCanvas,
                                                  ctx As JalriRexContext,
                                                  viewport As SKRect,
                                                  scrollY As Single,
                                                  maxScrollY As Single,
                                                  dpi As Single,
                                                  metrics As MessageBoxMetrics)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse viewport.IsEmpty OrElse maxScrollY <= 0.5F Then Return
            If metrics Is Nothing Then metrics = MessageBoxMetricsDefaults.Create()

            Dim surfaceTheme = ResolveSurfaceTheme(ctx)
            If surfaceTheme Is Nothing Then Return

            ' At least 4 DIPs tall; a 12-DIP metric at dpi 1.5 gives 18 px.
            Dim fadeHeight = Math.Max(4.0F * dpi, metrics.ContentScrollFadeHeightDip * dpi)
            Dim fadeBaseColor = ColorMath.WithAlpha(surfaceTheme.Material.Mid, 170.0F)

            If scrollY > 0.5F Then
                ' Capped at the viewport bottom, so a viewport shorter than the fade is covered
                ' but not overrun.
                Dim topRect = New SKRect(viewport.Left, viewport.Top, viewport.Right, Math.Min(viewport.Bottom, viewport.Top + fadeHeight))
                ' The gradient runs from the tinted color at the viewport edge to transparent
                ' toward the inside.
                Using topShader = SKShader.CreateLinearGradient(
                    New SKPoint(topRect.Left, topRect.Top),
                    New SKPoint(topRect.Left, topRect.Bottom),
                    New SKColor() {fadeBaseColor, SKColors.Transparent},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                    Using topPaint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = topShader
                    }
                        canvas.DrawRect(topRect, topPaint)
                    End Using
                End Using
            End If

            If scrollY < maxScrollY - 0.5F Then
                ' Mirrors the top fade: the top edge is kept no higher than the viewport top, and
                ' the gradient turns opaque toward the bottom edge.
                Dim bottomRect = New SKRect(viewport.Left, Math.Max(viewport.Top, viewport.Bottom - fadeHeight), viewport.Right, viewport.Bottom)
                Using bottomShader = SKShader.CreateLinearGradient(
                    New SKPoint(bottomRect.Left, bottomRect.Top),
                    New SKPoint(bottomRect.Left, bottomRect.Bottom),
                    New SKColor() {SKColors.Transparent, fadeBaseColor},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                    Using bottomPaint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = bottomShader
                    }
                        canvas.DrawRect(bottomRect, bottomPaint)
                    End Using
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Draws only when the request asks for a checkbox and the layout produced a row for it.
        ''' With no state, hover and pressed are passed as False.
        ''' </summary>
        Private Sub DrawCheckBox(canvas As SKCanvas,
                                 ctx As JalriRexContext,
                                 layout As MessageBoxLayoutResult,
                                 dpi As Single,
                                 request As MessageBoxRequest,
                                 state As MessageBoxInteractionState)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse layout Is Nothing OrElse request Is Nothing OrElse Not request.ShowCheckBox Then Return
            If layout.CheckBoxRowRect.IsEmpty Then Return

            _checkBoxPainter.Draw(canvas, ctx, layout.CheckBoxRowRect, If(request.CheckBoxText, String.Empty), dpi,
                                  If(state IsNot Nothing, state.CheckBoxHover, False),
                                  If(state IsNot Nothing, state.CheckBoxPressed, False), False, True,
                                  request.CheckBoxChecked, _checkBoxContractLazy.Value)
        End Sub

        ''' <summary>
        ''' Buttons come from MessageBoxLayoutEngine.GetSafeButtons, and each is paired by index
        ''' with a layout rect and a state entry. The enabled flag is recomputed from the spec on
        ''' every frame for the states handed to RenderMany.
        ''' </summary>
        Private Sub DrawButtons(canvas As SKCanvas,
                                ctx As JalriRexContext,
                                layout As MessageBoxLayoutResult,
                                dpi As Single,
                                request As MessageBoxRequest,
                                state As MessageBoxInteractionState)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse layout Is Nothing OrElse ctx.ButtonTheme Is Nothing Then Return
            Dim specs = MessageBoxLayoutEngine.GetSafeButtons(request)

            If specs Is Nothing OrElse specs.Count = 0 Then Return
            ' A layout built for a different number of buttons draws no buttons rather than
            ' mismatched ones.
            If layout.ButtonRects Is Nothing OrElse layout.ButtonRects.Count <> specs.Count Then Return
            If state Is Nothing Then Return

            EnsureButtonStatesCapacity(state, specs)
            Dim buttonStates As New List(Of DRAVOLIOButtonState)(specs.Count)
            For i = 0 To specs.Count - 1
                Dim spec = specs(i)
                Dim buttonState = state.ButtonStates(i)
                buttonState.IsEnabled = spec IsNot Nothing AndAlso spec.IsEnabled
                buttonStates.Add(buttonState)
            Next

            _buttonRenderer.RenderMany(canvas, ctx, layout.ButtonRects, dpi, specs, buttonStates, _buttonContractLazy.Value, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Trims or extends state.ButtonStates to the button count and keeps existing entries at
        ''' their index, so hover and press carry over. With 1 state and 3 buttons, defaults for
        ''' buttons 1 and 2 are appended with their specs' enabled flags; with 3 states and 2
        ''' buttons, the last one is removed. A null buttons list empties the list.
        ''' </summary>
        Private Shared Sub EnsureButtonStatesCapacity(state As MessageBoxInteractionState, buttons As IReadOnlyList(Of DRAVOLIOButtonSpec))
            If state Is Nothing Then Return

            Dim count = If(buttons Is Nothing, 0, buttons.Count)
            If state.ButtonStates Is Nothing Then state.ButtonStates = New List(Of DRAVOLIOButtonState)(count)

            While state.ButtonStates.Count < count
                Dim spec = buttons(state.ButtonStates.Count)
                Dim isEnabled = spec IsNot Nothing AndAlso spec.IsEnabled
                state.ButtonStates.Add(DRAVOLIOButtonState.CreateDefault(isEnabled))
            End While

            While state.ButtonStates.Count > count
                state.ButtonStates.RemoveAt(state.ButtonStates.Count - 1)
            End While
        End Sub

        ''' <summary>
        ''' Runs only once. Each helper is released in its own Try, so a failure in the button
        ''' renderer still lets the checkbox painter be released, and both exceptions are passed to
        ''' the silencer instead of being thrown.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            Try
                Call _buttonRenderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "MessageBox.Renderer.ButtonRendererDispose", "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\MessageBox\Rendering\MessageBoxRenderer.vb", 525)
            End Try
            Try
                Call _checkBoxPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "MessageBox.Renderer.CheckBoxPainterDispose", "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\MessageBox\Rendering\MessageBoxRenderer.vb", 531)
            End Try
        End Sub

    End Class

End Namespace
