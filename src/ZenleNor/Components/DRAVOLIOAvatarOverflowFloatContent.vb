' Draws and drives a scrollable popup list of avatar rows hosted by a float session. RenderFloat
' paints the rounded surface, a header with a "People" label and the item count, then a clipped
' window of rows starting at _scrollOffset, and stores the snapped rows area that the input
' handlers later hit-test against. Pointer, wheel and keyboard handlers change hover, pressed and
' scroll state and ask the session to repaint. A completed click, or Enter or Space, passes the
' item's SourceIndex to the callback and then closes the session. Pointer positions only map to
' rows after at least one render has filled _rowsAreaPx.
Option Strict On
Option Explicit On

Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.General
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp
Imports System.Globalization
Imports System.Windows.Forms

Namespace ZenleNor.Components

    ''' <summary>
    ''' Implements content lifecycle, input policy, rendering and routed input; the session calls
    ''' AttachSession first, then RenderFloat and the input methods, and DetachSession at the end.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAvatarOverflowFloatContent
        Implements IMASFloatContent, IMASFloatInputPolicy, IMASFloatRenderableContent, IMASFloatRoutedInputContent

        ''' <summary>
        ''' A private copy of the caller's items with null entries removed; hover, pressed and
        ''' scroll values index this list, while only each item's SourceIndex is reported to the
        ''' callback.
        ''' </summary>
        Private ReadOnly _items As List(Of DRAVOLIOAvatarOverflowItem)
        ''' <summary>
        ''' May be Nothing; InvokeItem checks it before calling, and the popup still closes.
        ''' </summary>
        Private ReadOnly _onItemInvoked As Action(Of Integer)

        ''' <summary>
        ''' Set by AttachSession and cleared by DetachSession; while it is Nothing, Close and
        ''' RequestInvalidate return without doing anything.
        ''' </summary>
        Private _session As IMASFloatSession
        ''' <summary>
        ''' Snapped popup bounds from the last successful render; RenderFloat leaves it untouched
        ''' when its guard returns early.
        ''' </summary>
        Private _boundsPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Snapped rectangle holding the visible rows, written by DrawRows and read by HitRow,
        ''' PointerWheelFloat, ResolveDpiFromBounds and DrawScrollHint; before the first render it
        ''' is empty, so no point falls inside it and no row is hit.
        ''' </summary>
        Private _rowsAreaPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Index in _items of the first visible row; the wheel and EnsureHoverVisible only change
        ''' it through NormalizeScrollOffset.
        ''' </summary>
        Private _scrollOffset As Integer
        ''' <summary>
        ''' Index in _items, not a visible position, with -1 meaning no row; keyboard navigation
        ''' also moves it, so it doubles as the focus row for Enter and Space.
        ''' </summary>
        Private _hoverRow As Integer = -1
        ''' <summary>
        ''' Row under a left press that has not been released yet, or -1; PointerUpFloat compares it
        ''' with the release row to decide whether a click happened.
        ''' </summary>
        Private _pressedRow As Integer = -1

        ''' <summary>
        ''' A Nothing sequence gives an empty list, and every row operation then does nothing.
        ''' </summary>
        Friend Sub New(
            items As IEnumerable(Of DRAVOLIOAvatarOverflowItem),
            onItemInvoked As Action(Of Integer))

            _items = New List(Of DRAVOLIOAvatarOverflowItem)()
            If items IsNot Nothing Then
                For Each item As DRAVOLIOAvatarOverflowItem In items
                    If item IsNot Nothing Then _items.Add(item)
                Next
            End If

            _onItemInvoked = onItemInvoked
        End Sub

        ''' <summary>
        ''' A fixed identifier string; it is not tied to any of the implemented interfaces.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return "DRAVOLIO.AvatarGroup.Overflow"
            End Get
        End Property

        ''' <summary>
        ''' Together these six values accept pointer and keyboard input but not text, and make
        ''' outside clicks and Escape close the popup, with outside clicks swallowed.
        ''' </summary>
        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return True
            End Get
        End Property

        Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            _session = session
        End Sub

        ''' <summary>
        ''' Hover and pressed state are cleared so a re-attached popup starts with no highlighted
        ''' row; the scroll offset is kept.
        ''' </summary>
        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            _session = Nothing
            _hoverRow = -1
            _pressedRow = -1
        End Sub

        Public Sub RenderFloat(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
            ' Bounds of one pixel or less in either dimension skip all drawing and keep the stored
            ' bounds and rows area from the previous render.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse boundsPx.Width <= 1F OrElse boundsPx.Height <= 1F Then Return

            ' dpi multiplies every Dip token below, so it acts as a scale factor from design units
            ' to pixels.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            _boundsPx = PixelSnap.SnapRect(boundsPx, dpi)
            Dim radius As Single = AvatarTokens.OverflowPopupRadiusDip * dpi

            ' The surface is drawn first so the header and rows paint over it; DrawRows must run
            ' on each render because it refreshes _rowsAreaPx for input.
            DrawSurface(canvas, ctx, _boundsPx, radius, dpi)
            DrawHeader(canvas, ctx, _boundsPx, dpi)
            DrawRows(canvas, ctx, _boundsPx, dpi)
        End Sub

        ''' <summary>
        ''' Fills and then strokes the same rounded rectangle; the stroke is never thinner than one
        ''' pixel, so a token of 0.5 at scale 1.0 still gives a 1 px ring.
        ''' </summary>
        Private Sub DrawSurface(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, radius As Single, dpi As Single)
            Dim surface As SKColor = DRAVOLIOAvatarIdentityPolicy.ResolveSurfaceColor(ctx)

            Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = surface.WithAlpha(AvatarTokens.OverflowPopupSurfaceAlpha)}
                canvas.DrawRoundRect(bounds, radius, radius, fill)
            End Using

            Using ring As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, AvatarTokens.OverflowPopupStrokeDip * dpi),
                    .Color = DRAVOLIOAvatarIdentityPolicy.ResolveRingColor(ctx).WithAlpha(AvatarTokens.OverflowPopupStrokeAlpha)}
                canvas.DrawRoundRect(bounds, radius, radius, ring)
            End Using
        End Sub

        ''' <summary>
        ''' The header strip sits inside the popup padding and is shared by the label and the count,
        ''' which take opposite alignments so they land at opposite ends; right-to-left swaps the
        ''' two ends.
        ''' </summary>
        Private Sub DrawHeader(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            Dim padding As Single = AvatarTokens.OverflowPopupPaddingDip * dpi
            Dim headerHeight As Single = AvatarTokens.OverflowPopupHeaderHeightDip * dpi
            Dim headerBounds As New SKRect(bounds.Left + padding, bounds.Top + padding, bounds.Right - padding, bounds.Top + padding + headerHeight)
            Dim rtl As Boolean = ResolveRightToLeft()

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                "People",
                headerBounds,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                DRAVOLIOAvatarIdentityPolicy.ResolveTextColor(ctx).WithAlpha(AvatarTokens.TextAlpha),
                If(rtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            ' Invariant culture keeps the count in plain digits whatever the current culture is.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _items.Count.ToString(CultureInfo.InvariantCulture),
                headerBounds,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                DRAVOLIOAvatarIdentityPolicy.ResolveMutedColor(ctx).WithAlpha(AvatarTokens.MutedTextAlpha),
                If(rtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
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
        ''' The rows area starts below padding, header and gap, and is exactly visibleRows rows
        ''' high; for example, with padding 8, header 20, gap 4 and row 40 at scale 1.5, it starts
        ''' 48 px below the top and is 240 px high for 4 visible rows.
        ''' </summary>
        Private Sub DrawRows(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            Dim padding As Single = AvatarTokens.OverflowPopupPaddingDip * dpi
            Dim headerHeight As Single = AvatarTokens.OverflowPopupHeaderHeightDip * dpi
            Dim rowHeight As Single = AvatarTokens.OverflowPopupRowHeightDip * dpi
            Dim visibleRows As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.ResolveVisibleRows(_items.Count)
            ' Snapping the stored area makes hit-testing and drawing use the same rectangle.
            _rowsAreaPx = PixelSnap.SnapRect(New SKRect(
                bounds.Left + padding,
                bounds.Top + padding + headerHeight + (AvatarTokens.OverflowPopupHeaderGapDip * dpi),
                bounds.Right - padding,
                bounds.Top + padding + headerHeight + (AvatarTokens.OverflowPopupHeaderGapDip * dpi) + (visibleRows * rowHeight)), dpi)

            ' The clip keeps rows inside the rows area; the canvas is restored before the scroll
            ' hint so the thumb, which sits outside the rows area, is not clipped away.
            Dim saveCount As Integer = canvas.Save()
            canvas.ClipRect(_rowsAreaPx, SKClipOperation.Intersect, True)

            For i As Integer = 0 To visibleRows - 1
                ' Visible position i shows item _scrollOffset + i; with 5 items, offset 3 and 4
                ' visible rows, only items 3 and 4 are drawn before the loop exits.
                Dim sourceRow As Integer = _scrollOffset + i
                If sourceRow < 0 OrElse sourceRow >= _items.Count Then Exit For
                Dim rowBounds As New SKRect(
                    _rowsAreaPx.Left,
                    _rowsAreaPx.Top + (i * rowHeight),
                    _rowsAreaPx.Right,
                    _rowsAreaPx.Top + ((i + 1) * rowHeight))
                DrawRow(canvas, ctx, rowBounds, dpi, sourceRow)
            Next

            canvas.RestoreToCount(saveCount)

            ' The thumb is drawn only when the policy reports that the list can scroll at all.
            If DRAVOLIOAvatarOverflowPopoverPolicy.ResolveMaxScrollOffset(_items.Count) > 0 Then
                DrawScrollHint(canvas, ctx, bounds, dpi)
            End If
        End Sub

        ''' <summary>
        ''' Paints an optional highlight, the mini avatar, and two text lines, with the avatar on
        ''' the leading side for the current reading direction.
        ''' </summary>
        Private Sub DrawRow(canvas As SKCanvas, ctx As JalriRexContext, row As SKRect, dpi As Single, sourceRow As Integer)
            If sourceRow < 0 OrElse sourceRow >= _items.Count Then Return

            Dim item As DRAVOLIOAvatarOverflowItem = _items(sourceRow)
            Dim radius As Single = AvatarTokens.OverflowPopupRowRadiusDip * dpi
            Dim pressed As Boolean = sourceRow = _pressedRow
            Dim hover As Boolean = sourceRow = _hoverRow

            If pressed OrElse hover Then
                ' Pressed wins over hover when both flags point at the same row.
                Dim alpha As Byte = If(pressed, AvatarTokens.PressedAlpha, AvatarTokens.HoverAlpha)
                Using rowFill As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Fill,
                        .Color = DRAVOLIOAvatarIdentityPolicy.ResolveAccentColor(ctx).WithAlpha(alpha)}
                    canvas.DrawRoundRect(PixelSnap.SnapRect(row, dpi), radius, radius, rowFill)
                End Using
            End If

            Dim rtl As Boolean = ResolveRightToLeft()
            Dim avatarSize As Single = AvatarTokens.OverflowPopupAvatarSizeDip * dpi
            ' In right-to-left the avatar is placed against the right edge, otherwise against the
            ' left, inset by the row padding in both cases.
            Dim avatarLeft As Single = If(rtl, row.Right - (AvatarTokens.OverflowPopupRowPaddingDip * dpi) - avatarSize, row.Left + (AvatarTokens.OverflowPopupRowPaddingDip * dpi))
            Dim avatarTop As Single = row.MidY - (avatarSize / 2.0F)
            Dim avatarBounds As New SKRect(avatarLeft, avatarTop, avatarLeft + avatarSize, avatarTop + avatarSize)
            DrawMiniAvatar(canvas, ctx, avatarBounds, dpi, item)

            ' The text column takes the space on the far side of the avatar, separated by the text
            ' gap and ending at the row padding.
            Dim textLeft As Single = If(rtl, row.Left + (AvatarTokens.OverflowPopupRowPaddingDip * dpi), avatarBounds.Right + (AvatarTokens.OverflowPopupTextGapDip * dpi))
            Dim textRight As Single = If(rtl, avatarBounds.Left - (AvatarTokens.OverflowPopupTextGapDip * dpi), row.Right - (AvatarTokens.OverflowPopupRowPaddingDip * dpi))
            ' The title takes the upper half and the detail the lower half of the row; the two
            ' boxes overlap by 2 design units around the row's vertical middle.
            Dim titleBounds As New SKRect(textLeft, row.Top + (4.0F * dpi), textRight, row.MidY + (1.0F * dpi))
            Dim detailBounds As New SKRect(textLeft, row.MidY - (1.0F * dpi), textRight, row.Bottom - (3.0F * dpi))

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                If(String.IsNullOrWhiteSpace(item.DisplayName), item.Initials, item.DisplayName),
                titleBounds,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                DRAVOLIOAvatarIdentityPolicy.ResolveTextColor(ctx).WithAlpha(AvatarTokens.TextAlpha),
                If(rtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                ResolveDetailText(item),
                detailBounds,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                DRAVOLIOAvatarIdentityPolicy.ResolveMutedColor(ctx).WithAlpha(AvatarTokens.MutedTextAlpha),
                If(rtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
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
        ''' Builds the avatar from the item's accent color: a vertical gradient from a mix 28%
        ''' toward white at the top to 18% toward black at the bottom, a ring at least 1 px wide,
        ''' centered initials, and an optional presence dot.
        ''' </summary>
        Private Sub DrawMiniAvatar(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single, item As DRAVOLIOAvatarOverflowItem)
            Dim avatarBounds As SKRect = PixelSnap.SnapRect(bounds, dpi)
            Dim gradientStart As SKColor = ColorMath.Mix(item.AccentColor, SKColors.White, 0.28F).WithAlpha(AvatarTokens.FillTopAlpha)
            Dim gradientEnd As SKColor = ColorMath.Mix(item.AccentColor, SKColors.Black, 0.18F).WithAlpha(AvatarTokens.FillBottomAlpha)

            Using gradient As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(avatarBounds.Left, avatarBounds.Top),
                    New SKPoint(avatarBounds.Left, avatarBounds.Bottom),
                    New SKColor() {gradientStart, gradientEnd},
                    Nothing,
                    SKShaderTileMode.Clamp)

                Using fill As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = gradient}
                    canvas.DrawOval(avatarBounds, fill)
                End Using
            End Using

            Using ring As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, 1.5F * dpi),
                    .Color = DRAVOLIOAvatarIdentityPolicy.ResolveRingColor(ctx).WithAlpha(AvatarTokens.RingAlpha)}
                canvas.DrawOval(avatarBounds, ring)
            End Using

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                item.Initials,
                avatarBounds,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                DRAVOLIOAvatarIdentityPolicy.ResolveTextColor(ctx).WithAlpha(AvatarTokens.TextAlpha),
                TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            If item.ShowPresence Then
                ' The dot is at least 6 design units or 28% of the avatar width, whichever is
                ' larger; a 32 px avatar at scale 1.0 gives max(6, 8.96) = 8.96 px.
                Dim presenceSize As Single = Math.Max(6.0F * dpi, avatarBounds.Width * 0.28F)
                ' Placing the centre 0.45 of the dot size in from the bottom-right corner lets the
                ' dot, with radius 0.5 of its size, reach slightly past the avatar edge.
                Dim presenceCenter As New SKPoint(avatarBounds.Right - (presenceSize * 0.45F), avatarBounds.Bottom - (presenceSize * 0.45F))

                ' A surface-colored disc 2 design units wider than the dot is drawn first, so it
                ' appears as a gap between the dot and the avatar.
                Using border As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Fill,
                        .Color = DRAVOLIOAvatarIdentityPolicy.ResolveSurfaceColor(ctx)}
                    canvas.DrawCircle(presenceCenter, (presenceSize / 2.0F) + (2.0F * dpi), border)
                End Using

                Using fill As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Fill,
                        .Color = DRAVOLIOAvatarIdentityPolicy.ResolvePresenceColor(ctx, item.PresenceText)}
                    canvas.DrawCircle(presenceCenter, presenceSize / 2.0F, fill)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Draws only a thumb, with no track. Its height is the visible share of the items, at
        ''' least the minimum token, and its top moves in proportion to offset over max offset. For
        ''' example, with a 200 px track and 5 of 20 items visible, the thumb is 50 px; with a max
        ''' offset of 15 and offset 6, it sits 150 × 6 / 15 = 60 px down.
        ''' </summary>
        Private Sub DrawScrollHint(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            Dim trackWidth As Single = Math.Max(2.0F, AvatarTokens.OverflowPopupScrollTrackWidthDip * dpi)
            Dim trackMargin As Single = 10.0F * dpi
            Dim trackBounds As New SKRect(bounds.Right - (trackMargin * 0.5F) - trackWidth, _rowsAreaPx.Top, bounds.Right - (trackMargin * 0.5F), _rowsAreaPx.Bottom)
            ' The floor of 1 keeps the thumb ratio from dividing by zero on an empty list.
            Dim totalItems As Integer = Math.Max(1, _items.Count)
            Dim visibleItems As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.ResolveVisibleRows(_items.Count)
            Dim thumbHeight As Single = Math.Max(AvatarTokens.OverflowPopupScrollMinThumbDip * dpi, trackBounds.Height * (CSng(visibleItems) / CSng(totalItems)))
            Dim maxOffset As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.ResolveMaxScrollOffset(_items.Count)
            Dim maxTop As Single = Math.Max(0.0F, trackBounds.Height - thumbHeight)
            Dim thumbTop As Single = trackBounds.Top + If(maxOffset <= 0, 0.0F, maxTop * (CSng(_scrollOffset) / CSng(maxOffset)))
            Dim thumbBounds As New SKRect(trackBounds.Left, thumbTop, trackBounds.Right, thumbTop + thumbHeight)

            Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = DRAVOLIOAvatarIdentityPolicy.ResolveMutedColor(ctx).WithAlpha(AvatarTokens.OverflowPopupScrollAlpha)}
                canvas.DrawRoundRect(thumbBounds, trackWidth / 2.0F, trackWidth / 2.0F, fill)
            End Using
        End Sub

        ''' <summary>
        ''' Tests against the bounds the caller passes in, not _boundsPx, and treats the whole
        ''' rectangle as inside, rounded corners included.
        ''' </summary>
        Public Function HitTestFloat(ctx As JalriRexContext, boundsPx As SKRect, ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat
            Return boundsPx.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' A repaint is requested only when the hovered row actually changes, so ordinary mouse
        ''' moves inside one row cost nothing.
        ''' </summary>
        Public Sub PointerMoveFloat(ctx As JalriRexContext, ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
            Dim row As Integer = HitRow(ptPx)
            If row <> _hoverRow Then
                _hoverRow = row
                RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Only the left button is handled. A press outside every row still clears hover and
        ''' repaints, but returns False.
        ''' </summary>
        Public Function PointerDownFloat(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat
            If button <> MouseButtons.Left Then Return False

            _pressedRow = HitRow(ptPx)
            _hoverRow = _pressedRow
            RequestInvalidate()
            Return _pressedRow >= 0
        End Function

        ''' <summary>
        ''' A click counts only when the press and the release land on the same row. On a click the
        ''' item is invoked and the popup closed without a repaint request. Otherwise the state is
        ''' redrawn, and the event is reported as handled if either end touched a row.
        ''' </summary>
        Public Function PointerUpFloat(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat
            If button <> MouseButtons.Left Then Return False

            Dim pressedRow As Integer = _pressedRow
            Dim releasedRow As Integer = HitRow(ptPx)
            _pressedRow = -1
            _hoverRow = releasedRow

            If pressedRow >= 0 AndAlso pressedRow = releasedRow AndAlso pressedRow < _items.Count Then
                InvokeItem(_items(pressedRow).SourceIndex)
                Return True
            End If

            RequestInvalidate()
            Return pressedRow >= 0 OrElse releasedRow >= 0
        End Function

        ''' <summary>
        ''' Each wheel event moves exactly one row whatever the size of delta, and a negative delta
        ''' scrolls toward later items. At either limit the offset does not change and False is
        ''' returned. Hover is recomputed because a different item now lies under the pointer.
        ''' </summary>
        Public Function PointerWheelFloat(ctx As JalriRexContext, ptPx As SKPoint, delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat
            If Not _rowsAreaPx.Contains(ptPx.X, ptPx.Y) Then Return False

            Dim [step] As Integer = If(delta < 0, 1, -1)
            Dim nextOffset As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.NormalizeScrollOffset(_scrollOffset + [step], _items.Count)
            If nextOffset = _scrollOffset Then Return False

            _scrollOffset = nextOffset
            _hoverRow = HitRow(ptPx)
            RequestInvalidate()
            Return True
        End Function

        ''' <summary>
        ''' Up and Down step the focus row, Home and End jump to the ends, and Enter or Space invoke
        ''' the focus row, or the first row when none is focused. Enter and Space on an empty list
        ''' fall through and return False.
        ''' </summary>
        Public Function KeyDownFloat(ctx As JalriRexContext, keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat
            Select Case keyCode
                Case Keys.Escape
                    Close(DRAVOLIOFloatCloseReason.EscapeKey)
                    Return True
                Case Keys.Down
                    MoveHover(1)
                    Return True
                Case Keys.Up
                    MoveHover(-1)
                    Return True
                Case Keys.Home
                    SetHoverRow(0)
                    Return True
                Case Keys.End
                    SetHoverRow(_items.Count - 1)
                    Return True
                Case Keys.Enter, Keys.Space
                    Dim row As Integer = If(_hoverRow >= 0, _hoverRow, 0)
                    If row >= 0 AndAlso row < _items.Count Then
                        InvokeItem(_items(row).SourceIndex)
                        Return True
                    End If
            End Select

            Return False
        End Function

        Public Function KeyUpFloat(ctx As JalriRexContext, keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
            Return False
        End Function

        Public Function TextInputFloat(ctx As JalriRexContext, text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
            Return False
        End Function

        Public Function Win32ImeMessageFloat(ctx As JalriRexContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
            Return False
        End Function

        ''' <summary>
        ''' The row height is rebuilt from an estimated scale. For example, with 4 visible rows of
        ''' 40 design units and a 240 px rows area, the scale is 1.5 and the row height is 60 px; a
        ''' point 130 px below the area's top gives floor(2.17) = 2, so the item is _scrollOffset +
        ''' 2.
        ''' </summary>
        Private Function HitRow(ptPx As SKPoint) As Integer
            If Not _rowsAreaPx.Contains(ptPx.X, ptPx.Y) Then Return -1

            ' Row height is rebuilt from a scale estimated from the rows area, because no theme
            ' context is passed in.
            Dim rowHeight As Single = Math.Max(1.0F, AvatarTokens.OverflowPopupRowHeightDip * ResolveDpiFromBounds())
            Dim visibleRow As Integer = CInt(Math.Floor((ptPx.Y - _rowsAreaPx.Top) / rowHeight))
            Dim sourceRow As Integer = _scrollOffset + visibleRow
            If sourceRow < 0 OrElse sourceRow >= _items.Count Then Return -1

            Return sourceRow
        End Function

        ''' <summary>
        ''' Divides the measured rows-area height by its height in design units. Because the stored
        ''' area is snapped, the result can differ slightly from the scale used for drawing.
        ''' </summary>
        Private Function ResolveDpiFromBounds() As Single
            Dim visibleRows As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.ResolveVisibleRows(_items.Count)
            Dim estimatedContentHeight As Single = Math.Max(1.0F, visibleRows * AvatarTokens.OverflowPopupRowHeightDip)
            ' Before the first render the area has no height, and a scale of 1 is used.
            If _rowsAreaPx.Height <= 0.0F Then Return 1.0F
            Return PixelSnap.SafeDpi(_rowsAreaPx.Height / estimatedContentHeight)
        End Function

        ''' <summary>
        ''' With no focus row, Down starts from -1 so it lands on the first item, and Up starts from
        ''' Count so it lands on the last.
        ''' </summary>
        Private Sub MoveHover(delta As Integer)
            If _items.Count <= 0 Then Return

            Dim current As Integer = If(_hoverRow >= 0, _hoverRow, If(delta >= 0, -1, _items.Count))
            SetHoverRow(current + delta)
        End Sub

        ''' <summary>
        ''' Clamps into the list, so a value of 10 with 5 items becomes 4; an unchanged row returns
        ''' early with no scroll change or repaint.
        ''' </summary>
        Private Sub SetHoverRow(value As Integer)
            If _items.Count <= 0 Then Return

            Dim nextRow As Integer = Math.Max(0, Math.Min(value, _items.Count - 1))
            If nextRow = _hoverRow Then Return

            _hoverRow = nextRow
            EnsureHoverVisible()
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Scrolls by the least amount that shows the focus row: to the top when it lies above the
        ''' window, or so it becomes the last visible row when below. With offset 0, 4 visible rows
        ''' and focus 5, the offset becomes 2.
        ''' </summary>
        Private Sub EnsureHoverVisible()
            If _hoverRow < 0 Then Return
            Dim visibleRows As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.ResolveVisibleRows(_items.Count)

            If _hoverRow < _scrollOffset Then
                _scrollOffset = DRAVOLIOAvatarOverflowPopoverPolicy.NormalizeScrollOffset(_hoverRow, _items.Count)
            ElseIf _hoverRow >= _scrollOffset + visibleRows Then
                _scrollOffset = DRAVOLIOAvatarOverflowPopoverPolicy.NormalizeScrollOffset(_hoverRow - visibleRows + 1, _items.Count)
            End If
        End Sub

        ''' <summary>
        ''' Exceptions from the callback are passed to the silencer, so the popup always goes on to
        ''' close with the Accepted reason after the callback returns or throws.
        ''' </summary>
        Private Sub InvokeItem(sourceIndex As Integer)
            Try
                If _onItemInvoked IsNot Nothing Then
                    _onItemInvoked(sourceIndex)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAvatarOverflowFloatContent.ItemInvoked", "InvokeItem")
            End Try

            Close(DRAVOLIOFloatCloseReason.Accepted)
        End Sub

        ''' <summary>
        ''' Without a session this does nothing; exceptions from the session's close are passed to
        ''' the silencer rather than escaping into input handling.
        ''' </summary>
        Private Sub Close(reason As DRAVOLIOFloatCloseReason)
            If _session Is Nothing Then Return
            Try
                _session.Close(reason)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAvatarOverflowFloatContent.Close", "Close")
            End Try
        End Sub

        ''' <summary>
        ''' Same pattern as Close: no session means no repaint request, and failures are passed to
        ''' the silencer.
        ''' </summary>
        Private Sub RequestInvalidate()
            If _session Is Nothing Then Return
            Try
                _session.RequestInvalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAvatarOverflowFloatContent.RequestInvalidate", "RequestInvalidate")
            End Try
        End Sub

        ''' <summary>
        ''' Presence text is shown only when presence is enabled and the text is not blank; every
        ''' other case, including a Nothing item, shows "Participant".
        ''' </summary>
        Private Shared Function ResolveDetailText(item As DRAVOLIOAvatarOverflowItem) As String
            If item IsNot Nothing AndAlso item.ShowPresence AndAlso Not String.IsNullOrWhiteSpace(item.PresenceText) Then
                Return item.PresenceText
            End If

            Return "Participant"
        End Function

        ''' <summary>
        ''' Read on each call, so a change of reading direction takes effect at the next render or
        ''' key press.
        ''' </summary>
        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

    End Class

End Namespace
