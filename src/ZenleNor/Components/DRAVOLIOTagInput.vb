' Implements a tag-entry control that keeps a list of unique, trimmed text values, plus one
' uncommitted pending string that is built up from typed characters. Text input fills the pending
' string, and a commit character or Enter/Tab turns it into a tag through TryAddTagInternal, which
' also selects the new tag. Measurement runs a wrapping pass in DIPs (MeasureTagsDip). Render runs
' a second wrapping pass in pixels (DrawTags), which records each drawn chip's rectangle, the
' layout plan and the text direction. Mouse hit-testing, remove-glyph detection and arrow-key
' direction all read that recorded state, so they reflect the most recent paint.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Values
Imports ZenleNor.Values.DRAVOLIOTypography
Imports ZenleNor.Theming
Imports SkiaSharp
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq

Namespace ZenleNor.Components

    ''' <summary>
    ''' Multi-value entry surface. Typed text stays pending until a comma, semicolon,
    ''' Tab or Enter commits it as a value. Tags render as single-line removable chips
    ''' that wrap onto further rows.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTagInput
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract
        Implements IMASLayoutParticipant

        ''' <summary>
        ''' Hard caps: SetTags and TryAddTagInternal stop accepting tags at 64, and every normalizer
        ''' truncates text to 96 characters.
        ''' </summary>
        Private Const MAX_TAG_COUNT As Integer = 64
        Private Const MAX_TAG_TEXT_LENGTH As Integer = 96
        Private Const REMOVE_GLYPH As String = "×"

        ''' <summary>
        ''' Resolved once for the type and shared by all instances. Render asserts it before
        ''' drawing, and the focus-policy overrides pass it along.
        ''' </summary>
        Private Shared ReadOnly _contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract =
            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTagInput))

        ''' <summary>
        ''' Tag values in display order. They are trimmed, non-empty and at most 96 characters long.
        ''' No two are equal under ContainsTag's current-culture, case-insensitive comparison.
        ''' </summary>
        Private ReadOnly _tags As New List(Of String)()
        Private _placeholder As String = "Add tags"
        ''' <summary>
        ''' -1 means no selection. Otherwise the value is kept within 0 to Count-1 by NormalizeIndex
        ''' and NormalizeSelectionAfterCollectionChange.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' Characters typed but not yet committed. This text is drawn as an extra chip after the
        ''' tags and is counted in measurement.
        ''' </summary>
        Private _pendingInput As String = String.Empty
        ''' <summary>
        ''' Chip rectangles from the last paint, in tag order. Painting stops at the first chip that
        ''' does not fit, so these rectangles cover a prefix of _tags and array index i is tag index
        ''' i.
        ''' </summary>
        Private _lastTagRects() As SKRect = Array.Empty(Of SKRect)()
        Private _lastPendingInputRect As SKRect = New SKRect(0, 0, 0, 0)
        ''' <summary>
        ''' Direction used in the last paint. The arrow keys and HitsRemoveGlyph read it, so they
        ''' stay consistent with what is on screen even if the locale changes before the next paint.
        ''' </summary>
        Private _lastRenderedRtl As Boolean
        ''' <summary>
        ''' Plan from the last Render. HitsRemoveGlyph needs its DPI and chip metrics, and returns
        ''' False until the first paint has stored one.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIOTagInputLayoutPlan
        Private _disposedLocal As Boolean

        Public Event TagsChanged As EventHandler
        Public Event SelectedIndexChanged As EventHandler

        Public Shared Function Create(Optional tags As IEnumerable(Of String) = Nothing) As DRAVOLIOTagInput
            Dim control As New DRAVOLIOTagInput()
            ' Passing the tags through SetTags applies the same normalization, de-duplication and
            ' 64-tag cap as any later call.
            If tags IsNot Nothing Then control.SetTags(tags)
            Return control
        End Function

        Public ReadOnly Property TagCount As Integer
            Get
                Return _tags.Count
            End Get
        End Property

        Public Property Placeholder As String
            Get
                Return _placeholder
            End Get
            Set(value As String)
                ' Null or blank input falls back to "Add tags". The early return below skips
                ' layout work when the normalized text is unchanged.
                Dim text As String = NormalizePlaceholder(value)
                If String.Equals(_placeholder, text, StringComparison.Ordinal) Then Return
                _placeholder = text
                ' The placeholder width feeds MeasureTagsDip when the control is empty, so a
                ' change here can resize the control.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.Placeholder")
                InvalidateVisual()
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                ' Out-of-range values are clamped rather than rejected: with 3 tags, 10 becomes 2
                ' and -5 becomes -1.
                SetSelectedIndexInternal(value, raiseChanged:=True)
            End Set
        End Property

        Public ReadOnly Property SelectedText As String
            Get
                If _selectedIndex < 0 OrElse _selectedIndex >= _tags.Count Then Return String.Empty
                Return _tags(_selectedIndex)
            End Get
        End Property

        ''' <summary>
        ''' Replaces the whole list and discards pending input. Blank entries and case-insensitive
        ''' duplicates are skipped. The loop exits once 64 tags are held, so later items are
        ''' ignored.
        ''' </summary>
        Public Overloads Function SetTags(tags As IEnumerable(Of String)) As DRAVOLIOTagInput
            _tags.Clear()
            _pendingInput = String.Empty

            If tags IsNot Nothing Then
                For Each item As String In tags
                    Dim normalized As String = NormalizeTagText(item)
                    If normalized.Length = 0 Then Continue For
                    If ContainsTag(normalized) Then Continue For

                    _tags.Add(normalized)
                    If _tags.Count >= MAX_TAG_COUNT Then Exit For
                Next
            End If

            ' Keeps the old selection index if it is still in range; otherwise it is clamped to
            ' the new last tag. SelectedIndexChanged is not raised here, although TagsChanged is
            ' always raised.
            NormalizeSelectionAfterCollectionChange()
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.SetTags")
            RaiseTagsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Overloads Function AddTag(text As String) As DRAVOLIOTagInput
            Dim normalized As String = NormalizeTagText(text)
            ' Pending input is cleared even when the add is rejected, for example because the text
            ' is blank, a duplicate, or the list is full.
            _pendingInput = String.Empty
            TryAddTagInternal(normalized, "DRAVOLIOTagInput.AddTag")
            Return Me
        End Function

        Public Overloads Function RemoveTag(text As String) As DRAVOLIOTagInput
            Dim normalized As String = NormalizeTagText(text)
            If normalized.Length = 0 Then Return Me

            For i As Integer = 0 To _tags.Count - 1
                ' Matching here is ordinal and case-insensitive, while ContainsTag compares under
                ' the current culture. The first match found is removed.
                If String.Equals(_tags(i), normalized, StringComparison.OrdinalIgnoreCase) Then
                    Return RemoveTagAt(i)
                End If
            Next

            Return Me
        End Function

        Public Overloads Function RemoveTagAt(index As Integer) As DRAVOLIOTagInput
            If index < 0 OrElse index >= _tags.Count Then Return Me
            _tags.RemoveAt(index)
            ' Only clamps an index that now falls past the end. If the removed tag came before the
            ' selected one, the same index now points at the following tag.
            NormalizeSelectionAfterCollectionChange()
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.RemoveTagAt")
            RaiseTagsChangedSafe()
            ' Both events are raised on every successful removal, even when the selected index
            ' value stayed the same.
            RaiseSelectedIndexChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Function ClearTags() As DRAVOLIOTagInput
            ' An empty list returns before any event fires, so repeated clears raise nothing.
            If _tags.Count = 0 Then Return Me
            _tags.Clear()
            _selectedIndex = -1
            _pendingInput = String.Empty
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.ClearTags")
            RaiseTagsChangedSafe()
            RaiseSelectedIndexChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Function GetTagText(index As Integer) As String
            If index < 0 OrElse index >= _tags.Count Then Return String.Empty
            Return _tags(index)
        End Function

        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOTagInput
            SelectedIndex = index
            Return Me
        End Function

        Public Function WithPlaceholder(text As String) As DRAVOLIOTagInput
            Placeholder = text
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTagInput
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Both layout-participant queries run a full intrinsic measurement and take a
            ' different field of the result.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
            Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The plan is built for a fixed 720 DIP measuring width. The wrap limit passed below
            ' comes from the plan's preferred maximum width.
            Dim plan As DRAVOLIOTagInputLayoutPlan = DRAVOLIOTagInputLayoutPlan.CreateForMeasure(safeContext, 720.0F, intent)
            Dim layoutSize As SKSize = MeasureTagsDip(safeContext, plan, plan.PreferredMaxWidthDip)
            ' The measured width is clamped between the plan's preferred minimum and maximum. The
            ' height is clamped between the minimum height and MaxMeasuredHeightDip, so many rows
            ' cannot grow the control past that cap.
            Dim desiredWidth As Single = Math.Max(plan.PreferredMinWidthDip, Math.Min(plan.PreferredMaxWidthDip, layoutSize.Width))
            Dim desiredHeight As Single = Math.Max(plan.MinHeightDip, Math.Min(plan.MaxMeasuredHeightDip, layoutSize.Height))

            Dim desired As New SKSize(desiredWidth, desiredHeight)
            Dim minimum As New SKSize(plan.MinWidthDip, plan.MinHeightDip)
            Dim padding As New DRAVOLIOLayoutInset(plan.PaddingHorizontalDip, plan.PaddingVerticalDip, plan.PaddingHorizontalDip, plan.PaddingVerticalDip)
            ' The maximum size passed here is unbounded in width but capped at
            ' MaxMeasuredHeightDip in height. The padding inset uses the same horizontal and
            ' vertical padding the measurement loop added.
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimum,
                New SKSize(Single.PositiveInfinity, plan.MaxMeasuredHeightDip),
                intent,
                safeContext,
                True,
                True,
                padding,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Function MeasureTagsDip(context As DRAVOLIOSizeContext, plan As DRAVOLIOTagInputLayoutPlan, maxWidthDip As Single) As SKSize
            Dim layoutPlan As DRAVOLIOTagInputLayoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.CreateForMeasure(context, maxWidthDip, SizeIntent))

            ' With no tags and no pending text, the size is the placeholder width plus horizontal
            ' padding on both sides, at least MinWidthDip wide and exactly MinHeightDip tall.
            If _tags.Count = 0 AndAlso _pendingInput.Length = 0 Then
                Dim placeholderWidth As Single = MeasureTextDip(context, _placeholder)
                Return New SKSize(Math.Max(layoutPlan.MinWidthDip, placeholderWidth + layoutPlan.PaddingHorizontalDip * 2.0F), layoutPlan.MinHeightDip)
            End If

            ' The wrap limit is never narrower than MinWidthDip, even if the caller passes a
            ' smaller width.
            Dim maxWidth As Single = Math.Max(layoutPlan.MinWidthDip, maxWidthDip)
            ' Each row starts at its padding, so a row width of exactly 2×padding means the row
            ' holds no chips yet.
            Dim lineWidth As Single = layoutPlan.PaddingHorizontalDip * 2.0F
            Dim maxLineWidth As Single = lineWidth
            Dim lineCount As Integer = 1

            For Each tag As String In _tags
                ApplyMeasuredChipWidth(context, layoutPlan, tag, maxWidth, lineWidth, maxLineWidth, lineCount)
            Next
            ' The pending chip wraps like a tag, so typing can add a row and change the height.
            If _pendingInput.Length > 0 Then
                ApplyMeasuredChipWidth(context, layoutPlan, _pendingInput, maxWidth, lineWidth, maxLineWidth, lineCount)
            End If

            maxLineWidth = Math.Max(maxLineWidth, lineWidth)
            ' Worked example with vertical padding 6, tag height 24 and row gap 4: two rows give
            ' 12 + 48 + 4 = 64 DIP.
            Dim height As Single = layoutPlan.PaddingVerticalDip * 2.0F +
                                   lineCount * layoutPlan.TagHeightDip +
                                   (lineCount - 1) * layoutPlan.RowGapDip
            ' A single chip wider than the limit still takes its own row, so the row width can
            ' exceed maxWidth. The result is clamped back to maxWidth here.
            Return New SKSize(Math.Min(maxWidth, maxLineWidth), height)
        End Function

        Private Sub ApplyMeasuredChipWidth(context As DRAVOLIOSizeContext,
                                           plan As DRAVOLIOTagInputLayoutPlan,
                                           text As String,
                                           widthLimit As Single,
                                           ByRef lineWidth As Single,
                                           ByRef maxLineWidth As Single,
                                           ByRef lineCount As Integer)
            ' Adds one chip to a running row-width simulation, wrapping to a new row when the chip
            ' would not fit. The ByRef values carry the running state across calls.
            Dim chipWidth As Single = MeasureChipWidthDip(context, plan, text)
            Dim contentBaseline As Single = plan.PaddingHorizontalDip * 2.0F
            ' The first chip on a row has no leading gap. Later chips add TagGapDip before them.
            Dim gap As Single = If(lineWidth <= contentBaseline, 0.0F, plan.TagGapDip)
            Dim required As Single = lineWidth + gap + chipWidth

            ' Worked example with baseline 16, gap 6 and limit 200: a chip of 100 on an empty row
            ' gives 116 and stays on the row. A second chip of 100 needs 222 and wraps, recording
            ' 116 as a finished row and restarting at 116. An over-wide chip on an empty row never
            ' wraps.
            If required > widthLimit AndAlso lineWidth > contentBaseline Then
                maxLineWidth = Math.Max(maxLineWidth, lineWidth)
                lineCount += 1
                lineWidth = contentBaseline + chipWidth
            Else
                lineWidth = required
            End If
        End Sub

        Private Function MeasureChipWidthDip(context As DRAVOLIOSizeContext, plan As DRAVOLIOTagInputLayoutPlan, text As String) As Single
            Dim layoutPlan As DRAVOLIOTagInputLayoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.CreateForMeasure(context, 720.0F, SizeIntent))
            ' Text width is at least 1 and at most TagTextMaxWidthDip, so long tags produce chips
            ' of bounded width.
            Dim textWidth As Single = Math.Min(layoutPlan.TagTextMaxWidthDip, Math.Max(1.0F, MeasureTextDip(context, text)))
            ' The 1.0 term matches the one-DIP allowance in MeasureChipWidthPx, so measured and
            ' drawn chips wrap at the same points.
            Return Math.Max(layoutPlan.TagMinWidthDip,
                            textWidth + 1.0F + layoutPlan.TagPaddingHorizontalDip * 2.0F +
                            layoutPlan.TagRemoveGapDip + layoutPlan.TagRemoveWidthDip)
        End Function

        Private Shared Function MeasureTextDip(context As DRAVOLIOSizeContext, text As String) As Single
            Dim source As String = If(text, String.Empty)
            ' Measured in the Small text style with unbounded width and no wrapping, which is the
            ' same style DrawTag uses for chip text.
            Return DRAVOLIOLayoutTextMeasureGateway.Measure(
                context?.IntegrationContext,
                source,
                DRAVOLIOTextStyle.Small,
                Single.PositiveInfinity,
                False).Size.Width
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A null layout context falls back to the default size context that EnsureContext
            ' produces.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        ' ----------------------------------------------------------------
        '  Render
        ' ----------------------------------------------------------------

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Nothing is drawn without a canvas and context, or when the bounds are 1 px or
            ' smaller. The rectangles from the previous paint are then left as they were.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
            _contract.AssertConsumable()

            ' The plan is rebuilt from the current pixel bounds on every paint and kept, so
            ' HitsRemoveGlyph can repeat DrawTag's geometry.
            Dim plan As DRAVOLIOTagInputLayoutPlan = DRAVOLIOTagInputLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
            _lastLayoutPlan = plan
            Dim metricDpi As Single = plan.Dpi
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, metricDpi)
            Dim radius As Single = PixelSnap.SafeRadius(plan.RadiusPx)

            DrawSurface(canvas, ctx, bounds, radius, plan)

            Dim content As SKRect = plan.ResolveContentBounds(bounds)
            ' When the content area is too small, the recorded rectangles are cleared so
            ' hit-testing finds no chip that was not drawn.
            If content.IsEmpty OrElse content.Width <= 1.0F OrElse content.Height <= 1.0F Then
                _lastTagRects = Array.Empty(Of SKRect)()
                _lastPendingInputRect = New SKRect(0, 0, 0, 0)
                Return
            End If

            ' The placeholder case also clears the rectangles, so a mouse event after all tags are
            ' removed cannot hit a stale chip.
            If _tags.Count = 0 AndAlso _pendingInput.Length = 0 Then
                _lastTagRects = Array.Empty(Of SKRect)()
                _lastPendingInputRect = New SKRect(0, 0, 0, 0)
                DrawPlaceholder(canvas, ctx, content, plan)
                Return
            End If

            DrawTags(canvas, ctx, content, plan)
            ' Drawn after the tags and right-aligned in the same content rectangle. It appears
            ' only at the 64-tag cap, unless the plan sets HideCapacityHint.
            DrawCapacityHint(canvas, ctx, content, plan)
        End Sub

        Private Sub DrawSurface(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, radius As Single, plan As DRAVOLIOTagInputLayoutPlan)
            Dim accent As SKColor = ResolveAccentColor(ctx)
            ' The surface fill uses the disabled alpha when the control is disabled. The border
            ' always uses the accent color at SurfaceBorderAlpha, whether or not the control is
            ' enabled.
            Dim bg As SKColor = ResolveSurfaceColor(ctx).WithAlpha(If(Enabled, TagInputTokens.SurfaceFillAlpha, TagInputTokens.DisabledAlpha))
            Dim focusBorder As SKColor = accent.WithAlpha(TagInputTokens.SurfaceBorderAlpha)
            ' Without a plan, the stroke is at least 1 px and scales with the context DPI.
            Dim strokeWidth As Single = If(plan Is Nothing, Math.Max(1.0F, PixelSnap.SafeDpi(ctx.Dpi)), plan.FocusStrokePx)

            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = bg}
                canvas.DrawRoundRect(bounds, radius, radius, fill)
            End Using
            Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = strokeWidth, .Color = focusBorder}
                canvas.DrawRoundRect(bounds, radius, radius, stroke)
            End Using
        End Sub

        Private Sub DrawPlaceholder(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, plan As DRAVOLIOTagInputLayoutPlan)
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        _placeholder,
                                                        content,
                                                        If(plan Is Nothing, PixelSnap.SafeDpi(ctx.Dpi), plan.MetricDpi),
                                                        DRAVOLIOTextStyle.Small,
                                                        ResolveMutedTextColor(ctx).WithAlpha(If(Enabled, TagInputTokens.PlaceholderAlpha, TagInputTokens.DisabledAlpha)),
                                                        TypographyTextPrimitives.TextAlign.Left)
        End Sub

        Private Sub DrawCapacityHint(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, plan As DRAVOLIOTagInputLayoutPlan)
            ' Only shown when the list is at the cap, because the cap is the point at which
            ' commits start being rejected.
            If _tags.Count < MAX_TAG_COUNT Then Return
            If plan IsNot Nothing AndAlso plan.HideCapacityHint Then Return
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        "Maximum tags reached",
                                                        bounds,
                                                        If(plan Is Nothing, PixelSnap.SafeDpi(ctx.Dpi), plan.MetricDpi),
                                                        DRAVOLIOTextStyle.Micro,
                                                        ResolveMutedTextColor(ctx).WithAlpha(TagInputTokens.CapacityTextAlpha),
                                                        TypographyTextPrimitives.TextAlign.Right)
        End Sub

        Private Sub DrawTags(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, plan As DRAVOLIOTagInputLayoutPlan)
            Dim rects As New List(Of SKRect)()
            ' Lays chips out in rows starting from the leading edge: the right edge in RTL, the
            ' left edge otherwise. It draws each chip and records its rectangle for hit-testing.
            Dim layoutPlan As DRAVOLIOTagInputLayoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.Create(Nothing, content, SizeIntent))
            Dim metricDpi As Single = layoutPlan.Dpi
            Dim isRtl As Boolean = ResolveRightToLeft()
            _lastRenderedRtl = isRtl
            Dim edge As Single = If(isRtl, content.Right, content.Left)
            Dim x As Single = edge
            Dim y As Single = content.Top
            Dim bottom As Single = content.Bottom

            For i As Integer = 0 To _tags.Count - 1
                ' Chip width is clamped between TagMinWidthPx and TagTotalMaxWidthPx, so a chip
                ' can never be wider than the plan allows, whatever its text.
                Dim chipWidth As Single = Math.Min(layoutPlan.TagTotalMaxWidthPx,
                                                   Math.Max(layoutPlan.TagMinWidthPx, MeasureChipWidthPx(ctx, layoutPlan, _tags(i))))
                If isRtl Then
                    ' A chip moves to a new row only if it would cross the far edge and the
                    ' current row already holds a chip. This rule stops an over-wide chip from
                    ' wrapping endlessly. The RTL branch mirrors the test against content.Left.
                    If x - chipWidth < content.Left AndAlso x < content.Right Then
                        y += layoutPlan.TagHeightPx + layoutPlan.RowGapPx
                        x = content.Right
                    End If
                ElseIf x + chipWidth > content.Right AndAlso x > content.Left Then
                    y += layoutPlan.TagHeightPx + layoutPlan.RowGapPx
                    x = content.Left
                End If
                ' Allows 0.5 px of rounding slack. Painting stops at the first row that does not
                ' fit, so the tags after it are neither drawn nor hit-testable.
                If y + layoutPlan.TagHeightPx > bottom + 0.5F Then Exit For

                Dim tagRect As SKRect
                If isRtl Then
                    tagRect = New SKRect(x - chipWidth, y, x, y + layoutPlan.TagHeightPx)
                    ' x advances past the chip plus TagGapPx, leftward in RTL and rightward
                    ' otherwise, ready for the next chip.
                    x = tagRect.Left - layoutPlan.TagGapPx
                Else
                    tagRect = New SKRect(x, y, x + chipWidth, y + layoutPlan.TagHeightPx)
                    x = tagRect.Right + layoutPlan.TagGapPx
                End If
                DrawTag(canvas, ctx, tagRect, _tags(i), i, layoutPlan, isRtl)
                rects.Add(tagRect)
            Next

            ' The pending chip follows the same wrap rule. It is drawn only if its row fits, and
            ' it is not added to rects, so clicking it selects nothing.
            _lastPendingInputRect = New SKRect(0, 0, 0, 0)
            If _pendingInput.Length > 0 Then
                Dim pendingWidth As Single = Math.Min(layoutPlan.TagTotalMaxWidthPx,
                                                      Math.Max(layoutPlan.TagMinWidthPx, MeasureChipWidthPx(ctx, layoutPlan, _pendingInput)))
                If isRtl Then
                    If x - pendingWidth < content.Left AndAlso x < content.Right Then
                        y += layoutPlan.TagHeightPx + layoutPlan.RowGapPx
                        x = content.Right
                    End If
                ElseIf x + pendingWidth > content.Right AndAlso x > content.Left Then
                    y += layoutPlan.TagHeightPx + layoutPlan.RowGapPx
                    x = content.Left
                End If
                If y + layoutPlan.TagHeightPx <= bottom + 0.5F Then
                    Dim pendingRect As SKRect
                    If isRtl Then
                        pendingRect = New SKRect(x - pendingWidth, y, x, y + layoutPlan.TagHeightPx)
                    Else
                        pendingRect = New SKRect(x, y, x + pendingWidth, y + layoutPlan.TagHeightPx)
                    End If
                    _lastPendingInputRect = pendingRect
                    DrawPendingInputChip(canvas, ctx, pendingRect, layoutPlan, isRtl)
                End If
            End If

            ' Replacing the array after the loop means hit-testing always sees the complete set of
            ' rectangles from this paint.
            _lastTagRects = rects.ToArray()
        End Sub

        Private Function MeasureChipWidthPx(ctx As JalriRexContext, plan As DRAVOLIOTagInputLayoutPlan, text As String) As Single
            Dim layoutPlan As DRAVOLIOTagInputLayoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.Create(ctx, SKRect.Empty, SizeIntent))
            ' The measured text width is clamped to at least 1 px and at most TagTextMaxWidthPx
            ' before padding, the remove-glyph gap and the remove-glyph width are added.
            Dim textWidth As Single = MeasureTextWidthPx(ctx, text)
            textWidth = Math.Min(layoutPlan.TagTextMaxWidthPx, Math.Max(1.0F, textWidth))
            ' One DIP beyond the text: DrawTag snaps the chip's edges to that grid, which can take
            ' up to that much from the text's room.
            Return Math.Max(layoutPlan.TagMinWidthPx,
                            textWidth + layoutPlan.Dpi + layoutPlan.TagPaddingHorizontalPx * 2.0F +
                            layoutPlan.TagRemoveGapPx + layoutPlan.TagRemoveWidthPx)
        End Function

        Private Sub DrawTag(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, text As String, index As Integer, plan As DRAVOLIOTagInputLayoutPlan, isRtl As Boolean)
            Dim layoutPlan As DRAVOLIOTagInputLayoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.Create(ctx, bounds, SizeIntent))
            Dim metricDpi As Single = layoutPlan.Dpi
            ' Chip edges are snapped to the pixel grid at the plan DPI. HitsRemoveGlyph performs
            ' the same snap, so its rectangle lines up with the drawn glyph.
            Dim tagBounds As SKRect = PixelSnap.SnapRect(bounds, metricDpi)
            Dim selected As Boolean = index = _selectedIndex
            Dim hovered As Boolean = index = _hoverIndex
            Dim pressed As Boolean = index = _pressedIndex
            Dim fillAlpha As Byte = TagInputTokens.TagFillAlpha
            ' Visual priority is pressed, then hovered, then selected. A selected chip under the
            ' pointer therefore shows the hover alpha.
            If pressed Then
                fillAlpha = TagInputTokens.TagPressedAlpha
            ElseIf hovered Then
                fillAlpha = TagInputTokens.TagHoverAlpha
            ElseIf selected Then
                fillAlpha = TagInputTokens.TagSelectedAlpha
            End If

            Dim radius As Single = PixelSnap.SafeRadius(layoutPlan.TagRadiusPx)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                fill.Color = ResolveAccentColor(ctx).WithAlpha(If(Enabled, fillAlpha, TagInputTokens.DisabledAlpha))
                canvas.DrawRoundRect(tagBounds, radius, radius, fill)
            End Using

            Dim removeWidth As Single = layoutPlan.TagRemoveWidthPx
            Dim removeGap As Single = layoutPlan.TagRemoveGapPx
            Dim contentRect As SKRect
            Dim removeRect As SKRect
            ' In RTL the remove glyph sits at the chip's left edge, inset by the horizontal
            ' padding, and the text fills the space to its right. Otherwise the glyph sits at the
            ' right edge. HitsRemoveGlyph mirrors this exact geometry.
            If isRtl Then
                removeRect = New SKRect(tagBounds.Left + layoutPlan.TagPaddingHorizontalPx,
                                        tagBounds.Top,
                                        tagBounds.Left + layoutPlan.TagPaddingHorizontalPx + removeWidth,
                                        tagBounds.Bottom)
                contentRect = New SKRect(removeRect.Right + removeGap,
                                         tagBounds.Top,
                                         tagBounds.Right - layoutPlan.TagPaddingHorizontalPx,
                                         tagBounds.Bottom)
            Else
                removeRect = New SKRect(tagBounds.Right - layoutPlan.TagPaddingHorizontalPx - removeWidth,
                                        tagBounds.Top,
                                        tagBounds.Right - layoutPlan.TagPaddingHorizontalPx,
                                        tagBounds.Bottom)
                contentRect = New SKRect(tagBounds.Left + layoutPlan.TagPaddingHorizontalPx,
                                         tagBounds.Top,
                                         removeRect.Left - removeGap,
                                         tagBounds.Bottom)
            End If

            ' Chip text is always left-aligned within its rectangle, even in RTL. It is also
            ' clipped to the rectangle left beside the glyph.
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        text,
                                                        contentRect,
                                                        layoutPlan.MetricDpi,
                                                        DRAVOLIOTextStyle.Small,
                                                        ResolvePrimaryTextColor(ctx).WithAlpha(If(Enabled, TagInputTokens.TextAlpha, TagInputTokens.DisabledAlpha)),
                                                        TypographyTextPrimitives.TextAlign.Left)
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        REMOVE_GLYPH,
                                                        removeRect,
                                                        layoutPlan.MetricDpi,
                                                        DRAVOLIOTextStyle.Small,
                                                        ResolvePrimaryTextColor(ctx).WithAlpha(If(Enabled, TagInputTokens.RemoveAlpha, TagInputTokens.DisabledAlpha)),
                                                        TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Sub DrawPendingInputChip(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, plan As DRAVOLIOTagInputLayoutPlan, isRtl As Boolean)
            Dim layoutPlan As DRAVOLIOTagInputLayoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.Create(ctx, bounds, SizeIntent))
            Dim metricDpi As Single = layoutPlan.Dpi
            Dim pendingBounds As SKRect = PixelSnap.SnapRect(bounds, metricDpi)
            Dim radius As Single = PixelSnap.SafeRadius(layoutPlan.TagRadiusPx)

            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                fill.Color = ResolveAccentColor(ctx).WithAlpha(If(Enabled, TagInputTokens.PendingTagAlpha, TagInputTokens.DisabledAlpha))
                canvas.DrawRoundRect(pendingBounds, radius, radius, fill)
            End Using

            ' The pending chip has no remove glyph, so its text uses the whole width between the
            ' paddings and aligns to the reading direction.
            Dim textRect As New SKRect(pendingBounds.Left + layoutPlan.TagPaddingHorizontalPx,
                                       pendingBounds.Top,
                                       pendingBounds.Right - layoutPlan.TagPaddingHorizontalPx,
                                       pendingBounds.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        _pendingInput,
                                                        textRect,
                                                        layoutPlan.MetricDpi,
                                                        DRAVOLIOTextStyle.Small,
                                                        ResolvePrimaryTextColor(ctx).WithAlpha(If(Enabled, TagInputTokens.PendingTextAlpha, TagInputTokens.DisabledAlpha)),
                                                        If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
        End Sub

        ' ----------------------------------------------------------------
        '  Input
        ' ----------------------------------------------------------------

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            ' Hover is recomputed against the last painted rectangles. A repaint is requested only
            ' when the hovered index actually changes.
            Dim [next] As Integer = HitIndex(ptPx)
            If [next] <> _hoverIndex Then
                _hoverIndex = [next]
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the left button is handled. Any other button returns False, so the event is not
            ' consumed.
            If button <> CInt(MouseButtons.Left) Then Return False
            RequestFocus()
            Dim idx As Integer = HitIndex(ptPx)
            ' -1 is recorded when the press misses every chip. OnMouseUp then does nothing except
            ' repaint.
            _pressedIndex = idx
            _hoverIndex = idx
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            ' The pressed index is cleared before hit-testing, so the chip is redrawn without the
            ' pressed alpha whatever the release does.
            Dim pressed As Integer = _pressedIndex
            _pressedIndex = -1

            Dim released As Integer = HitIndex(ptPx)
            ' Selection or removal happens only when the press and the release land on the same
            ' chip. Dragging off the chip cancels the action.
            If pressed >= 0 AndAlso pressed = released Then
                ' Releasing on the drawn remove glyph removes that tag instead of selecting it.
                If Enabled AndAlso HitsRemoveGlyph(released, ptPx) Then
                    RemoveTagAt(released)
                    Return True
                End If
                SetSelectedIndexInternal(released, raiseChanged:=True)
                InvalidateVisual()
                Return True
            End If

            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            If _hoverIndex <> -1 OrElse _pressedIndex <> -1 Then
                ResetPointerState()
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' A disabled control consumes no keys. Keys that do nothing fall through to return
            ' False, so Enter or Tab with empty pending text passes on to the host.
            If Not Enabled Then Return False
            Select Case keyCode
                Case Keys.Enter, Keys.Tab
                    If CommitPendingInput() Then Return True
                Case Keys.Escape
                    If ClearPendingInput() Then Return True
                Case Keys.Left
                    ' Arrow directions follow the last rendered direction: in RTL, Left moves
                    ' toward higher indices.
                    MoveSelection(If(_lastRenderedRtl, 1, -1))
                    Return True
                Case Keys.Right
                    MoveSelection(If(_lastRenderedRtl, -1, 1))
                    Return True
                Case Keys.Home
                    ' With no tags, NormalizeIndex turns 0 into -1, and likewise Count-1 for End,
                    ' so these keys leave the selection unset.
                    SetSelectedIndexInternal(0, raiseChanged:=True)
                    Return True
                Case Keys.End
                    SetSelectedIndexInternal(_tags.Count - 1, raiseChanged:=True)
                    Return True
                Case Keys.Delete, Keys.Back
                    ' Delete and Backspace first remove the last pending character. A selected tag
                    ' is removed only when there is no pending text.
                    If RemovePendingInputCharacter() Then Return True
                    If _selectedIndex >= 0 Then
                        RemoveTagAt(_selectedIndex)
                        Return True
                    End If
            End Select
            Return False
        End Function

        Protected Overrides Function OnTextInput(ctx As JalriRexContext, text As String) As Boolean
            If Not Enabled Then Return False
            ' Focus is requested before applying the text, so typed characters take the control's
            ' keyboard focus.
            If String.IsNullOrEmpty(text) Then Return False
            RequestFocus()
            Return ApplyPendingTextInput(text)
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, True)
        End Function

        Private Function ApplyPendingTextInput(text As String) As Boolean
            Dim changed As Boolean = False
            ' Processes each character in turn, so pasted text such as "a,b" commits the tag "a"
            ' and leaves "b" pending.
            For Each ch As Char In If(text, String.Empty)
                If IsCommitCharacter(ch) Then
                    ' CommitPendingInput is called before the OrElse test, so a true value of
                    ' changed cannot short-circuit away the commit.
                    changed = CommitPendingInput() OrElse changed
                Else
                    ' Control characters other than commit characters are dropped rather than
                    ' added to the pending text.
                    If Char.IsControl(ch) Then Continue For
                    Dim nextInput As String = NormalizePendingInput(_pendingInput & ch.ToString())
                    ' When the pending text is already 96 characters, NormalizePendingInput
                    ' truncates the added character away. The text is then unchanged and no layout
                    ' refresh is requested.
                    If Not String.Equals(_pendingInput, nextInput, StringComparison.Ordinal) Then
                        _pendingInput = nextInput
                        changed = True
                    End If
                End If
            Next
            If changed Then
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.PendingInput")
                InvalidateVisual()
            End If
            Return changed
        End Function

        Private Function CommitPendingInput() As Boolean
            Dim normalized As String = NormalizeTagText(_pendingInput)
            ' Returns False for blank or whitespace-only pending text, leaving that text in place.
            If normalized.Length = 0 Then Return False
            _pendingInput = String.Empty
            ' If the add is rejected as a duplicate or because the list is full, the pending text
            ' is still cleared. The layout is refreshed here because TryAddTagInternal did not
            ' refresh it.
            If Not TryAddTagInternal(normalized, "DRAVOLIOTagInput.CommitPendingInput") Then
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.CommitPendingInput")
                InvalidateVisual()
            End If
            ' Returns True whenever non-blank text was consumed, even if no tag was added, so
            ' OnKeyDown treats the Enter or Tab as handled.
            Return True
        End Function

        Private Function ClearPendingInput() As Boolean
            If _pendingInput.Length = 0 Then Return False
            _pendingInput = String.Empty
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.ClearPendingInput")
            InvalidateVisual()
            Return True
        End Function

        Private Function RemovePendingInputCharacter() As Boolean
            If _pendingInput.Length = 0 Then Return False
            ' Removes the last UTF-16 char of the pending text.
            _pendingInput = _pendingInput.Substring(0, _pendingInput.Length - 1)
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.PendingBackspace")
            InvalidateVisual()
            Return True
        End Function

        Private Shared Function IsCommitCharacter(ch As Char) As Boolean
            ' The commit characters are CR, LF, Tab, comma and semicolon.
            Return ch = vbCr OrElse ch = vbLf OrElse ch = vbTab OrElse ",;".IndexOf(ch) >= 0
        End Function

        Private Shared Function NormalizePendingInput(value As String) As String
            Dim normalized As String = If(value, String.Empty).Replace(vbCr, String.Empty).Replace(vbLf, String.Empty)
            ' Pending text is not trimmed here. Trimming happens only on commit, in
            ' NormalizeTagText.
            If normalized.Length > MAX_TAG_TEXT_LENGTH Then normalized = normalized.Substring(0, MAX_TAG_TEXT_LENGTH)
            Return normalized
        End Function

        Private Function TryAddTagInternal(normalized As String, layoutReason As String) As Boolean
            ' Normalizing again lets callers pass raw or already-normalized text. The rejection
            ' order is blank, then full list, then duplicate.
            normalized = NormalizeTagText(normalized)
            If normalized.Length = 0 Then Return False
            If _tags.Count >= MAX_TAG_COUNT Then Return False
            If ContainsTag(normalized) Then Return False
            _tags.Add(normalized)
            ' A newly added tag always becomes the selection, and both change events fire.
            _selectedIndex = _tags.Count - 1
            RequestSizeLayoutRefreshForSizeAffectingChange(layoutReason)
            RaiseTagsChangedSafe()
            RaiseSelectedIndexChangedSafe()
            InvalidateVisual()
            Return True
        End Function

        Private Function ContainsTag(text As String) As Boolean
            For Each item As String In _tags
                ' Duplicates are judged case-insensitively in the current culture, so "Tag" and
                ' "tag" cannot both be stored.
                If String.Equals(item, text, StringComparison.CurrentCultureIgnoreCase) Then Return True
            Next
            Return False
        End Function

        Private Shared Function NormalizeTagText(value As String) As String
            ' Null becomes empty, then the text is trimmed and cut to 96 characters. Because the
            ' cut comes after the trim, a truncated tag can end in whitespace.
            Dim normalized As String = If(value, String.Empty).Trim()
            If normalized.Length > MAX_TAG_TEXT_LENGTH Then normalized = normalized.Substring(0, MAX_TAG_TEXT_LENGTH)
            Return normalized
        End Function

        Private Shared Function NormalizePlaceholder(value As String) As String
            Dim normalized As String = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then Return "Add tags"
            If normalized.Length > MAX_TAG_TEXT_LENGTH Then normalized = normalized.Substring(0, MAX_TAG_TEXT_LENGTH)
            Return normalized
        End Function

        Private Sub MoveSelection(delta As Integer)
            ' With no tags the call does nothing. With no selection, a positive delta lands on
            ' index 0 and a negative delta lands on the last tag: with 3 tags, -1 gives 3 - 1 = 2.
            If _tags.Count <= 0 Then Return
            Dim current As Integer = If(_selectedIndex < 0,
                                        If(delta >= 0, -1, _tags.Count),
                                        _selectedIndex)
            Dim value As Integer = current + delta
            ' The result is clamped at both ends rather than wrapping around, so moving past the
            ' last tag keeps it selected.
            If value < 0 Then value = 0
            If value >= _tags.Count Then value = _tags.Count - 1
            SetSelectedIndexInternal(value, raiseChanged:=True)
        End Sub

        Private Sub SetSelectedIndexInternal(value As Integer, raiseChanged As Boolean)
            Dim normalized As Integer = NormalizeIndex(value)
            ' No event fires and no repaint is requested when the clamped value equals the current
            ' selection.
            If _selectedIndex = normalized Then Return
            _selectedIndex = normalized
            If raiseChanged Then RaiseSelectedIndexChangedSafe()
            InvalidateVisual()
        End Sub

        Private Function NormalizeIndex(value As Integer) As Integer
            If _tags.Count <= 0 Then Return -1
            ' Any negative value clears the selection, whereas a value that is too large clamps to
            ' the last tag.
            If value < 0 Then Return -1
            If value >= _tags.Count Then Return _tags.Count - 1
            Return value
        End Function

        Private Sub NormalizeSelectionAfterCollectionChange()
            If _tags.Count <= 0 Then
                _selectedIndex = -1
                Return
            End If
            If _selectedIndex >= _tags.Count Then _selectedIndex = _tags.Count - 1
        End Sub

        Private Sub ResetPointerState()
            _hoverIndex = -1
            _pressedIndex = -1
        End Sub

        Private Function HitIndex(ptPx As SKPoint) As Integer
            ' Walks rectangles in tag order and returns the first one that contains the point.
            ' Chip rectangles do not overlap because gaps separate them, so at most one matches.
            If _lastTagRects Is Nothing Then Return -1
            For i As Integer = 0 To _lastTagRects.Length - 1
                If _lastTagRects(i).Contains(ptPx.X, ptPx.Y) Then Return i
            Next
            Return -1
        End Function

        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        ''' <summary>
        ''' True when the point lies on the remove glyph of the chip at index, as placed by DrawTag
        ''' in the last paint.
        ''' </summary>
        Private Function HitsRemoveGlyph(index As Integer, ptPx As SKPoint) As Boolean
            ' Returns False until a paint has stored a plan, and for indices of chips that were
            ' not drawn.
            If _lastLayoutPlan Is Nothing OrElse _lastTagRects Is Nothing Then Return False
            If index < 0 OrElse index >= _lastTagRects.Length Then Return False
            ' Repeats DrawTag's pixel snap and padding arithmetic, using the stored plan and
            ' direction. Any change to chip layout in DrawTag must be made here too.
            Dim tagBounds As SKRect = PixelSnap.SnapRect(_lastTagRects(index), _lastLayoutPlan.Dpi)
            Dim pad As Single = _lastLayoutPlan.TagPaddingHorizontalPx
            Dim removeWidth As Single = _lastLayoutPlan.TagRemoveWidthPx
            Dim removeRect As SKRect
            If _lastRenderedRtl Then
                removeRect = New SKRect(tagBounds.Left + pad, tagBounds.Top, tagBounds.Left + pad + removeWidth, tagBounds.Bottom)
            Else
                removeRect = New SKRect(tagBounds.Right - pad - removeWidth, tagBounds.Top, tagBounds.Right - pad, tagBounds.Bottom)
            End If
            Return removeRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Private Sub RaiseTagsChangedSafe()
            Try
                ' Handler exceptions are passed to DRAVOLIOExceptionSilencer.SwallowInputBoundary,
                ' which is called instead of rethrowing. Callers raise this event after the list
                ' has changed, so the input path goes on to repaint.
                RaiseEvent TagsChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTagInput.TagsChanged", "RaiseTagsChangedSafe")
            End Try
        End Sub

        Private Sub RaiseSelectedIndexChangedSafe()
            Try
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTagInput.SelectedIndexChanged", "RaiseSelectedIndexChangedSafe")
            End Try
        End Sub

        Private Function MeasureTextWidthPx(ctx As JalriRexContext, text As String) As Single
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
                ' Without typography services, the width is estimated at 7 px per character, with
                ' a minimum of 1.
                Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)
            End If
            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTextStyle.Small, ResolvePrimaryTextColor(ctx))
            If paint Is Nothing Then Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)
            ' Measures shaped text with the same Small-style paint used for drawing chip text.
            Return Math.Max(1.0F, TextRendering.DRAVOLIOShapedText.MeasureWidth(If(text, String.Empty), paint))
        End Function

        Private Shared Function ResolveSurfaceColor(ctx As JalriRexContext) As SKColor
            ' Each color resolver falls back to a fixed color when the context or its theme is
            ' missing, so painting works without a theme.
            If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then Return ctx.SurfaceTheme.SurfaceMid
            Return New SKColor(255, 255, 255)
        End Function

        Private Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText
            Return Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.MutedText
            Return SKColors.Gray
        End Function

        Private Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            ' The accent color is the brand primary when a brand theme is present, then the
            ' semantic info color, and finally a fixed blue.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return SKColors.DodgerBlue
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Repeated Dispose calls return early, so the base class is disposed only once.
            If _disposedLocal Then Return
            _disposedLocal = True
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
