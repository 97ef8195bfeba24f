' Lays out and paints a stack of toast notifications on a SkiaSharp canvas in two passes. Arrange
' measures each visible item with MeasureToast, stacks the panels from one corner of the viewport,
' and turns each panel into a DRAVOLIOToastLayoutInfo through BuildLayout, keyed by toast Id.
' Render then takes the same items and that map and paints each toast through RenderSingle. A
' toast is painted in this order: surface, accent strip, title and message, action button, undo
' and close glyph buttons, then the lifetime bar. Paints, clip paths and gradient color arrays are
' instance fields reused on every draw, and Dispose releases them along with the three owned
' sub-renderers.
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Theming
Imports ZenleNor.Architecture
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.Icons
Imports ZenleNor.Values
Imports ZenleNor.General
Imports ZenleNor.TextRendering

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Paints, paths and color arrays are changed while drawing, so two draws running at the same
    ''' time on one instance would overwrite each other's colors and shaders. After Dispose, Arrange
    ''' returns an empty map and Render draws nothing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastRenderer
        Implements IDisposable

        ''' <summary>
        ''' Result that MeasureToast hands to BuildLayout. It holds the panel size plus the per-part
        ''' heights, the width and the flags that BuildLayout needs to place the inner rects, all
        ''' already snapped to half pixels.
        ''' </summary>
        Private Structure ToastMeasure
            Friend WidthPx As Single
            Friend HeightPx As Single
            Friend HasTitle As Boolean
            Friend HasAction As Boolean
            Friend HasUndo As Boolean
            Friend HasClose As Boolean
            ''' <summary>
            ''' Zero when there is no title; BuildLayout reads it only when HasTitle is true.
            ''' </summary>
            Friend TitleHeightPx As Single
            Friend MessageHeightPx As Single
            ''' <summary>
            ''' Zero when there is no action text; otherwise at least ToastTokens.ActionMinWidth
            ''' scaled by dpi.
            ''' </summary>
            Friend ActionWidthPx As Single
        End Structure

        ''' <summary>
        ''' Lifetime bar insets in device-independent units, multiplied by dpi where used. The bar
        ''' is narrowed by the horizontal inset on both sides of the text column and raised by the
        ''' bottom inset, at least 5 px, from the panel edge.
        ''' </summary>
        Private Const LifetimeBarHorizontalInsetDip As Single = 2.0F
        Private Const LifetimeBarBottomInsetDip As Single = 7.0F
        ''' <summary>
        ''' Extra height MeasureToast adds for a timed toast that shows a lifetime bar; it is at
        ''' least 4 px after scaling.
        ''' </summary>
        Private Const LifetimeBarVerticalReserveDip As Single = 7.0F

        ''' <summary>
        ''' Resolved once when the type initializes. The toast contract feeds the render scope and
        ''' the surface radius, and the button contract is passed to the action button renderer.
        ''' </summary>
        Private Shared ReadOnly _toastContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToastFloatContract))
        Private Shared ReadOnly _buttonContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton))
        ''' <summary>
        ''' Gradient stops paired index by index with the three-entry color arrays below; each stop
        ''' array and its color array must keep the same length for CreateLinearGradient.
        ''' </summary>
        Private Shared ReadOnly _accentGradientPositions() As Single = {0.0F, 0.48F, 1.0F}
        Private Shared ReadOnly _lifetimeFillGradientPositions() As Single = {0.0F, 0.54F, 1.0F}

        Private ReadOnly _frameSurface As New DRAVOLIOSurfaceFramePainter()
        Private ReadOnly _smallButton As New GlyphButtonRenderer()
        Private ReadOnly _actionButton As New DRAVOLIOButtonRenderer()
        ''' <summary>
        ''' Refilled with the current tone colors just before each gradient is built, so their
        ''' contents are only meaningful inside a single draw call.
        ''' </summary>
        Private ReadOnly _accentGradientColors() As SKColor = {SKColors.Transparent, SKColors.Transparent, SKColors.Transparent}
        Private ReadOnly _lifetimeFillGradientColors() As SKColor = {SKColors.Transparent, SKColors.Transparent, SKColors.Transparent}
        ''' <summary>
        ''' Reset and rebuilt on every draw, one to clip to the rounded panel and one to the rounded
        ''' lifetime track.
        ''' </summary>
        Private ReadOnly _accentClipPath As New SKPath()
        Private ReadOnly _lifetimeClipPath As New SKPath()
        Private ReadOnly _accentPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }
        Private ReadOnly _lifetimeTrackPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }
        Private ReadOnly _lifetimeTrackShinePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }
        Private ReadOnly _lifetimeFillPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }
        Private ReadOnly _lifetimeFillShinePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }
        Private ReadOnly _lifetimeCapPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }

        ''' <summary>
        ''' Set at the start of Dispose, so a second call returns at once; Arrange and Render check
        ''' it before doing any work.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Disposes one resource, ignoring Nothing, and passes any exception to the silencer so the
        ''' rest of the cleanup in Dispose still runs.
        ''' </summary>
        Private Shared Sub DisposeOwnedSkiaResource(resource As IDisposable)
            If resource Is Nothing Then Return
            Try
                resource.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                                                           Nothing,
                                                           NameOf(DisposeOwnedSkiaResource),
                                                           "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Toast\DRAVOLIOToastRenderer.vb",
                                                           84)
            End Try
        End Sub

        ''' <summary>
        ''' Releases every owned Skia object and sub-renderer. Each release is isolated so that one
        ''' failure does not skip the others.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            Try
                ' Shaders are detached first so no paint still references a shader when it is
                ' disposed.
                _accentPaint.Shader = Nothing
                _lifetimeFillPaint.Shader = Nothing
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                                                           Nothing,
                                                           NameOf(Dispose),
                                                           "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Toast\DRAVOLIOToastRenderer.vb",
                                                           96)
            End Try
            ' Paints and clip paths go through DisposeOwnedSkiaResource, which swallows a failure
            ' for each item on its own.
            DisposeOwnedSkiaResource(_accentPaint)
            DisposeOwnedSkiaResource(_lifetimeTrackPaint)
            DisposeOwnedSkiaResource(_lifetimeTrackShinePaint)
            DisposeOwnedSkiaResource(_lifetimeFillPaint)
            DisposeOwnedSkiaResource(_lifetimeFillShinePaint)
            DisposeOwnedSkiaResource(_lifetimeCapPaint)
            DisposeOwnedSkiaResource(_accentClipPath)
            DisposeOwnedSkiaResource(_lifetimeClipPath)
            ' The three sub-renderers are disposed last, each inside its own Try.
            Try
                _actionButton.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                                                           Nothing,
                                                           NameOf(Dispose),
                                                           "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Toast\DRAVOLIOToastRenderer.vb",
                                                           111)
            End Try
            Try
                _smallButton.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                                                           Nothing,
                                                           NameOf(Dispose),
                                                           "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Toast\DRAVOLIOToastRenderer.vb",
                                                           117)
            End Try
            Try
                _frameSurface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                                                           Nothing,
                                                           NameOf(Dispose),
                                                           "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Toast\DRAVOLIOToastRenderer.vb",
                                                           123)
            End Try
        End Sub

        ''' <summary>
        ''' Produces one layout for each visible item, keyed by item Id. Items that are Nothing or
        ''' almost fully faded get no entry, and Render therefore skips them.
        ''' </summary>
        Friend Function Arrange(ctx As JalriRexContext,
                                viewportPx As SKRect,
                                items As IList(Of DRAVOLIOToastItem),
                                placement As DRAVOLIOToastPlacement) _
            As Dictionary(Of Integer, DRAVOLIOToastLayoutInfo)
            ' Capacity is the item count. Every early exit below returns this map empty.
            Dim map As New Dictionary(Of Integer, DRAVOLIOToastLayoutInfo)(
                Math.Max(0, If(items Is Nothing, 0, items.Count)))

            If _disposed Then Return map
            If ctx Is Nothing Then Return map
            If items Is Nothing OrElse items.Count = 0 Then Return map
            ' A viewport of one pixel or less in either direction yields no layouts.
            If viewportPx.Width <= 1.0F OrElse viewportPx.Height <= 1.0F Then Return map

            ' Every token below is in device-independent units and is scaled by this dpi.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim margin As Single = ToastTokens.OuterMargin * dpi
            Dim gap As Single = ToastTokens.StackGap * dpi
            ' Panel width is 42% of the viewport, never less than 160 px (a floor that is not
            ' scaled by dpi), and capped at MaxWidth scaled by dpi. For example, a 300 px viewport
            ' gives 126, which is raised to 160 and then capped.
            Dim width As Single = Math.Min(ToastTokens.MaxWidth * dpi, Math.Max(160.0F, viewportPx.Width * 0.42F))
            ' Clamped so the minimum width can never exceed the chosen width.
            Dim minWidth As Single = Math.Min(ToastTokens.MinWidth * dpi, width)
            ' y is the running anchor edge. It starts one margin inside the viewport's bottom or
            ' top and moves away from that edge after each toast is placed.
            Dim y As Single =
                If(placement = DRAVOLIOToastPlacement.BottomRight OrElse placement = DRAVOLIOToastPlacement.BottomLeft,
                   viewportPx.Bottom - margin,
                   viewportPx.Top + margin)

            ' Walks the list backwards, so the last item is placed at the anchor corner and
            ' earlier items stack further inward. If two items share an Id, the earlier item in
            ' the list is processed later, and its layout is the one kept.
            For i As Integer = items.Count - 1 To 0 Step -1
                Dim item As DRAVOLIOToastItem = items(i)
                If item Is Nothing Then Continue For

                ' Combined fade factor: a toast that is fully open and not closing gives 1. For
                ' example, OpenProgress 0.5 with CloseProgress 0.2 gives 0.4. Toasts at or below
                ' 0.001 are skipped and take no room in the stack.
                Dim opacity As Single = item.OpenProgress * (1.0F - item.CloseProgress)
                If opacity <= 0.001F Then Continue For

                Dim alpha As Single = Math.Max(0.0F, Math.Min(1.0F, opacity))
                ' Slide offset grows as opacity falls; at 0.4 opacity the panel moves by 60% of
                ' EnterSlide. The branches below apply it toward the viewport center, away from
                ' the anchor edge.
                Dim offsetY As Single = (1.0F - opacity) * (ToastTokens.EnterSlide * dpi)
                ' hasTimedLifetime is DurationMs > 0, so an untimed toast reserves no bar height
                ' even when ShowLifetimeBar is set.
                Dim measured As ToastMeasure = MeasureToast(ctx,
                                                            item.Title,
                                                            item.Message,
                                                            item.ActionText,
                                                            item.UndoCallback IsNot Nothing,
                                                            item.Dismissible,
                                                            item.ShowLifetimeBar,
                                                            item.DurationMs > 0,
                                                            width,
                                                            minWidth)

                Dim panelRect As SKRect
                ' Bottom placements grow upward from y and top placements grow downward. The next
                ' anchor is the panel's far edge plus the gap, so a panel that is still sliding
                ' also pushes the panels after it. Any placement other than the three named cases
                ' takes the top-left branch.
                Select Case placement
                    Case DRAVOLIOToastPlacement.BottomRight
                        panelRect = New SKRect(viewportPx.Right - margin - measured.WidthPx, y - measured.HeightPx - offsetY, viewportPx.Right - margin, y - offsetY)
                        y = panelRect.Top - gap
                    Case DRAVOLIOToastPlacement.BottomLeft
                        panelRect = New SKRect(viewportPx.Left + margin, y - measured.HeightPx - offsetY, viewportPx.Left + margin + measured.WidthPx, y - offsetY)
                        y = panelRect.Top - gap
                    Case DRAVOLIOToastPlacement.TopRight
                        panelRect = New SKRect(viewportPx.Right - margin - measured.WidthPx, y + offsetY, viewportPx.Right - margin, y + measured.HeightPx + offsetY)
                        y = panelRect.Bottom + gap
                    Case Else
                        panelRect = New SKRect(viewportPx.Left + margin, y + offsetY, viewportPx.Left + margin + measured.WidthPx, y + measured.HeightPx + offsetY)
                        y = panelRect.Bottom + gap
                End Select

                ' Fraction of lifetime left, clamped to 0..1. For example, RemainingMs 3000 of
                ' DurationMs 5000 gives 0.6. Untimed toasts keep 0, which also stops BuildLayout
                ' from creating a bar.
                Dim remainingRatio As Single = 0.0F
                If item.DurationMs > 0 Then
                    remainingRatio = CSng(Math.Max(0.0R, Math.Min(1.0R, item.RemainingMs / Math.Max(1, item.DurationMs))))
                End If

                ' The panel rect is snapped to half pixels before the inner rects are derived from
                ' it.
                map(item.Id) = BuildLayout(ctx,
                                           item.Id,
                                           PixelSnap.SnapRectHalf(panelRect),
                                           measured,
                                           alpha,
                                           remainingRatio,
                                           item.Dismissible,
                                           item.ShowLifetimeBar)
            Next

            Return map
        End Function

        ''' <summary>
        ''' Computes the panel size from the wrapped text, the action button and the glyph buttons.
        ''' The width is always the larger of minWidthPx and maxWidthPx, so only the height depends
        ''' on content.
        ''' </summary>
        Private Function MeasureToast(ctx As JalriRexContext,
                                      title As String,
                                      message As String,
                                      actionText As String,
                                      hasUndo As Boolean,
                                      dismissible As Boolean,
                                      showLifetimeBar As Boolean,
                                      hasTimedLifetime As Boolean,
                                      maxWidthPx As Single,
                                      minWidthPx As Single) _
            As ToastMeasure
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim paddingX As Single = ToastTokens.PaddingX * dpi
            Dim paddingY As Single = ToastTokens.PaddingY * dpi
            Dim titleToMessageGap As Single = ToastTokens.TitleGap * dpi
            Dim actionGap As Single = ToastTokens.BodyGap * dpi
            Dim accentWidth As Single = ToastTokens.AccentStripWidth * dpi
            ' The same glyph button size BuildLayout uses; it is needed here for the minimum
            ' height when undo or close is shown.
            Dim actionButtonSize As Single = ResolveCompactGlyphButtonSizePx(dpi)

            ' Paints are fetched with a placeholder color because only their text size and metrics
            ' matter for measuring.
            Dim titlePaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Title, SKColors.White)
            Dim messagePaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.White)
            Dim actionPaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Button, SKColors.White)
            Dim hasTitle As Boolean = Not String.IsNullOrWhiteSpace(title)
            Dim hasAction As Boolean = Not String.IsNullOrWhiteSpace(actionText)
            Dim hasClose As Boolean = dismissible
            Dim actionButtonCount As Integer = 0
            If hasUndo Then actionButtonCount += 1
            If hasClose Then actionButtonCount += 1
            ' Horizontal room taken by the undo/close group, computed the same way BuildLayout
            ' places those buttons, so the wrap width here matches the text column drawn later.
            Dim actionGroupReservePx As Single = ResolveCompactGlyphGroupReservePx(dpi, actionButtonCount)

            ' Wrap width is the panel width less the accent strip, both paddings and the glyph
            ' group, floored at 80 px so that very narrow panels still wrap.
            Dim textMaxWidth As Single = maxWidthPx - accentWidth - paddingX * 2.0F - actionGroupReservePx
            If textMaxWidth < 80.0F Then textMaxWidth = 80.0F

            Dim titleLines As List(Of String) = WrapLines(title, titlePaint, textMaxWidth, 2)
            Dim messageLines As List(Of String) = WrapLines(message, messagePaint, textMaxWidth, ToastTokens.MaxBodyLines)

            ' The 2-line title limit here must match the one DrawText passes to DrawWrappedText.
            ' Otherwise drawn lines spill out of or fall short of the measured rects.
            Dim titleStep As Single = titlePaint.TextSize * DRAVOLIOTypography.WrapLineHeightMul
            ' Line step is text size times WrapLineHeightMul. For example, a 14 px body font takes
            ' 14 times that multiplier per line, and three lines take three steps.
            Dim messageStep As Single = messagePaint.TextSize * DRAVOLIOTypography.WrapLineHeightMul

            Dim titleHeight As Single = 0.0F
            If hasTitle AndAlso titleLines.Count > 0 Then
                titleHeight = titleLines.Count * titleStep
            End If

            ' The message always reserves at least one line, even when it is empty or blank.
            Dim messageHeight As Single = Math.Max(messageStep, messageLines.Count * messageStep)
            Dim actionWidth As Single = 0.0F
            Dim actionHeight As Single = 0.0F

            If hasAction Then
                ' Action width is the measured label plus 14 dip of padding on each side, never
                ' less than ActionMinWidth scaled by dpi.
                Dim actionPadX As Single = 14.0F * dpi
                Dim measureSession As DRAVOLIOTextWidthMeasureSession = DRAVOLIOTextWidthMeasureSession.ForPaint(actionPaint)
                actionWidth = Math.Max(ToastTokens.ActionMinWidth * dpi, measureSession.Measure(actionText) + actionPadX * 2.0F)
                actionHeight = ToastTokens.ActionHeight * dpi
            End If

            Dim viewportWidth As Single = Math.Max(minWidthPx, maxWidthPx)
            ' Height builds up from: top padding; the title and its gap, only when there is a
            ' title; the message; the action and its gap, when there is one; and the lifetime
            ' reserve, only for a timed toast that shows the bar.
            Dim viewportHeight As Single = paddingY + titleHeight
            If titleHeight > 0.0F Then viewportHeight += titleToMessageGap
            viewportHeight += messageHeight
            If hasAction Then viewportHeight += actionGap + actionHeight
            If showLifetimeBar Then
                If hasTimedLifetime Then viewportHeight += Math.Max(4.0F, LifetimeBarVerticalReserveDip * dpi)
            End If
            ' With glyph buttons present, the content must be at least one button plus two
            ' paddings. The bottom padding added next makes the total at least the button plus
            ' three paddings.
            If hasClose OrElse hasUndo Then viewportHeight = Math.Max(viewportHeight, paddingY * 2.0F + actionButtonSize)
            viewportHeight += paddingY
            ' Floored at ToastTokens.MinHeight scaled by dpi.
            If viewportHeight < ToastTokens.MinHeight * dpi Then viewportHeight = ToastTokens.MinHeight * dpi

            Return New ToastMeasure() With {
                .WidthPx = PixelSnap.SnapHalf(viewportWidth),
                .HeightPx = PixelSnap.SnapHalf(viewportHeight),
                .HasTitle = hasTitle,
                .HasAction = hasAction,
                .HasUndo = hasUndo,
                .HasClose = hasClose,
                .TitleHeightPx = PixelSnap.SnapHalf(titleHeight),
                .MessageHeightPx = PixelSnap.SnapHalf(messageHeight),
                .ActionWidthPx = PixelSnap.SnapHalf(actionWidth)
            }
        End Function

        ''' <summary>
        ''' Turns a placed panel rect and its measure into a rect for each part. Positions use the
        ''' same paddings and token gaps that MeasureToast added up, so the parts fit inside the
        ''' measured height.
        ''' </summary>
        Private Function BuildLayout(ctx As JalriRexContext,
                                     toastId As Integer,
                                     panelRectPx As SKRect,
                                     measure As ToastMeasure,
                                     opacity As Single,
                                     remainingRatio As Single,
                                     dismissible As Boolean,
                                     showLifetimeBar As Boolean) _
            As DRAVOLIOToastLayoutInfo
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim paddingX As Single = ToastTokens.PaddingX * dpi
            Dim paddingY As Single = ToastTokens.PaddingY * dpi
            Dim accentWidth As Single = ToastTokens.AccentStripWidth * dpi
            Dim actionButtonSize As Single = ResolveCompactGlyphButtonSizePx(dpi)
            Dim actionContentGap As Single = ResolveCompactGlyphContentGapPx(dpi)
            Dim actionButtonGap As Single = ResolveCompactGlyphButtonGapPx(dpi)
            Dim titleToMessageGap As Single = ToastTokens.TitleGap * dpi
            Dim actionGap As Single = ToastTokens.BodyGap * dpi
            Dim actionHeight As Single = ToastTokens.ActionHeight * dpi

            ' The text column starts to the right of the accent strip and padding. Its right edge
            ' is pulled left below for each glyph button.
            Dim textLeft As Single = panelRectPx.Left + accentWidth + paddingX
            Dim textTop As Single = panelRectPx.Top + paddingY
            Dim textRight As Single = panelRectPx.Right - paddingX

            Dim closeRectPx As SKRect = SKRect.Empty
            Dim undoRectPx As SKRect = SKRect.Empty
            ' Holds the top Y shared by both glyph buttons: the panel top plus padding, level with
            ' the top of the text.
            Dim actionRectRightEdge As Single = panelRectPx.Top + paddingY
            Dim actionButtonRight As Single = panelRectPx.Right - paddingX
            ' Close sits at the far right. Undo, when present, goes to its left, separated by the
            ' button gap. The text column ends one content gap before the leftmost button.
            If dismissible Then
                closeRectPx = PixelSnap.SnapRectHalf(New SKRect(actionButtonRight - actionButtonSize,
                                                                actionRectRightEdge,
                                                                actionButtonRight,
                                                                actionRectRightEdge + actionButtonSize))
                actionButtonRight = closeRectPx.Left - actionButtonGap
                textRight = closeRectPx.Left - actionContentGap
            End If

            ' Without a close button, undo takes the far-right slot.
            If measure.HasUndo Then
                undoRectPx = PixelSnap.SnapRectHalf(New SKRect(actionButtonRight - actionButtonSize,
                                                               actionRectRightEdge,
                                                               actionButtonRight,
                                                               actionRectRightEdge + actionButtonSize))
                textRight = undoRectPx.Left - actionContentGap
            End If

            Dim titleRectPx As SKRect = SKRect.Empty
            Dim messageRectPx As SKRect = SKRect.Empty
            Dim actionRectPx As SKRect = SKRect.Empty
            Dim lifetimeBarRectPx As SKRect = SKRect.Empty

            Dim y As Single = textTop
            If measure.HasTitle Then
                ' The message starts one title gap below the title rect's snapped bottom.
                titleRectPx = PixelSnap.SnapRectHalf(New SKRect(textLeft, y, textRight, y + measure.TitleHeightPx))
                y = titleRectPx.Bottom + titleToMessageGap
            End If

            messageRectPx = PixelSnap.SnapRectHalf(New SKRect(textLeft, y, textRight, y + measure.MessageHeightPx))
            y = messageRectPx.Bottom

            ' The action button is left-aligned with the text and keeps its measured width,
            ' whatever the text column width.
            If measure.HasAction Then
                y += actionGap
                actionRectPx = PixelSnap.SnapRectHalf(New SKRect(textLeft,
                                                                 y,
                                                                 textLeft + measure.ActionWidthPx,
                                                                 y + actionHeight))
            End If

            ' The bar is laid out only while some lifetime remains. It spans the text column less
            ' the horizontal inset on each side, sits bottomInset above the panel bottom, and is
            ' skipped when that span is 2 px or less.
            If showLifetimeBar AndAlso remainingRatio > 0.0F Then
                Dim horizontalInset As Single = LifetimeBarHorizontalInsetDip * dpi
                Dim bottomInset As Single = Math.Max(5.0F, LifetimeBarBottomInsetDip * dpi)
                Dim barHeight As Single = Math.Max(2.0F, ToastTokens.LifetimeBarHeight * dpi)
                Dim barLeft As Single = textLeft + horizontalInset
                Dim barRight As Single = textRight - horizontalInset
                If barRight > barLeft + 2.0F Then
                    lifetimeBarRectPx = PixelSnap.SnapRectHalf(New SKRect(barLeft,
                                                                          panelRectPx.Bottom - bottomInset - barHeight,
                                                                          barRight,
                                                                          panelRectPx.Bottom - bottomInset))
                End If
            End If

            ' The accent strip covers the panel's full height at its left edge; its rounded
            ' corners come from the clip applied when it is drawn.
            Dim accentRectPx As SKRect = PixelSnap.SnapRectHalf(New SKRect(panelRectPx.Left,
                                                                           panelRectPx.Top,
                                                                           panelRectPx.Left + accentWidth,
                                                                           panelRectPx.Bottom))

            Return New DRAVOLIOToastLayoutInfo() With {
                .ToastId = toastId,
                .PanelRectPx = panelRectPx,
                .AccentRectPx = accentRectPx,
                .TitleRectPx = titleRectPx,
                .MessageRectPx = messageRectPx,
                .ActionRectPx = actionRectPx,
                .UndoRectPx = undoRectPx,
                .CloseRectPx = closeRectPx,
                .LifetimeBarRectPx = lifetimeBarRectPx,
                .Opacity = opacity,
                .RemainingRatio = remainingRatio
            }
        End Function

        ''' <summary>
        ''' Glyph button side in pixels, at least 1 before half-pixel snapping.
        ''' </summary>
        Private Shared Function ResolveCompactGlyphButtonSizePx(dpi As Single) As Single
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            Dim actionButtonSize As Single = ToastTokens.ToastGlyphButtonSize * safeDpi
            Return PixelSnap.SnapHalf(Math.Max(1.0F, actionButtonSize))
        End Function

        Private Shared Function ResolveCompactGlyphButtonGapPx(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(0.0F, ToastTokens.ToastGlyphButtonGap * PixelSnap.SafeDpi(dpi)))
        End Function

        Private Shared Function ResolveCompactGlyphContentGapPx(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(0.0F, ToastTokens.CloseGap * PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' Width of n buttons, n - 1 gaps and one content gap. For example, two 24 px buttons with
        ''' a 4 px gap and an 8 px content gap reserve 60 px. A count of zero or less reserves
        ''' nothing.
        ''' </summary>
        Private Shared Function ResolveCompactGlyphGroupReservePx(dpi As Single, buttonCount As Integer) As Single
            Dim safeCount As Integer = Math.Max(0, buttonCount)
            If safeCount = 0 Then Return 0.0F
            Dim totalButtonSize As Single = ResolveCompactGlyphButtonSizePx(dpi) * safeCount
            Dim totalButtonGap As Single = ResolveCompactGlyphButtonGapPx(dpi) * Math.Max(0, safeCount - 1)
            Return PixelSnap.SnapHalf(totalButtonSize + totalButtonGap + ResolveCompactGlyphContentGapPx(dpi))
        End Function

        ''' <summary>
        ''' Paints items in list order using the map from Arrange, so later items paint over earlier
        ''' ones. Items with no entry in the map are not drawn.
        ''' </summary>
        Friend Sub Render(canvas As SKCanvas,
                          ctx As JalriRexContext,
                          items As IList(Of DRAVOLIOToastItem),
                          layouts As Dictionary(Of Integer, DRAVOLIOToastLayoutInfo))
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If items Is Nothing Then Return
            If layouts Is Nothing Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            For i As Integer = 0 To items.Count - 1
                Dim item As DRAVOLIOToastItem = items(i)
                If item Is Nothing Then Continue For

                ' Initialized because TryGetValue writes through a ByRef argument.
                Dim layout As DRAVOLIOToastLayoutInfo = New DRAVOLIOToastLayoutInfo()
                If layouts.TryGetValue(item.Id, layout) Then
                    RenderSingle(canvas, ctx, dpi, item, layout)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Draws one toast. It returns without drawing anything when the theme or its frame-surface
        ''' family is missing.
        ''' </summary>
        Private Sub RenderSingle(canvas As SKCanvas,
                                 ctx As JalriRexContext,
                                 dpi As Single,
                                 item As DRAVOLIOToastItem,
                                 layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If ctx.Theme Is Nothing Then Return
            Dim toastFamilies As IJalriRexFamilies = DRAVOLIOAppThemeContracts.Families(ctx.Theme)
            Dim toastFrameSurface As IMASFrameSurfaceTheme = toastFamilies.FrameSurface
            If toastFrameSurface Is Nothing Then Return
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOToastFloatContract)(
                "DRAVOLIOToastRenderer",
                _toastContract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.FloatingChrome,
                DRAVOLIORenderLayer.Text).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.FloatingChrome,
                DRAVOLIORenderLayer.Text)

            ' Corner radius comes from the toast contract and the panel size; the surface and the
            ' accent clip share it.
            Dim radius As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_toastContract,
                                                                       layout.PanelRectPx,
                                                                       dpi)
            ' Three-step surface fallback: first the material gateway keyed by the item's
            ' material, then the switchable frame surface, then the plain themed frame. Because of
            ' AndAlso, each later step runs only when the earlier ones report that they did not
            ' draw.
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawFloatingToastSurface(canvas,
                                                                                  ctx,
                                                                                  layout.PanelRectPx,
                                                                                  item.SurfaceMaterialKey,
                                                                                  dpi,
                                                                                  radius,
                                                                                  layout.Opacity,
                                                                                  6,
                                                                                  6,
                                                                                  DRAVOLIOSurfaceFrameStrength.Level6) AndAlso
               Not _frameSurface.TryDrawSwitchableFloatingToastSurface(canvas,
                                                                       ctx,
                                                                       layout.PanelRectPx,
                                                                       radius,
                                                                       dpi,
                                                                       DRAVOLIOSurfaceFrameStrength.Level6,
                                                                       DRAVOLIOSurfaceFrameStrength.Level6,
                                                                       layout.Opacity) Then
                _frameSurface.Draw(canvas,
                                   layout.PanelRectPx,
                                   radius,
                                   dpi,
                                   toastFrameSurface,
                                   DRAVOLIOSurfaceFrameStrength.Level6,
                                   DRAVOLIOSurfaceFrameStrength.Level6,
                                   layout.Opacity)
            End If

            ' This order sets the stacking: surface first, then strip, text and buttons, with the
            ' lifetime bar on top.
            DrawAccentStrip(canvas, ctx, item.Tone, layout, radius)
            DrawText(canvas, ctx, item, layout)
            DrawAction(canvas, ctx, item, layout)
            DrawUndo(canvas, ctx, item, layout)
            DrawClose(canvas, ctx, item, layout)
            DrawLifetimeBar(canvas, ctx, item.Tone, item.ShowLifetimeBar, layout)
        End Sub

        ''' <summary>
        ''' Fills the strip with a vertical three-stop gradient of the tone's accent. The top is
        ''' lightened 18% toward white, the base color sits at the 0.48 stop, and the bottom is
        ''' darkened 12% toward black. Alphas are 144, 128 and 112, each scaled by opacity.
        ''' </summary>
        Private Sub DrawAccentStrip(canvas As SKCanvas,
                                    ctx As JalriRexContext,
                                    tone As DRAVOLIOToastTone,
                                    layout As DRAVOLIOToastLayoutInfo,
                                    radius As Single)
            If canvas Is Nothing Then Return
            If layout.AccentRectPx.Width <= 1.0F Then Return

            Dim toneSet As ToastTonePaletteTheme = ResolveTonePalette(ctx, tone)
            Dim accentBase As SKColor = toneSet.Accent
            Dim topColor As SKColor = ColorMath.WithAlpha(ColorMath.Mix(accentBase, SKColors.White, 0.18F), ToAlpha(144.0F * layout.Opacity))
            Dim middleColor As SKColor = ColorMath.WithAlpha(accentBase, ToAlpha(128.0F * layout.Opacity))
            Dim bottomColor As SKColor = ColorMath.WithAlpha(ColorMath.Mix(accentBase, SKColors.Black, 0.12F), ToAlpha(112.0F * layout.Opacity))

            ' NOTE:
            ' Accent strip is clipped to the rounded toast panel, so no separate border is drawn here.

            canvas.Save()
            Try
                ' The shared path is reset so shapes from a previous toast are not kept.
                _accentClipPath.Reset()
                _accentClipPath.AddRoundRect(layout.PanelRectPx, radius, radius)
                ' Anti-aliased clip to the rounded panel. The Restore in Finally stops the clip
                ' from leaking into later drawing even if a draw throws.
                canvas.ClipPath(_accentClipPath, SKClipOperation.Intersect, True)

                _accentGradientColors(0) = topColor
                _accentGradientColors(1) = middleColor
                _accentGradientColors(2) = bottomColor

                Using shader As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(layout.AccentRectPx.Left, layout.AccentRectPx.Top),
                        New SKPoint(layout.AccentRectPx.Left, layout.AccentRectPx.Bottom),
                        _accentGradientColors,
                        _accentGradientPositions,
                        SKShaderTileMode.Clamp)
                    Try
                        ' The shader is detached in Finally before Using disposes it, so the
                        ' shared paint never keeps a disposed shader.
                        _accentPaint.Shader = shader
                        canvas.DrawRect(layout.AccentRectPx, _accentPaint)
                    Finally
                        _accentPaint.Shader = Nothing
                    End Try
                End Using
            Finally
                canvas.Restore()
            End Try
        End Sub

        ''' <summary>
        ''' Colors come from the toast theme's text set when present, otherwise from the general
        ''' text theme. The message is drawn at alpha 236 and the title at 255, both scaled by
        ''' opacity.
        ''' </summary>
        Private Sub DrawText(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             item As DRAVOLIOToastItem,
                             layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return

            Dim titleColor As SKColor = ctx.TextColorTheme.PrimaryText
            Dim messageColor As SKColor = ctx.TextColorTheme.SecondaryText
            If ctx.ToastTheme IsNot Nothing AndAlso ctx.ToastTheme.Text IsNot Nothing Then
                titleColor = ctx.ToastTheme.Text.Title
                messageColor = ctx.ToastTheme.Text.Message
            End If

            Dim titleFinal As SKColor = ColorMath.WithAlpha(titleColor, ToAlpha(255.0F * layout.Opacity))
            Dim messageFinal As SKColor = ColorMath.WithAlpha(messageColor, ToAlpha(236.0F * layout.Opacity))
            ' A title is drawn only when BuildLayout gave it a rect and the text is not blank.
            If layout.TitleRectPx.Width > 1.0F AndAlso Not String.IsNullOrWhiteSpace(item.Title) Then
                DrawWrappedText(canvas, ctx, item.Title, layout.TitleRectPx, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, titleFinal, 2)
            End If

            If layout.MessageRectPx.Width > 1.0F AndAlso Not String.IsNullOrWhiteSpace(item.Message) Then
                DrawWrappedText(canvas, ctx, item.Message, layout.MessageRectPx, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, messageFinal, ToastTokens.MaxBodyLines)
            End If
        End Sub

        ''' <summary>
        ''' Renders the action through the shared button renderer. The button is enabled and shows
        ''' hover and pressed state unless the toast is closing, and it is never shown focused.
        ''' </summary>
        Private Sub DrawAction(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               item As DRAVOLIOToastItem,
                               layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If item Is Nothing Then Return
            If String.IsNullOrWhiteSpace(item.ActionText) Then Return
            If layout.ActionRectPx.Width <= 1.0F Then Return
            If layout.ActionRectPx.Height <= 1.0F Then Return

            Dim actionSpec As New DRAVOLIOButtonSpec(
                item.ActionText,
                DRAVOLIOButtonPersonality.Tal,
                ResolveActionIntent(item),
                False,
                False,
                Not item.IsClosing)
            Dim actionState As DRAVOLIOButtonState = DRAVOLIOButtonState.CreateDefault(Not item.IsClosing)
            actionState.IsHovered = item.IsActionHovered
            actionState.IsPressed = item.IsActionPressed
            actionState.IsFocused = False
            _actionButton.RenderSingle(
                canvas,
                ctx,
                layout.ActionRectPx,
                ctx.Dpi,
                actionSpec,
                actionState,
                _buttonContract,
                Nothing,
                Nothing,
                DRAVOLIOButtonIconPlacement.Left)
        End Sub

        ''' <summary>
        ''' Danger-toned toasts get a danger button; every other tone, or a missing item, gets a
        ''' primary one.
        ''' </summary>
        Private Shared Function ResolveActionIntent(item As DRAVOLIOToastItem) As DRAVOLIOButtonIntent
            Dim toastTone As DRAVOLIOToastTone = If(item Is Nothing, DRAVOLIOToastTone.Info, item.Tone)
            If toastTone = DRAVOLIOToastTone.Danger Then Return DRAVOLIOButtonIntent.Danger
            Return DRAVOLIOButtonIntent.Primary
        End Function

        ''' <summary>
        ''' Drawn only when an undo callback exists and BuildLayout produced a rect for it.
        ''' </summary>
        Private Sub DrawUndo(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             item As DRAVOLIOToastItem,
                             layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If item Is Nothing Then Return
            If item.UndoCallback Is Nothing Then Return
            If layout.UndoRectPx.Width <= 1.0F Then Return
            If layout.UndoRectPx.Height <= 1.0F Then Return

            ' State precedence: closing disables the button ahead of pressed, and pressed wins
            ' over hover.
            Dim state As GlyphButtonVisualState = GlyphButtonVisualState.Normal
            If item.IsClosing Then
                state = GlyphButtonVisualState.Disabled
            Else
                If item.IsUndoPressed Then
                    state = GlyphButtonVisualState.Pressed
                ElseIf item.IsUndoHovered Then
                    state = GlyphButtonVisualState.Hover
                End If
            End If

            DrawCompactGlyphButton(canvas,
                                   ctx,
                                   layout.UndoRectPx,
                                   state,
                                   layout.Opacity,
                                   GlyphButtonIntent.Neutral,
                                   DRAVOLIOIconKind.Undo)
        End Sub

        ''' <summary>
        ''' Uses the same state precedence as undo, keyed on the close flags and drawn with the
        ''' clear glyph. A close rect exists only for dismissible toasts.
        ''' </summary>
        Private Sub DrawClose(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              item As DRAVOLIOToastItem,
                              layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If item Is Nothing Then Return
            If layout.CloseRectPx.Width <= 1.0F Then Return
            If layout.CloseRectPx.Height <= 1.0F Then Return

            Dim state As GlyphButtonVisualState = GlyphButtonVisualState.Normal
            If item.IsClosing Then
                state = GlyphButtonVisualState.Disabled
            Else
                If item.IsClosePressed Then
                    state = GlyphButtonVisualState.Pressed
                ElseIf item.IsCloseHovered Then
                    state = GlyphButtonVisualState.Hover
                End If
            End If

            DrawCompactGlyphButton(canvas,
                                   ctx,
                                   layout.CloseRectPx,
                                   state,
                                   layout.Opacity,
                                   GlyphButtonIntent.Neutral,
                                   DRAVOLIOIconKind.Clear)
        End Sub

        ''' <summary>
        ''' Shared path for undo and close. It skips bounds of 1 px or less and the None icon, and
        ''' draws an outline glyph with the toast icon padding at the toast's opacity.
        ''' </summary>
        Private Sub DrawCompactGlyphButton(canvas As SKCanvas,
                                           ctx As JalriRexContext,
                                           boundsPx As SKRect,
                                           state As GlyphButtonVisualState,
                                           opacity As Single,
                                           intent As GlyphButtonIntent,
                                           iconKind As DRAVOLIOIconKind)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F OrElse iconKind = DRAVOLIOIconKind.None Then Return
            _smallButton.Draw(canvas,
                              ctx,
                              boundsPx,
                              state,
                              opacity,
                              intent,
                              iconKind,
                              DRAVOLIOIconStyle.Outline,
                              ToastTokens.ToastGlyphIconPadding)
        End Sub

        ''' <summary>
        ''' Draws a faint rounded track, then a gradient fill whose width follows the remaining
        ''' ratio, a shine on both, and a small cap dot near the fill's right end.
        ''' </summary>
        Private Sub DrawLifetimeBar(canvas As SKCanvas,
                                    ctx As JalriRexContext,
                                    tone As DRAVOLIOToastTone,
                                    showLifetimeBar As Boolean,
                                    layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse Not showLifetimeBar OrElse
               layout.LifetimeBarRectPx.Width <= 1.0F OrElse
               layout.LifetimeBarRectPx.Height <= 1.0F Then Return

            ' Ratio is clamped again; at zero nothing is drawn, not even the track.
            Dim ratio As Single = Math.Max(0.0F, Math.Min(1.0F, layout.RemainingRatio))
            If ratio <= 0.0F Then Return

            Dim toneSet As ToastTonePaletteTheme = ResolveTonePalette(ctx, tone)
            Dim fillColor As SKColor = toneSet.LifetimeBar
            Dim rect As SKRect = layout.LifetimeBarRectPx
            ' Half the bar height, so both ends are fully rounded.
            Dim radius As Single = rect.Height * 0.5F

            _lifetimeTrackPaint.Color = ColorMath.WithAlpha(fillColor, ToAlpha(22.0F * layout.Opacity))
            canvas.DrawRoundRect(rect, radius, radius, _lifetimeTrackPaint)

            ' The track shine covers the top 42% of the track, at least 1 px.
            Dim trackShine As SKRect = rect
            trackShine.Bottom = trackShine.Top + Math.Max(1.0F, rect.Height * 0.42F)
            _lifetimeTrackShinePaint.Color = ColorMath.WithAlpha(SKColors.White, ToAlpha(18.0F * layout.Opacity))
            canvas.DrawRoundRect(trackShine, radius, radius, _lifetimeTrackShinePaint)

            Dim fillRect As SKRect = rect
            ' The fill shrinks from the right as time runs out; for example, a 200 px track at
            ' ratio 0.25 gives a 50 px fill. Fills of 0.75 px or less are skipped, leaving only
            ' the track.
            fillRect.Right = fillRect.Left + (rect.Width * ratio)
            If fillRect.Width <= 0.75F Then Return

            canvas.Save()
            Try
                _lifetimeClipPath.Reset()
                ' Clipped to the full track so the fill's rounded ends never poke outside the
                ' track.
                _lifetimeClipPath.AddRoundRect(rect, radius, radius)
                canvas.ClipPath(_lifetimeClipPath, SKClipOperation.Intersect, True)

                ' The horizontal radius is limited to half the fill width so a short fill keeps a
                ' valid rounded shape; the vertical radius stays at half the height.
                Dim fillRadius As Single = Math.Min(radius, fillRect.Width * 0.5F)
                _lifetimeFillGradientColors(0) = ColorMath.WithAlpha(ColorMath.Mix(fillColor, SKColors.White, 0.28F), ToAlpha(170.0F * layout.Opacity))
                _lifetimeFillGradientColors(1) = ColorMath.WithAlpha(fillColor, ToAlpha(142.0F * layout.Opacity))
                _lifetimeFillGradientColors(2) = ColorMath.WithAlpha(ColorMath.Mix(fillColor, SKColors.Black, 0.12F), ToAlpha(132.0F * layout.Opacity))
                ' Diagonal gradient from the fill's top-left to its bottom-right, lightened 28% at
                ' the start and darkened 12% at the end, with stops at 0, 0.54 and 1.
                Using lifetimeShader As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(fillRect.Left, fillRect.Top),
                        New SKPoint(fillRect.Right, fillRect.Bottom),
                        _lifetimeFillGradientColors,
                        _lifetimeFillGradientPositions,
                        SKShaderTileMode.Clamp)
                    Try
                        _lifetimeFillPaint.Shader = lifetimeShader
                        canvas.DrawRoundRect(fillRect, fillRadius, radius, _lifetimeFillPaint)
                    Finally
                        _lifetimeFillPaint.Shader = Nothing
                    End Try
                End Using

                Dim fillShine As SKRect = fillRect
                fillShine.Bottom = fillShine.Top + Math.Max(1.0F, fillRect.Height * 0.44F)
                _lifetimeFillShinePaint.Color = ColorMath.WithAlpha(SKColors.White, ToAlpha(24.0F * layout.Opacity))
                canvas.DrawRoundRect(fillShine, Math.Min(radius, fillShine.Width * 0.5F), radius, _lifetimeFillShinePaint)

                ' The cap dot is drawn only when the fill is wider than 1.6 times its height. With
                ' a 4 px bar the fill must exceed 6.4 px, and the dot radius is max(0.75, 0.88) =
                ' 0.88 px, centered just inside the right end.
                If fillRect.Width > fillRect.Height * 1.6F Then
                    Dim dotRadius As Single = Math.Max(0.75F, fillRect.Height * 0.22F)
                    Dim dotCenter As New SKPoint(fillRect.Right - fillRect.Height * 0.46F,
                                                 fillRect.Top + fillRect.Height * 0.42F)
                    _lifetimeCapPaint.Color = ColorMath.WithAlpha(SKColors.White, ToAlpha(34.0F * layout.Opacity))
                    canvas.DrawCircle(dotCenter, dotRadius, _lifetimeCapPaint)
                End If
            Finally
                canvas.Restore()
            End Try
        End Sub

        ''' <summary>
        ''' Wraps with the same WrapLines and line step that MeasureToast used, so the lines land
        ''' inside the rect measured for them.
        ''' </summary>
        Private Shared Sub DrawWrappedText(canvas As SKCanvas,
                                           ctx As JalriRexContext,
                                           text As String,
                                           bounds As SKRect,
                                           style As DRAVOLIOTypography.DRAVOLIOTextStyle,
                                           color As SKColor,
                                           maxLines As Integer)
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If bounds.Width <= 2.0F OrElse bounds.Height <= 2.0F Then Return
            If String.IsNullOrWhiteSpace(text) Then Return

            Dim paint As SKPaint = ctx.Typography.GetPaint(style, color)
            If paint Is Nothing Then Return

            ' Text is normalized before wrapping, but the direction check below reads the original
            ' text.
            Dim normalizedText As String = DRAVOLIOToastVisualLifecyclePolicy.NormalizeText(text, String.Empty)
            Dim lines As List(Of String) = WrapLines(normalizedText, paint, bounds.Width, maxLines)
            If lines.Count = 0 Then Return

            Dim lineStep As Single = paint.TextSize * DRAVOLIOTypography.WrapLineHeightMul
            ' Skia's ascent is negative, so subtracting it puts the first baseline one ascent
            ' below the rect top.
            Dim y As Single = bounds.Top - paint.FontMetrics.Ascent
            Dim isRtl As Boolean = DRAVOLIOToastVisualLifecyclePolicy.ResolveTextIsRtl(text, String.Empty)
            For i As Integer = 0 To lines.Count - 1
                ' Drawing stops once the baseline is more than one line step past the rect bottom.
                If y > bounds.Bottom + lineStep Then Exit For
                Dim x As Single = bounds.Left
                ' Right-to-left lines are right-aligned by measuring each shaped line.
                If isRtl Then
                    x = bounds.Right - DRAVOLIOShapedText.MeasureWidth(lines(i), paint)
                End If
                DRAVOLIOShapedText.Draw(canvas, lines(i), x, y, paint)
                y += lineStep
            Next
        End Sub

        ''' <summary>
        ''' Uses the toast theme's tone palettes when present, with unknown tones mapped to Info.
        ''' Otherwise it builds a palette from semantic colors, using BrandSilver for Neutral, and
        ''' uses the accent for both palette colors.
        ''' </summary>
        Private Shared Function ResolveTonePalette(ctx As JalriRexContext, tone As DRAVOLIOToastTone) As ToastTonePaletteTheme
            If ctx IsNot Nothing AndAlso ctx.ToastTheme IsNot Nothing AndAlso ctx.ToastTheme.Tones IsNot Nothing Then
                Select Case tone
                    Case DRAVOLIOToastTone.Neutral
                        Return ctx.ToastTheme.Tones.Neutral
                    Case DRAVOLIOToastTone.Success
                        Return ctx.ToastTheme.Tones.Success
                    Case DRAVOLIOToastTone.Warning
                        Return ctx.ToastTheme.Tones.Warning
                    Case DRAVOLIOToastTone.Danger
                        Return ctx.ToastTheme.Tones.Danger
                    Case Else
                        Return ctx.ToastTheme.Tones.Info
                End Select
            End If

            ' Without these themes the palette is transparent, so the accent strip and the
            ' lifetime bar are drawn invisibly.
            If ctx Is Nothing OrElse ctx.SemanticTheme Is Nothing OrElse ctx.BrandTheme Is Nothing Then
                Return New ToastTonePaletteTheme(SKColors.Transparent, SKColors.Transparent)
            End If

            Dim accent As SKColor
            Select Case tone
                Case DRAVOLIOToastTone.Success
                    accent = ctx.SemanticTheme.Success
                Case DRAVOLIOToastTone.Warning
                    accent = ctx.SemanticTheme.Warning
                Case DRAVOLIOToastTone.Danger
                    accent = ctx.SemanticTheme.Danger
                Case DRAVOLIOToastTone.Neutral
                    accent = ctx.BrandTheme.BrandSilver
                Case Else
                    accent = ctx.SemanticTheme.Info
            End Select

            Return New ToastTonePaletteTheme(accent, accent)
        End Function

        ''' <summary>
        ''' Converts a scaled alpha to a byte by rounding with CInt and clamping to 0..255. For
        ''' example, 144 × 0.5 gives 72, and 300 gives 255.
        ''' </summary>
        Private Shared Function ToAlpha(value As Single) As Byte
            Dim normalized As Integer = CInt(value)
            normalized = Math.Max(0, Math.Min(255, normalized))
            Return CByte(normalized)
        End Function

        ''' <summary>
        ''' Greedy word wrap: each word is added to the current line while the line fits; otherwise
        ''' the line is emitted and the word starts a new one. Words wider than a line are cut with
        ''' an ellipsis. Output is capped at maxLines (at least 1), and when the cap is reached the
        ''' last line goes through FitEllipsis.
        ''' </summary>
        Private Shared Function WrapLines(text As String,
                                          paint As SKPaint,
                                          maxWidth As Single,
                                          maxLines As Integer) As List(Of String)
            Dim lines As New List(Of String)()
            ' Blank or Nothing text yields an empty list, which callers treat as no lines.
            Dim normalized As String = If(text Is Nothing, String.Empty, text).Trim()
            If normalized.Length = 0 Then Return lines

            ' With no paint, or a width of 4 px or less, the whole trimmed text comes back as one
            ' unmeasured line.
            If paint Is Nothing OrElse maxWidth <= 4.0F Then
                lines.Add(normalized)
                Return lines
            End If

            Dim lineLimit As Integer = Math.Max(1, maxLines)
            ' Splitting on spaces, tabs and line breaks turns explicit newlines into ordinary word
            ' breaks.
            Dim split() As String = normalized.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr},
                                                     StringSplitOptions.RemoveEmptyEntries)
            If split.Length = 0 Then
                lines.Add(normalized)
                Return lines
            End If

            Dim current As String = String.Empty
            Dim measureSession As DRAVOLIOTextWidthMeasureSession = DRAVOLIOTextWidthMeasureSession.ForPaint(paint)
            For i As Integer = 0 To split.Length - 1
                Dim token As String = split(i)
                Dim candidate As String = If(current.Length = 0, token, current & " " & token)
                If measureSession.Measure(candidate) <= maxWidth Then
                    current = candidate
                ElseIf current.Length > 0 Then
                    lines.Add(current)
                    current = token
                    ' A word too wide for a line of its own is cut with an ellipsis here too.
                    If measureSession.Measure(token) > maxWidth Then
                        lines.Add(FitEllipsis(token, measureSession, maxWidth))
                        current = String.Empty
                    End If
                Else
                    ' The first word of a line is already too wide, so it becomes its own
                    ' ellipsized line.
                    lines.Add(FitEllipsis(token, measureSession, maxWidth))
                    current = String.Empty
                End If

                ' Stops taking words once the cap is reached; the remaining words are dropped.
                If lines.Count >= lineLimit Then Exit For
            Next

            If current.Length > 0 AndAlso lines.Count < lineLimit Then lines.Add(current)
            If lines.Count > lineLimit Then lines.RemoveRange(lineLimit, lines.Count - lineLimit)
            ' At the cap, the last line goes through FitEllipsis, which returns it unchanged if it
            ' already fits.
            If lines.Count = lineLimit AndAlso lines.Count > 0 Then
                lines(lines.Count - 1) = FitEllipsis(lines(lines.Count - 1), measureSession, maxWidth)
            End If

            Return lines
        End Function

        ''' <summary>
        ''' Returns the text if it fits. Otherwise it returns the longest prefix plus an ellipsis
        ''' that fits, found by binary search. It returns an empty string when even the ellipsis
        ''' alone is too wide.
        ''' </summary>
        Private Shared Function FitEllipsis(text As String,
                                            measureSession As DRAVOLIOTextWidthMeasureSession,
                                            maxWidth As Single) As String
            Dim normalized As String = text
            If normalized Is Nothing Then normalized = String.Empty
            If normalized.Length = 0 Then Return String.Empty
            If measureSession Is Nothing Then Return normalized
            If maxWidth <= 0.0F Then Return String.Empty
            If measureSession.Measure(normalized) <= maxWidth Then Return normalized
            If measureSession.Measure("…") > maxWidth Then Return String.Empty

            Dim low As Integer = 0
            Dim high As Integer = normalized.Length
            While low < high
                ' mid rounds up, so low always advances and the loop ends. For six characters
                ' where only three plus the ellipsis fit: mid 3 fits (low 3), mid 5 fails (high
                ' 4), mid 4 fails (high 3), and the loop ends with low 3.
                Dim mid As Integer = low + ((high - low + 1) \ 2)
                Dim candidate As String = normalized.Substring(0, mid) & "…"
                If measureSession.Measure(candidate) <= maxWidth Then
                    low = mid
                Else
                    high = mid - 1
                End If
            End While
            ' The prefix length passes through KeepSurrogatePairWhole before the cut.
            low = DRAVOLIOTextCore.KeepSurrogatePairWhole(normalized, low)

            Return normalized.Substring(0, low) & "…"
        End Function
    End Class

End Namespace
