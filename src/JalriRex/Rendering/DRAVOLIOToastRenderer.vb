' Lays out and paints a stack of toast notifications on a SkiaSharp canvas, with colours and
' typography taken from the current ThemeContext. Arrange runs first: it measures each visible
' toast and returns its rectangles, keyed by toast id. Render then draws each item that has an
' entry in that dictionary, so both calls must see the same ids. Each toast is drawn as a frame
' surface, an accent strip, wrapped title and message, an optional action button, an optional
' close glyph and an optional lifetime bar. The three child renderers are owned by this class and
' released in Dispose, after which Arrange and Render do nothing.
Imports JalriRex.Architecture
Imports JalriRex.Components
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Icons
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Rendering
    ''' <summary>
    ''' ' Toast visual orchestration only.
    ''' ' All surface and text semantics resolve from the live theme runtime.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastRenderer
        Implements IDisposable

        ''' <summary>
        ''' Paints the rounded panel background for every toast; one instance is shared across all
        ''' toasts.
        ''' </summary>
        Private ReadOnly _frameSurface As DRAVOLIOFrameSurfacePainter
        ''' <summary>
        ''' Draws the small close glyph button in the top-right corner of dismissible toasts.
        ''' </summary>
        Private ReadOnly _smallButton As GlyphButtonRenderer
        ''' <summary>
        ''' Draws the action button under the message when a toast has action text.
        ''' </summary>
        Private ReadOnly _actionButton As DRAVOLIOButtonRenderer

        ''' <summary>
        ''' Set by Dispose; Arrange and Render check it so no child renderer is used after release.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Sizes computed by MeasureToast and handed to BuildLayout, so the layout rectangles use
        ''' the same text heights and action width that sized the panel.
        ''' </summary>
        Private Structure ToastMeasure
            Public WidthPx As Single
            Public HeightPx As Single
            Public HasTitle As Boolean
            Public HasAction As Boolean
            Public HasClose As Boolean
            Public TitleHeightPx As Single
            Public MessageHeightPx As Single
            Public ActionWidthPx As Single
        End Structure

        ''' <summary>
        ''' Resolved once per type and shared by all instances; used for the render scope and to
        ''' resolve the panel corner radius.
        ''' </summary>
        Private Shared ReadOnly _toastContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToastFloatContract))

        ''' <summary>
        ''' Passed to the action button renderer so the toast action looks like a normal button.
        ''' </summary>
        Private Shared ReadOnly _buttonContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton))

        Public Sub New()
            _frameSurface = New DRAVOLIOFrameSurfacePainter()
            _smallButton = New GlyphButtonRenderer()
            _actionButton = New DRAVOLIOButtonRenderer()
        End Sub

        ''' <summary>
        ''' Returns an empty dictionary when disposed, when there are no items or when the viewport
        ''' is 1px or smaller in either direction. Otherwise each visible toast gets a
        ''' DRAVOLIOToastLayoutInfo keyed by its Id. A later item with the same Id overwrites an
        ''' earlier one.
        ''' </summary>
        Friend Function Arrange(
            ctx As ThemeContext,
            viewportPx As SKRect,
            items As IList(Of DRAVOLIOToastItem),
            placement As DRAVOLIOToastPlacement
        ) As Dictionary(Of Integer, DRAVOLIOToastLayoutInfo)

            Dim result = New Dictionary(Of Integer, DRAVOLIOToastLayoutInfo)()
            If _disposed OrElse ctx Is Nothing OrElse items Is Nothing OrElse items.Count = 0 OrElse
               viewportPx.Width <= 1 OrElse viewportPx.Height <= 1 Then
                Return result
            End If

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim edgePaddingPx = 18.0F * dpi
            Dim gapPx = 10.0F * dpi
            ' Toast width is the smaller of 420 DIP and 42% of the viewport, but never under 160px
            ' (unscaled). At dpi 1 and 1280px wide: Min(420, Max(160, 537.6)) = 420. At 300px
            ' wide: Min(420, Max(160, 126)) = 160, and minWidthPx then becomes 160 too.
            Dim maxWidthPx = Math.Min(420.0F * dpi, Math.Max(160.0F, viewportPx.Width * 0.42F))
            Dim minWidthPx = Math.Min(280.0F * dpi, maxWidthPx)
            ' Running edge of the stack. It starts at the anchored edge and moves away from it by
            ' each toast's height plus gapPx.
            Dim cursorY As Single

            Select Case placement
                Case DRAVOLIOToastPlacement.BottomLeft, DRAVOLIOToastPlacement.BottomRight
                    cursorY = viewportPx.Bottom - edgePaddingPx
                Case Else
                    cursorY = viewportPx.Top + edgePaddingPx
            End Select

            ' Walks from the last item to the first, so the last item in the list sits nearest the
            ' anchored edge and earlier items stack outward.
            For index = items.Count - 1 To 0 Step -1
                Dim item = items(index)
                If item Is Nothing Then
                    Continue For
                End If

                ' Combined fade: fully open and not closing gives 1. OpenProgress 1 with
                ' CloseProgress 0.5 gives 0.5. Near-invisible toasts are skipped entirely, so they
                ' take no stacking space and have no layout entry.
                Dim opacity = item.OpenProgress * (1.0F - item.CloseProgress)
                If opacity <= 0.001F Then
                    Continue For
                End If

                Dim clampedOpacity = Math.Max(0.0F, Math.Min(1.0F, opacity))
                ' Slides the toast toward the stack while it fades. At opacity 0.5 and dpi 1 the
                ' panel is offset by 6px; at full opacity the offset is 0.
                Dim animatedOffset = (1.0F - opacity) * (12.0F * dpi)
                Dim measure = MeasureToast(ctx, item.Title, item.Message, item.ActionText, item.Dismissible, maxWidthPx, minWidthPx)
                Dim panelRectPx As SKRect

                ' Bottom placements grow the stack upward from cursorY; top placements grow it
                ' downward. The animated offset moves bottom toasts down and top toasts down as
                ' well, away from their final slot in each case.
                Select Case placement
                    Case DRAVOLIOToastPlacement.BottomRight
                        panelRectPx = New SKRect(
                            viewportPx.Right - edgePaddingPx - measure.WidthPx,
                            cursorY - measure.HeightPx - animatedOffset,
                            viewportPx.Right - edgePaddingPx,
                            cursorY - animatedOffset)
                        ' The next toast's bottom edge is this panel's top minus the gap,
                        ' including the animated offset. A fading toast therefore also moves every
                        ' toast stacked after it.
                        cursorY = panelRectPx.Top - gapPx

                    Case DRAVOLIOToastPlacement.BottomLeft
                        panelRectPx = New SKRect(
                            viewportPx.Left + edgePaddingPx,
                            cursorY - measure.HeightPx - animatedOffset,
                            viewportPx.Left + edgePaddingPx + measure.WidthPx,
                            cursorY - animatedOffset)
                        cursorY = panelRectPx.Top - gapPx

                    Case DRAVOLIOToastPlacement.TopRight
                        panelRectPx = New SKRect(
                            viewportPx.Right - edgePaddingPx - measure.WidthPx,
                            cursorY + animatedOffset,
                            viewportPx.Right - edgePaddingPx,
                            cursorY + measure.HeightPx + animatedOffset)
                        cursorY = panelRectPx.Bottom + gapPx

                    ' TopLeft and any unlisted placement use the top-left corner.
                    Case Else
                        panelRectPx = New SKRect(
                            viewportPx.Left + edgePaddingPx,
                            cursorY + animatedOffset,
                            viewportPx.Left + edgePaddingPx + measure.WidthPx,
                            cursorY + measure.HeightPx + animatedOffset)
                        cursorY = panelRectPx.Bottom + gapPx
                End Select

                ' Stays 0 when DurationMs is 0 or negative, and BuildLayout then omits the
                ' lifetime bar. Example: 1500 ms remaining of 4000 gives 0.375; values outside the
                ' range are clamped to 0..1.
                Dim lifetimeRatio As Single = 0.0F
                If item.DurationMs > 0 Then
                    lifetimeRatio = CSng(
                        Math.Max(0.0, Math.Min(1.0, item.RemainingMs / Math.Max(1, item.DurationMs))))
                End If

                result(item.Id) =
                    BuildLayout(
                        ctx,
                        item.Id,
                        PixelSnap.SnapRectHalf(panelRectPx),
                        measure,
                        clampedOpacity,
                        lifetimeRatio,
                        item.Dismissible,
                        item.ShowLifetimeBar)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Draws items in list order. An item is skipped when it is Nothing or has no layout from
        ''' the matching Arrange call. Drawing in this order paints later items over earlier ones
        ''' where animated panels overlap.
        ''' </summary>
        Public Sub Render(
            canvas As SKCanvas,
            ctx As ThemeContext,
            items As IList(Of DRAVOLIOToastItem),
            layouts As Dictionary(Of Integer, DRAVOLIOToastLayoutInfo)
        )
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse
               items Is Nothing OrElse layouts Is Nothing Then
                Return
            End If

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)

            For index = 0 To items.Count - 1
                Dim item = items(index)
                If item Is Nothing Then
                    Continue For
                End If

                Dim layout As DRAVOLIOToastLayoutInfo = Nothing
                If Not layouts.TryGetValue(item.Id, layout) Then
                    Continue For
                End If

                RenderSingle(canvas, ctx, dpi, item, layout)
            Next
        End Sub

        ''' <summary>
        ''' Computes panel size from wrapped text using the same line caps as drawing (2 title
        ''' lines, 4 message lines). The white paints only supply font metrics for measuring.
        ''' </summary>
        Private Function MeasureToast(
            ctx As ThemeContext,
            title As String,
            message As String,
            actionText As String,
            dismissible As Boolean,
            maxWidthPx As Single,
            minWidthPx As Single
        ) As ToastMeasure

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim horizontalPaddingPx = 14.0F * dpi
            Dim verticalPaddingPx = 12.0F * dpi
            Dim titleGapPx = 4.0F * dpi
            Dim actionGapPx = 10.0F * dpi
            Dim accentWidthPx = 5.0F * dpi
            Dim closeButtonSizePx = 18.0F * dpi

            Dim titlePaint = ctx.Typography.GetPaint(Typography.TextStyle.Title, SKColors.White)
            Dim messagePaint = ctx.Typography.GetPaint(Typography.TextStyle.Body, SKColors.White)
            Dim actionPaint = ctx.Typography.GetPaint(Typography.TextStyle.Button, SKColors.White)

            Dim hasTitle = Not String.IsNullOrWhiteSpace(title)
            Dim hasAction = Not String.IsNullOrWhiteSpace(actionText)
            Dim hasClose = dismissible

            ' The close button takes 18 DIP plus an 8 DIP gap from the text column. This matches
            ' the textRight that BuildLayout computes.
            Dim rightReservedPx As Single = 0.0F
            If hasClose Then
                rightReservedPx += closeButtonSizePx + 8.0F * dpi
            End If

            ' At dpi 1 with a close button: 420 - 5 - 28 - 26 = 361px of text width. That equals
            ' the width BuildLayout later gives the title and message rects, so the wrap here
            ' agrees with the wrap at draw time.
            Dim maxTextWidthPx = maxWidthPx - accentWidthPx - horizontalPaddingPx * 2.0F - rightReservedPx
            If maxTextWidthPx < 80.0F Then
                maxTextWidthPx = 80.0F
            End If

            Dim titleLines = WrapLines(title, titlePaint, maxTextWidthPx, 2)
            Dim messageLines = WrapLines(message, messagePaint, maxTextWidthPx, 4)

            ' Line height is 1.25 times the text size, the same factor DrawWrappedText uses when
            ' advancing baselines.
            Dim titleLineHeight = titlePaint.TextSize * 1.25F
            Dim messageLineHeight = messagePaint.TextSize * 1.25F

            Dim titleHeightPx As Single = 0.0F
            If hasTitle AndAlso titleLines.Count > 0 Then
                titleHeightPx = titleLines.Count * titleLineHeight
            End If

            ' The message always reserves at least one line, even when empty, so a toast never
            ' collapses to zero text height.
            Dim messageHeightPx = Math.Max(messageLineHeight, messageLines.Count * messageLineHeight)

            Dim actionWidthPx As Single = 0.0F
            If hasAction Then
                Dim actionHorizontalPaddingPx = 16.0F * dpi
                ' The button is at least 76 DIP wide, or the label width plus 16 DIP padding on
                ' each side if that is wider.
                actionWidthPx = Math.Max(76.0F * dpi, actionPaint.MeasureText(actionText) + actionHorizontalPaddingPx * 2.0F)
            End If

            ' minWidthPx never exceeds maxWidthPx, so this always yields maxWidthPx; every toast
            ' in one Arrange call has the same width.
            Dim width = Math.Max(minWidthPx, maxWidthPx)
            Dim height = verticalPaddingPx + titleHeightPx
            If titleHeightPx > 0.0F Then
                height += titleGapPx
            End If

            height += messageHeightPx
            If hasAction Then
                height += actionGapPx + 28.0F * dpi
            End If

            ' Makes sure the close button plus top and bottom padding fit. With no title and a
            ' one-line message of 17.5px: 12 + 17.5 = 29.5 is raised to 42, then the bottom pad
            ' gives 54, and the 76 DIP minimum gives 76.
            If hasClose Then
                height = Math.Max(height, verticalPaddingPx * 2.0F + closeButtonSizePx)
            End If

            height += verticalPaddingPx
            height = Math.Max(height, 76.0F * dpi)

            Return New ToastMeasure With {
                .WidthPx = PixelSnap.SnapHalf(width),
                .HeightPx = PixelSnap.SnapHalf(height),
                .HasTitle = hasTitle,
                .HasAction = hasAction,
                .HasClose = hasClose,
                .TitleHeightPx = PixelSnap.SnapHalf(titleHeightPx),
                .MessageHeightPx = PixelSnap.SnapHalf(messageHeightPx),
                .ActionWidthPx = PixelSnap.SnapHalf(actionWidthPx)
            }
        End Function

        ''' <summary>
        ''' Splits the panel into its part rectangles: accent strip on the left, close button in the
        ''' top-right, then title, message and action stacked down the text column, and the lifetime
        ''' bar along the bottom. Parts that are not shown stay SKRect.Empty, which the draw methods
        ''' treat as absent through their width checks.
        ''' </summary>
        Private Function BuildLayout(
            ctx As ThemeContext,
            toastId As Integer,
            panelRectPx As SKRect,
            measure As ToastMeasure,
            opacity As Single,
            remainingRatio As Single,
            dismissible As Boolean,
            showLifetimeBar As Boolean
        ) As DRAVOLIOToastLayoutInfo

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim horizontalPaddingPx = 14.0F * dpi
            Dim verticalPaddingPx = 12.0F * dpi
            Dim accentWidthPx = 5.0F * dpi
            Dim closeButtonSizePx = 18.0F * dpi
            Dim closeButtonGapPx = 8.0F * dpi
            Dim titleGapPx = 4.0F * dpi
            Dim actionGapPx = 10.0F * dpi
            Dim actionHeightPx = 28.0F * dpi

            ' Text starts after the accent strip and the left padding; it ends at the right
            ' padding, or at the close button gap when the toast is dismissible.
            Dim textLeft = panelRectPx.Left + accentWidthPx + horizontalPaddingPx
            Dim textTop = panelRectPx.Top + verticalPaddingPx

            Dim closeRectPx = SKRect.Empty
            Dim textRight = panelRectPx.Right - horizontalPaddingPx
            If dismissible Then
                closeRectPx = PixelSnap.SnapRectHalf(New SKRect(
                    panelRectPx.Right - horizontalPaddingPx - closeButtonSizePx,
                    panelRectPx.Top + verticalPaddingPx,
                    panelRectPx.Right - horizontalPaddingPx,
                    panelRectPx.Top + verticalPaddingPx + closeButtonSizePx))
                textRight = closeRectPx.Left - closeButtonGapPx
            End If

            Dim titleRectPx = SKRect.Empty
            Dim messageRectPx = SKRect.Empty
            Dim actionRectPx = SKRect.Empty
            Dim lifetimeBarRectPx = SKRect.Empty

            Dim currentTop = textTop

            If measure.HasTitle Then
                titleRectPx = PixelSnap.SnapRectHalf(New SKRect(textLeft, currentTop, textRight, currentTop + measure.TitleHeightPx))
                ' The title gap is added only when a title exists, matching MeasureToast's height
                ' sum.
                currentTop = titleRectPx.Bottom + titleGapPx
            End If

            messageRectPx = PixelSnap.SnapRectHalf(New SKRect(textLeft, currentTop, textRight, currentTop + measure.MessageHeightPx))
            currentTop = messageRectPx.Bottom

            If measure.HasAction Then
                currentTop += actionGapPx
                ' The action rect is placed left-aligned under the message at the measured width
                ' and a fixed 28 DIP height.
                actionRectPx = PixelSnap.SnapRectHalf(New SKRect(textLeft, currentTop, textLeft + measure.ActionWidthPx, currentTop + actionHeightPx))
            End If

            ' The bar shrinks from right to left as time runs out. For a 420px panel at dpi 1 with
            ' ratio 0.375, the inset is 4px and the bar is (420 - 8) × 0.375 = 154.5px wide and
            ' 3px thick. The inset and thickness keep minimums of 4px and 2px at low dpi.
            If showLifetimeBar AndAlso remainingRatio > 0.0F Then
                Dim lifetimeInsetPx = Math.Max(4.0F, 4.0F * dpi)
                Dim lifetimeThicknessPx = Math.Max(2.0F, 3.0F * dpi)
                lifetimeBarRectPx = PixelSnap.SnapRectHalf(New SKRect(
                    panelRectPx.Left + lifetimeInsetPx,
                    panelRectPx.Bottom - lifetimeInsetPx - lifetimeThicknessPx,
                    panelRectPx.Left + lifetimeInsetPx + (panelRectPx.Width - lifetimeInsetPx * 2.0F) * remainingRatio,
                    panelRectPx.Bottom - lifetimeInsetPx))
            End If

            ' The accent strip spans the full panel height. DrawAccentStrip clips it to the
            ' rounded panel shape.
            Dim accentRectPx = PixelSnap.SnapRectHalf(New SKRect(
                panelRectPx.Left,
                panelRectPx.Top,
                panelRectPx.Left + accentWidthPx,
                panelRectPx.Bottom))

            Return New DRAVOLIOToastLayoutInfo With {
                .ToastId = toastId,
                .PanelRectPx = panelRectPx,
                .AccentRectPx = accentRectPx,
                .TitleRectPx = titleRectPx,
                .MessageRectPx = messageRectPx,
                .ActionRectPx = actionRectPx,
                .CloseRectPx = closeRectPx,
                .LifetimeBarRectPx = lifetimeBarRectPx,
                .Opacity = opacity,
                .RemainingRatio = remainingRatio
            }
        End Function

        ''' <summary>
        ''' Paint order sets the stacking: the surface first, then the accent, text, action, close
        ''' glyph and lifetime bar on top. The method does nothing when the theme has no
        ''' FrameSurface.
        ''' </summary>
        Private Sub RenderSingle(
            canvas As SKCanvas,
            ctx As ThemeContext,
            dpi As Single,
            item As DRAVOLIOToastItem,
            layout As DRAVOLIOToastLayoutInfo
        )
            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse ctx.Theme.FrameSurface Is Nothing Then
                Return
            End If

            Dim renderScope =
                DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOToastFloatContract)(
                    NameOf(DRAVOLIOToastRenderer),
                    _toastContract,
                    DRAVOLIORenderLayer.Surface,
                    DRAVOLIORenderLayer.OverlayChrome,
                    DRAVOLIORenderLayer.Text)
            renderScope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.OverlayChrome, DRAVOLIORenderLayer.Text)

            ' The corner radius is computed once and reused for the accent clip, so the strip
            ' follows the panel's rounded corners.
            Dim cornerRadiusPx = DRAVOLIORadiusResolver.ResolveSurfacePx(_toastContract, layout.PanelRectPx, dpi)
            _frameSurface.Draw(
                canvas,
                layout.PanelRectPx,
                cornerRadiusPx,
                dpi,
                ctx.Theme.FrameSurface,
                FrameSurfaceStrength.Level6,
                FrameSurfaceStrength.Level6,
                layout.Opacity)

            DrawAccentStrip(canvas, ctx, item.Tone, layout, cornerRadiusPx)
            DrawText(canvas, ctx, item, layout)
            DrawAction(canvas, ctx, item, layout)
            DrawClose(canvas, ctx, item, layout)
            DrawLifetimeBar(canvas, ctx, item.Tone, item.ShowLifetimeBar, layout)
        End Sub

        ''' <summary>
        ''' Paints a vertical three-stop gradient of the tone's accent colour. It runs from a
        ''' white-mixed highlight down to a black-mixed shadow, with alphas of 144, 128 and 112
        ''' scaled by toast opacity.
        ''' </summary>
        Private Sub DrawAccentStrip(
            canvas As SKCanvas,
            ctx As ThemeContext,
            tone As ToastTone,
            layout As DRAVOLIOToastLayoutInfo,
            radius As Single
        )
            If canvas Is Nothing OrElse layout.AccentRectPx.Width <= 1.0F Then
                Return
            End If

            Dim palette = ResolveTonePalette(ctx, tone)
            Dim highlightColor = ColorMath.WithAlpha(
                ColorMath.Mix(palette.Accent, SKColors.White, 0.18F),
                ToAlpha(144.0F * layout.Opacity))
            Dim midColor = ColorMath.WithAlpha(
                palette.Accent,
                ToAlpha(128.0F * layout.Opacity))
            Dim shadowColor = ColorMath.WithAlpha(
                ColorMath.Mix(palette.Accent, SKColors.Black, 0.12F),
                ToAlpha(112.0F * layout.Opacity))

            ' The panel clip is pushed inside Save/Restore in a Finally block, so it cannot affect
            ' the text and buttons drawn next, even if drawing throws.
            canvas.Save()
            Try
                Using panelClipPath = New SKPath()
                    panelClipPath.AddRoundRect(layout.PanelRectPx, radius, radius)
                    canvas.ClipPath(panelClipPath, SKClipOperation.Intersect, True)

                    Using shader = SKShader.CreateLinearGradient(
                        New SKPoint(layout.AccentRectPx.Left, layout.AccentRectPx.Top),
                        New SKPoint(layout.AccentRectPx.Left, layout.AccentRectPx.Bottom),
                        New SKColor() {highlightColor, midColor, shadowColor},
                        New Single() {0.0F, 0.48F, 1.0F},
                        SKShaderTileMode.Clamp)
                        Using paint = New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = shader
                    }
                            canvas.DrawRect(layout.AccentRectPx, paint)
                        End Using
                    End Using
                End Using
            Finally
                canvas.Restore()
            End Try
        End Sub

        ''' <summary>
        ''' Uses the toast theme's title and message colours when they exist. Otherwise it falls
        ''' back to primary and secondary text colours. The message is slightly more transparent
        ''' (236 of 255) than the title.
        ''' </summary>
        Private Sub DrawText(
            canvas As SKCanvas,
            ctx As ThemeContext,
            item As DRAVOLIOToastItem,
            layout As DRAVOLIOToastLayoutInfo
        )
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            Dim titleColor = ctx.TextColorTheme.PrimaryText
            Dim messageColor = ctx.TextColorTheme.SecondaryText
            If ctx.ToastTheme IsNot Nothing AndAlso ctx.ToastTheme.Text IsNot Nothing Then
                titleColor = ctx.ToastTheme.Text.Title
                messageColor = ctx.ToastTheme.Text.Message
            End If

            titleColor = ColorMath.WithAlpha(titleColor, ToAlpha(255.0F * layout.Opacity))
            messageColor = ColorMath.WithAlpha(messageColor, ToAlpha(236.0F * layout.Opacity))

            If layout.TitleRectPx.Width > 1.0F AndAlso Not String.IsNullOrWhiteSpace(item.Title) Then
                DrawWrappedText(canvas, ctx, item.Title, layout.TitleRectPx, Typography.TextStyle.Title, titleColor, 2)
            End If

            If layout.MessageRectPx.Width > 1.0F AndAlso Not String.IsNullOrWhiteSpace(item.Message) Then
                DrawWrappedText(canvas, ctx, item.Message, layout.MessageRectPx, Typography.TextStyle.Body, messageColor, 4)
            End If
        End Sub

        ''' <summary>
        ''' The button is enabled only while the toast is not closing. Hover and press come from the
        ''' item, and focus is always off.
        ''' </summary>
        Private Sub DrawAction(
            canvas As SKCanvas,
            ctx As ThemeContext,
            item As DRAVOLIOToastItem,
            layout As DRAVOLIOToastLayoutInfo
        )
            If canvas Is Nothing OrElse ctx Is Nothing OrElse item Is Nothing OrElse
               String.IsNullOrWhiteSpace(item.ActionText) OrElse
               layout.ActionRectPx.Width <= 1.0F OrElse
               layout.ActionRectPx.Height <= 1.0F Then
                Return
            End If

            Dim buttonSpec = New DRAVOLIOButtonSpec(
                item.ActionText,
                ButtonPersonality.Tal,
                ResolveActionIntent(item),
                False,
                False,
                Not item.IsClosing)
            Dim state = DRAVOLIOButtonState.CreateDefault(Not item.IsClosing)
            state.IsHovered = item.IsActionHovered
            state.IsPressed = item.IsActionPressed
            state.IsFocused = False

            _actionButton.RenderSingle(
                canvas,
                ctx,
                layout.ActionRectPx,
                ctx.Dpi,
                buttonSpec,
                state,
                _buttonContract,
                Nothing,
                Nothing,
                DRAVOLIOButtonIconPlacement.Left)
        End Sub

        ''' <summary>
        ''' Danger toasts get a danger action button; every other tone, and a missing item, gets
        ''' Primary.
        ''' </summary>
        Private Shared Function ResolveActionIntent(item As DRAVOLIOToastItem) As ButtonIntent
            If item Is Nothing Then
                Return ButtonIntent.Primary
            End If

            Select Case item.Tone
                Case ToastTone.Danger
                    Return ButtonIntent.Danger
                Case Else
                    Return ButtonIntent.Primary
            End Select
        End Function

        Private Sub DrawClose(
            canvas As SKCanvas,
            ctx As ThemeContext,
            item As DRAVOLIOToastItem,
            layout As DRAVOLIOToastLayoutInfo
        )
            If canvas Is Nothing OrElse ctx Is Nothing OrElse item Is Nothing OrElse
               layout.CloseRectPx.Width <= 1.0F OrElse
               layout.CloseRectPx.Height <= 1.0F Then
                Return
            End If

            ' Precedence: closing shows Disabled even if hovered or pressed, then pressed beats
            ' hovered.
            Dim visualState = GlyphButtonVisualState.Normal
            If item.IsClosing Then
                visualState = GlyphButtonVisualState.Disabled
            ElseIf item.IsClosePressed Then
                visualState = GlyphButtonVisualState.Pressed
            ElseIf item.IsCloseHovered Then
                visualState = GlyphButtonVisualState.Hover
            End If

            _smallButton.Draw(
                canvas,
                ctx,
                layout.CloseRectPx,
                visualState,
                layout.Opacity,
                GlyphButtonIntent.Danger,
                DRAVOLIOIconKind.Clear,
                DRAVOLIOIconStyle.Outline)
        End Sub

        ''' <summary>
        ''' Draws the lifetime rect as a pill whose corner radius is half its height. The alpha is
        ''' 108 scaled by opacity, in the tone's lifetime-bar colour.
        ''' </summary>
        Private Sub DrawLifetimeBar(
            canvas As SKCanvas,
            ctx As ThemeContext,
            tone As ToastTone,
            showLifetimeBar As Boolean,
            layout As DRAVOLIOToastLayoutInfo
        )
            If canvas Is Nothing OrElse ctx Is Nothing OrElse Not showLifetimeBar OrElse
               layout.LifetimeBarRectPx.Width <= 1.0F OrElse
               layout.LifetimeBarRectPx.Height <= 1.0F Then
                Return
            End If

            Dim palette = ResolveTonePalette(ctx, tone)
            Dim lifetimeColor = palette.LifetimeBar
            Dim radius = layout.LifetimeBarRectPx.Height * 0.5F

            Using paint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = ColorMath.WithAlpha(lifetimeColor, ToAlpha(108.0F * layout.Opacity))
            }
                canvas.DrawRoundRect(
                layout.LifetimeBarRectPx,
                radius,
                radius,
                paint)
            End Using
        End Sub

        ''' <summary>
        ''' Greedy word wrap on spaces, capped at maxLines (at least 1). Empty or blank text returns
        ''' no lines. A missing paint or a width of 4px or less returns the trimmed text as one
        ''' line. A single word wider than maxWidth is ellipsized on a line of its own.
        ''' </summary>
        Private Shared Function WrapLines(
            text As String,
            paint As SKPaint,
            maxWidth As Single,
            maxLines As Integer
        ) As List(Of String)

            Dim result = New List(Of String)()
            Dim safeText = If(text, String.Empty).Trim()
            If safeText.Length = 0 Then
                Return result
            End If

            If paint Is Nothing OrElse maxWidth <= 4.0F Then
                result.Add(safeText)
                Return result
            End If

            Dim safeLineLimit = Math.Max(1, maxLines)
            Dim words = safeText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then
                result.Add(safeText)
                Return result
            End If

            Dim current = String.Empty
            For wordIndex = 0 To words.Length - 1
                Dim word = words(wordIndex)
                ' Trace with a 2-line cap where "alpha beta" fits but "alpha beta gamma" does not.
                ' "alpha beta" is emitted and "gamma" carries over, then it is added after the
                ' loop. The result is two lines.
                Dim candidate = If(current.Length = 0, word, current & " " & word)
                If paint.MeasureText(candidate) <= maxWidth Then
                    current = candidate
                    Continue For
                End If

                If current.Length > 0 Then
                    result.Add(current)
                    ' The current line is flushed first. If the word that did not fit is too wide
                    ' even alone, it is emitted ellipsized and nothing carries over.
                    If paint.MeasureText(word) > maxWidth Then
                        result.Add(FitEllipsis(word, paint, maxWidth))
                        current = String.Empty
                    Else
                        current = word
                    End If
                Else
                    result.Add(FitEllipsis(word, paint, maxWidth))
                    current = String.Empty
                End If

                ' Stops consuming words once the cap is reached; remaining words are dropped.
                If result.Count >= safeLineLimit Then
                    Exit For
                End If
            Next

            If current.Length > 0 AndAlso result.Count < safeLineLimit Then
                result.Add(current)
            End If

            If result.Count > safeLineLimit Then
                result.RemoveRange(safeLineLimit, result.Count - safeLineLimit)
            End If

            ' Only the final line at the cap goes through FitEllipsis, which changes it only when
            ' it is wider than maxWidth.
            If result.Count = safeLineLimit AndAlso result.Count > 0 Then
                result(result.Count - 1) = FitEllipsis(result(result.Count - 1), paint, maxWidth)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns the text unchanged when it fits. Otherwise it drops one trailing character at a
        ''' time until text plus "…" fits. It never goes below one character, so the result can
        ''' still exceed maxWidth when the width is very small.
        ''' </summary>
        Private Shared Function FitEllipsis(
            text As String,
            paint As SKPaint,
            maxWidth As Single
        ) As String

            Dim safeText = If(text, String.Empty)
            If safeText.Length = 0 Then
                Return String.Empty
            End If

            If paint Is Nothing Then
                Return safeText
            End If

            If paint.MeasureText(safeText) <= maxWidth Then
                Return safeText
            End If

            Dim builder = safeText
            While builder.Length > 1 AndAlso paint.MeasureText(builder & "…") > maxWidth
                builder = builder.Substring(0, builder.Length - 1)
            End While

            Return builder & "…"
        End Function

        ''' <summary>
        ''' Re-wraps with the drawing paint and bounds width, then draws each line left-aligned,
        ''' starting from a baseline one ascent below the top.
        ''' </summary>
        Private Shared Sub DrawWrappedText(
            canvas As SKCanvas,
            ctx As ThemeContext,
            text As String,
            bounds As SKRect,
            style As Typography.TextStyle,
            color As SKColor,
            maxLines As Integer
        )
            If canvas Is Nothing OrElse ctx Is Nothing OrElse bounds.Width <= 2.0F OrElse bounds.Height <= 2.0F OrElse
               String.IsNullOrWhiteSpace(text) Then
                Return
            End If

            Dim paint = ctx.Typography.GetPaint(style, color)
            If paint Is Nothing Then
                Return
            End If

            Dim lines = WrapLines(text, paint, bounds.Width, maxLines)
            If lines.Count = 0 Then
                Return
            End If

            Dim lineHeightPx = paint.TextSize * 1.25F
            ' Ascent is negative in SkiaSharp font metrics, so subtracting it moves the first
            ' baseline down into the bounds.
            Dim baselinePx = bounds.Top - paint.FontMetrics.Ascent

            For index = 0 To lines.Count - 1
                ' Stops only once the baseline is more than one line height past the bottom, so a
                ' line may extend slightly below the rect.
                If baselinePx > bounds.Bottom + lineHeightPx Then
                    Exit For
                End If

                canvas.DrawText(lines(index), bounds.Left, baselinePx, paint)
                baselinePx += lineHeightPx
            Next
        End Sub

        ''' <summary>
        ''' Uses the toast theme's per-tone palette when present, with unknown tones mapped to Info.
        ''' Otherwise it builds a palette from semantic colours (Neutral uses the brand silver) and
        ''' passes the one colour for both arguments. With no usable themes it returns a transparent
        ''' palette, so the accent and bar become invisible.
        ''' </summary>
        Private Shared Function ResolveTonePalette(ctx As ThemeContext, tone As ToastTone) As ToastTonePaletteTheme
            If ctx IsNot Nothing AndAlso ctx.ToastTheme IsNot Nothing AndAlso ctx.ToastTheme.Tones IsNot Nothing Then
                Select Case tone
                    Case ToastTone.Neutral
                        Return ctx.ToastTheme.Tones.Neutral
                    Case ToastTone.Success
                        Return ctx.ToastTheme.Tones.Success
                    Case ToastTone.Warning
                        Return ctx.ToastTheme.Tones.Warning
                    Case ToastTone.Danger
                        Return ctx.ToastTheme.Tones.Danger
                    Case Else
                        Return ctx.ToastTheme.Tones.Info
                End Select
            End If

            If ctx Is Nothing OrElse ctx.SemanticTheme Is Nothing OrElse ctx.BrandTheme Is Nothing Then
                Return New ToastTonePaletteTheme(SKColors.Transparent, SKColors.Transparent)
            End If

            Dim toneColor As SKColor
            Select Case tone
                Case ToastTone.Success
                    toneColor = ctx.SemanticTheme.Success
                Case ToastTone.Warning
                    toneColor = ctx.SemanticTheme.Warning
                Case ToastTone.Danger
                    toneColor = ctx.SemanticTheme.Danger
                Case ToastTone.Neutral
                    toneColor = ctx.BrandTheme.BrandSilver
                Case Else
                    toneColor = ctx.SemanticTheme.Info
            End Select

            Return New ToastTonePaletteTheme(toneColor, toneColor)
        End Function

        ''' <summary>
        ''' Converts a scaled alpha to a byte clamped to 0..255. CInt rounds to the nearest integer,
        ''' with ties going to even. Example: 144 × 0.5 = 72, 255 × 1.2 clamps to 255, and a
        ''' negative value gives 0.
        ''' </summary>
        Private Shared Function ToAlpha(value As Single) As Byte
            Dim number = CInt(value)
            number = Math.Max(0, Math.Min(255, number))
            Return CByte(number)
        End Function

        ''' <summary>
        ''' Safe to call repeatedly: the flag is set first, so later calls return at once.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True

            ' Each child is disposed in its own Try block, so an exception from one does not stop
            ' the others from being released.
            Try
                _actionButton.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _smallButton.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _frameSurface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub
    End Class
End Namespace
