' Draws a horizontal bar of top-level menus and turns pointer and key input into a selected index
' and a request to open a drop-down. Each menu is a MenuEntry in _menus holding trimmed text, a
' builder delegate that fills its drop-down, and an optional per-menu command handler. Render
' places items and stores each one's pixel rectangle in BoundsPx, which HitIndex and
' ShowMenuAtIndex later read, so a menu can be hit or opened only after a render has placed it.
' Opening passes that rectangle and the builder to the bound presenter, whose reported command id
' flows to the per-menu handler, then the global one.
Option Explicit On
Option Strict On

Imports SkiaSharp
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Values
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Architecture
Imports ZenleNor.Rendering
Imports ZenleNor.TextRendering

Namespace ZenleNor.Components

    ''' <summary>
    ''' Both layout entry points of the implemented size contracts funnel into MeasureIntrinsicSize,
    ''' so the bar's size always comes from one measurement path.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOMenuBar
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once per type. If resolution throws, the type initializer fails and no
        ''' DRAVOLIOMenuBar can be used.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOMenuBar))

        ''' <summary>
        ''' Same as calling New: the instance starts with no menus and a selection of -1.
        ''' </summary>
        Public Shared Function Create() As DRAVOLIOMenuBar
            Return New DRAVOLIOMenuBar()
        End Function

#Region "Public State"

        ''' <summary>
        ''' Menus in display order; an entry's position here is the index used by SelectedIndex,
        ''' HitIndex, the hover and pressed fields, and GetMenuText.
        ''' </summary>
        Private ReadOnly _menus As New List(Of MenuEntry)()

        ''' <summary>
        ''' Selected menu; -1 only while _menus is empty, otherwise kept in range by NormalizeIndex
        ''' and NormalizeSelectionAfterCollectionChange.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Menu under the pointer and menu held by a press; -1 means none, and ResetPointerState
        ''' clears both together.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1

        ''' <summary>
        ''' Direction used by the most recent Render; OnKeyDown reads it so the arrow keys follow
        ''' the drawn order even if the culture changes before the next paint.
        ''' </summary>
        Private _lastRenderedRtl As Boolean
        Private _globalCommandHandler As Action(Of String)
        ''' <summary>
        ''' Receives the item's pixel rectangle, the menu's builder delegate and a callback for the
        ''' chosen command id; while this is Nothing, ShowMenuAtIndex does nothing.
        ''' </summary>
        Private _dropDownPresenter As Action(Of SKRect, Action(Of DRAVOLIODropDownMenuBuilder), Action(Of String))
        ''' <summary>
        ''' Makes Dispose idempotent so the base class is disposed only once.
        ''' </summary>
        Private _disposedLocal As Boolean

#End Region

#Region "Events"

        ''' <summary>
        ''' Raised when the selected top-level menu index changes.
        ''' </summary>
        Public Event SelectedIndexChanged As EventHandler

#End Region

#Region "Properties"

        Public ReadOnly Property MenuCount As Integer
            Get
                Return _menus.Count
            End Get
        End Property

        ''' <summary>
        ''' Setting normalizes instead of rejecting: with three menus, -4 selects 0 and 9 selects 2;
        ''' with no menus any value yields -1. The event fires only when the normalized value
        ''' differs from the current one.
        ''' </summary>
        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                SetSelectedIndexInternal(value, True)
            End Set
        End Property

#End Region

#Region "Public API"

        ''' <summary>
        ''' configure must not be Nothing. Text is trimmed and cut to MenuBarMaxTextLength, and
        ''' blank text adds nothing. Duplicate text is not merged here, unlike AddAction, which
        ''' extends the first case-insensitive match.
        ''' </summary>
        Public Function AddMenu(
        ByVal text As String,
        ByVal configure As Action(Of DRAVOLIODropDownMenuBuilder),
        Optional ByVal commandHandler As Action(Of String) = Nothing
    ) As DRAVOLIOMenuBar

            If configure Is Nothing Then
                Throw New ArgumentNullException(NameOf(configure))
            End If

            Dim safeText As String = NormalizeMenuText(text)
            If safeText.Length = 0 Then
                Return Me
            End If

            _menus.Add(New MenuEntry(safeText, configure, commandHandler))

            ' Adding the first menu moves the selection from -1 to 0 without raising
            ' SelectedIndexChanged; hover and press are cleared until the next mouse move
            ' recomputes them.
            NormalizeSelectionAfterCollectionChange()
            ResetPointerState()

            ' The bar's width depends on every label, so the parent layout must re-measure before
            ' the repaint.
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOMenuBar.AddMenu")
            InvalidateVisual()

            Return Me
        End Function

        ''' <summary>
        ''' Fluent alias that forwards every argument to AddMenu unchanged.
        ''' </summary>
        Public Function WithMenu(
        ByVal text As String,
        ByVal configure As Action(Of DRAVOLIODropDownMenuBuilder),
        Optional ByVal commandHandler As Action(Of String) = Nothing
    ) As DRAVOLIOMenuBar

            Return AddMenu(text, configure, commandHandler)
        End Function

        ''' <summary>
        ''' Finds the menu by case-insensitive text or appends a new one, then chains one more item
        ''' onto its builder. Only the menu text is normalized; item text, command id and shortcut
        ''' pass through as given.
        ''' </summary>
        Public Function AddAction(
        ByVal menuText As String,
        ByVal itemText As String,
        ByVal commandId As String,
        Optional ByVal handler As Action = Nothing,
        Optional ByVal shortcutText As String = "",
        Optional ByVal enabled As Boolean = True,
        Optional ByVal intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default
    ) As DRAVOLIOMenuBar

            Dim safeMenuText As String = NormalizeMenuText(menuText)
            If safeMenuText.Length = 0 Then
                Return Me
            End If

            Dim menu As MenuEntry = FindMenuEntry(safeMenuText)
            If menu Is Nothing Then
                ' A menu created here has no per-menu CommandHandler, so its commands reach only
                ' the global handler set by OnCommand.
                menu = New MenuEntry(
                safeMenuText,
                Sub(m)
                    ' intentionally empty
                End Sub,
                Nothing
            )
                _menus.Add(menu)
            End If

            ' Each AddAction wraps the previous configure delegate, so items appear in call order.
            ' The captured parameters keep each item's own values.
            Dim previous As Action(Of DRAVOLIODropDownMenuBuilder) = menu.Configure

            ' Example: adding Open and then Save to one menu gives a Configure that first runs the
            ' empty starter, then adds Open, then adds Save, each time the builder is invoked.
            menu.Configure =
            Sub(m)
                If previous IsNot Nothing Then previous(m)
                ' The builder's AddAction takes enabled before shortcutText, the reverse of this
                ' method's parameter order.
                m.AddAction(
                itemText,
                commandId,
                handler,
                enabled,
                shortcutText,
                intent
            )
            End Sub

            ' Needed when this call created the first menu, so the selection becomes 0.
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOMenuBar.AddAction")
            InvalidateVisual()

            Return Me
        End Function

        ''' <summary>
        ''' Unlike adding, clearing raises SelectedIndexChanged, after layout and repaint have been
        ''' requested; an already empty bar returns without raising it.
        ''' </summary>
        Public Function ClearMenus() As DRAVOLIOMenuBar
            If _menus.Count = 0 Then
                Return Me
            End If

            _menus.Clear()
            _selectedIndex = -1
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOMenuBar.ClearMenus")
            InvalidateVisual()
            RaiseSelectedIndexChangedSafe()

            Return Me
        End Function

        ''' <summary>
        ''' Out-of-range indexes, including -1, return an empty string instead of throwing.
        ''' </summary>
        Public Function GetMenuText(ByVal index As Integer) As String
            If index < 0 OrElse index >= _menus.Count Then
                Return String.Empty
            End If
            Return _menus(index).Text
        End Function

        ''' <summary>
        ''' Replaces any earlier global handler, and passing Nothing removes it. It runs after the
        ''' per-menu handler for commands from any menu.
        ''' </summary>
        Public Function OnCommand(ByVal handler As Action(Of String)) As DRAVOLIOMenuBar
            _globalCommandHandler = handler
            Return Me
        End Function

        ''' <summary>
        ''' Has no effect while no presenter is bound or before the selected menu has been rendered
        ''' with usable bounds.
        ''' </summary>
        Public Sub ShowSelectedMenu()
            ShowMenuAtIndex(_selectedIndex)
        End Sub

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOMenuBar
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Friend, so only code in this assembly can attach the presenter that actually opens
        ''' drop-downs.
        ''' </summary>
        Friend Sub BindDropDownPresenterInternal(presenter As Action(Of SKRect, Action(Of DRAVOLIODropDownMenuBuilder), Action(Of String)))
            _dropDownPresenter = presenter
        End Sub

#End Region

#Region "Layout Size"

        ''' <summary>
        ''' Both layout queries re-measure from scratch with the current SizeIntent; preferred and
        ''' minimum sizes come from the same measurement.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Preferred width is the summed label widths clamped between MenuBarMinWidthDip and
        ''' MenuBarMaxWidthDip. Height is fixed at MenuBarHeightDip, which is also the maximum
        ''' height, while the maximum width is unbounded. DRAVOLIOSizeResolver then resolves these
        ''' against the intent.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)

            Dim preferredWidthDip As Single = MeasureMenusWidthDip(safeContext)
            preferredWidthDip = Math.Max(MenuTokens.MenuBarMinWidthDip, Math.Min(MenuTokens.MenuBarMaxWidthDip, preferredWidthDip))
            Dim preferredHeightDip As Single = MenuTokens.MenuBarHeightDip

            Dim preferredSize As New SKSize(preferredWidthDip, preferredHeightDip)
            Dim minimumSize As New SKSize(MenuTokens.MenuBarMinWidthDip, MenuTokens.MenuBarMinHeightDip)
            Dim maximumSize As New SKSize(Single.PositiveInfinity, MenuTokens.MenuBarHeightDip)
            Dim padding As New DRAVOLIOLayoutInset(MenuTokens.MenuBarPaddingHorizontalDip, MenuTokens.MenuBarPaddingVerticalDip, MenuTokens.MenuBarPaddingHorizontalDip, MenuTokens.MenuBarPaddingVerticalDip)

            Return DRAVOLIOSizeResolver.FromMeasured(
                preferredSize,
                minimumSize,
                maximumSize,
                intent,
                safeContext,
                True,
                False,
                padding,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' Returns DIP: a 14 DIP base, plus for each menu the larger of MenuBarItemMinWidthDip and
        ''' label width + 26, plus one gap between neighbours. Example: labels 30 and 50 wide whose
        ''' padded widths exceed the minimum give 14 + 56 + gap + 76 = 146 + gap.
        ''' </summary>
        Private Function MeasureMenusWidthDip(ByVal context As DRAVOLIOSizeContext) As Single
            Dim width As Single = 14.0F

            If _menus.Count = 0 Then
                ' An empty bar still reserves room for the placeholder drawn by DrawEmptyText.
                Return width + MenuTokens.MenuBarEmptyWidthDip
            End If

            For Each menu As MenuEntry In _menus
                ' Measured in the Small style with no width limit; a Nothing context passes
                ' Nothing as the integration context.
                Dim labelSize As SKSize = DRAVOLIOLayoutTextMeasureGateway.Measure(
                    If(context Is Nothing, Nothing, context.IntegrationContext),
                    menu.Text,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                    Single.PositiveInfinity,
                    False).Size

                width += Math.Max(MenuTokens.MenuBarItemMinWidthDip, labelSize.Width + 26.0F)
                width += MenuTokens.MenuBarItemGapDip
            Next

            ' Removes the trailing gap added after the last item. The count check always holds
            ' here because the empty case returned earlier.
            If _menus.Count > 0 Then
                width -= MenuTokens.MenuBarItemGapDip
            End If

            Return width
        End Function

        ''' <summary>
        ''' A missing layout context falls back to the default size context from EnsureContext.
        ''' </summary>
        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

#End Region

#Region "Render"

        ''' <summary>
        ''' Snaps bounds to whole pixels, draws the toolbar surface, then draws the items inside the
        ''' plan's content rectangle. Nothing is drawn when either side is 1 px or less before or
        ''' after snapping, and in that case every BoundsPx keeps its previous value.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            Dim layoutPlan As DRAVOLIOMenuBarLayoutPlan = DRAVOLIOMenuBarLayoutPlan.Create(ctx, bounds, SizeIntent)
            ' From here on dpi is the plan's metric scale, and DIP tokens are multiplied by it to
            ' get pixels; for example, a 2 DIP radius at scale 1.5 becomes 3 px.
            dpi = layoutPlan.MetricDpi

            Dim radius As Single = PixelSnap.SafeRadius(MenuTokens.MenuBarRadiusDip * dpi)
            Dim accent As SKColor = ResolveAccentColor(ctx)

            ' The hand-drawn rounded rectangle, with a translucent fill and an accent border, is
            ' used only when the gateway reports that it did not draw the surface.
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawToolbarSurface(
                canvas,
                ctx,
                bounds,
                "auto",
                dpi,
                radius,
                1.0F,
                3,
                2,
                DRAVOLIOSurfaceFrameStrength.Level3,
                True) Then

                Dim fill As SKColor = ResolveSurfaceColor(ctx)

                Using surfacePaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = fill.WithAlpha(MenuTokens.MenuBarSurfaceAlpha)
            }
                    canvas.DrawRoundRect(bounds, radius, radius, surfacePaint)
                End Using

                Using border As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, MenuTokens.MenuBarStrokeDip * dpi),
                .Color = accent.WithAlpha(MenuTokens.MenuBarBorderAlpha)
            }
                    canvas.DrawRoundRect(bounds, radius, radius, border)
                End Using
            End If

            Dim content As SKRect = layoutPlan.ContentRectPx
            ' Right-to-left is read again from the current culture on every render and cached for
            ' keyboard handling.
            _lastRenderedRtl = ResolveRightToLeft()

            DrawMenuItems(canvas, ctx, content, dpi, _lastRenderedRtl)
        End Sub

        ''' <summary>
        ''' Rebuilds every BoundsPx for this frame. Items are placed in index order from the leading
        ''' edge. Each is the larger of the scaled MenuBarItemMinWidthDip and text width plus 26
        ''' DIP, clipped to the content rectangle. Once the cursor passes the trailing edge, the
        ''' remaining items keep empty bounds and cannot be hit or opened.
        ''' </summary>
        Private Sub DrawMenuItems(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, dpi As Single, ByVal isRtl As Boolean)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return

            ' Cleared first so that an item pushed out of view by a narrower layout stops being
            ' hittable.
            For Each menu As MenuEntry In _menus
                menu.BoundsPx = SKRect.Empty
            Next

            If _menus.Count = 0 Then
                DrawEmptyText(canvas, ctx, content, dpi)
                Return
            End If

            Dim indexes As New List(Of Integer)()
            For i As Integer = 0 To _menus.Count - 1
                indexes.Add(i)
            Next

            ' In right-to-left layout the cursor starts at the right edge and moves left by each
            ' item's width before placing it, so index 0 sits rightmost.
            Dim x As Single = If(isRtl, content.Right, content.Left)
            Dim y As Single = content.Top
            Dim itemHeight As Single = Math.Max(1.0F, content.Height)

            For Each index As Integer In indexes
                Dim menu As MenuEntry = _menus(index)

                Dim itemWidth As Single = Math.Max(MenuTokens.MenuBarItemMinWidthDip * dpi, MeasureTextWidthPx(ctx, menu.Text) + 26.0F * dpi)
                If isRtl Then x -= itemWidth

                Dim rect As New SKRect(x, y, x + itemWidth, y + itemHeight)

                ' Clipping can shorten the item at an edge; an item left 1 px wide or less is not
                ' drawn and keeps its cleared bounds.
                If rect.Right > content.Right Then rect.Right = content.Right
                If rect.Left < content.Left Then rect.Left = content.Left

                If rect.Width > 1.0F Then
                    menu.BoundsPx = rect
                    DrawMenuItem(canvas, ctx, rect, index, dpi)
                End If

                ' Left-to-right example: content spans 0 to 200, items are 80 wide and the gap is
                ' 4 px. Item 0 sits at 0–80 and item 1 at 84–164. Item 2 starts at 168 and is
                ' clipped to 168–200. The cursor then reaches 252 and the loop stops.
                If isRtl Then
                    x -= MenuTokens.MenuBarItemGapDip * dpi
                    If x <= content.Left Then Exit For
                Else
                    x += itemWidth + MenuTokens.MenuBarItemGapDip * dpi
                    If x >= content.Right Then Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Highlight alpha priority is pressed, then hover, then selected, so a pressed item shows
        ''' the pressed alpha even while it is also selected and hovered.
        ''' </summary>
        Private Sub DrawMenuItem(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, menuIndex As Integer, dpi As Single)
            Dim active As Boolean = (menuIndex = _selectedIndex)
            Dim hover As Boolean = (menuIndex = _hoverIndex)
            Dim pressed As Boolean = (menuIndex = _pressedIndex)

            Dim radius As Single = PixelSnap.SafeRadius(MenuTokens.MenuBarItemRadiusDip * dpi)
            Dim accent As SKColor = ResolveAccentColor(ctx)

            If active OrElse hover OrElse pressed Then
                Dim alpha As Byte = MenuTokens.MenuBarItemSelectedAlpha
                If pressed Then
                    alpha = MenuTokens.MenuBarItemPressedAlpha
                ElseIf hover Then
                    alpha = MenuTokens.MenuBarItemHoverAlpha
                End If

                Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(alpha)
            }
                    canvas.DrawRoundRect(rect, radius, radius, fill)
                End Using
            End If

            Dim textRect As SKRect = rect
            ' Text is centered in the item after horizontal padding is removed from both sides.
            textRect.Inflate(-MenuTokens.MenuBarItemPaddingHorizontalDip * dpi, 0.0F)

            TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            _menus(menuIndex).Text,
            textRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
            ResolveTextColor(ctx, active, Enabled),
            TypographyTextPrimitives.TextAlign.Center,
            False,
            Nothing,
            0.6F,
            CByte(18),
            CByte(0),
            0.75F,
            Nothing,
            Nothing
        )

            ' The focus ring is drawn only on the selected item and only while the control has
            ' keyboard focus. It grows by 1 DIP on each side, and its radius grows by the same
            ' amount, so it follows the item's corners.
            If HasKeyboardFocus AndAlso active Then
                Dim focusRect As SKRect = rect
                focusRect.Inflate(1.0F * dpi, 1.0F * dpi)

                Using ring As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, MenuTokens.MenuBarFocusStrokeDip * dpi),
                .Color = accent.WithAlpha(MenuTokens.MenuBarFocusAlpha)
            }
                    canvas.DrawRoundRect(focusRect, radius + dpi, radius + dpi, ring)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Placeholder shown while there are no menus, in muted, translucent text aligned to the
        ''' start edge.
        ''' </summary>
        Private Sub DrawEmptyText(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, dpi As Single)
            TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            "Menu",
            content,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
            ResolveMutedTextColor(ctx).WithAlpha(MenuTokens.MenuBarEmptyTextAlpha),
            TypographyTextPrimitives.TextAlign.Start,
            False,
            Nothing,
            0.6F,
            CByte(18),
            CByte(0),
            0.75F,
            Nothing,
            Nothing
        )
        End Sub

#End Region

#Region "Pointer + Keyboard"

        ''' <summary>
        ''' Hover uses BoundsPx from the last render, and the control repaints only when the hovered
        ''' index changes, so moving within one item causes no repaint.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim index As Integer = HitIndex(ptPx)
            If index <> _hoverIndex Then
                _hoverIndex = index
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Only button code 1048576 is handled, and only over a rendered item. A press selects the
        ''' item at once and records the pressed index; the menu opens on release.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> 1048576 Then Return False

            Dim index As Integer = HitIndex(ptPx)
            If index < 0 Then Return False

            RequestFocus()

            _pressedIndex = index
            _hoverIndex = index

            SetSelectedIndexInternal(index, True)
            InvalidateVisual()

            Return True
        End Function

        ''' <summary>
        ''' Opens the menu only when the release lands on the item that was pressed. A release
        ''' elsewhere after a press is still consumed, which cancels the press; without a recorded
        ''' press the event is passed on.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> 1048576 Then Return False

            Dim pressedIndex As Integer = _pressedIndex
            _pressedIndex = -1

            Dim index As Integer = HitIndex(ptPx)
            If pressedIndex >= 0 AndAlso pressedIndex = index Then
                ShowMenuAtIndex(index)
                InvalidateVisual()
                Return True
            End If

            If pressedIndex >= 0 Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Leaving clears hover and press, so a press dragged outside and released there does not
        ''' open a menu.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            If _hoverIndex <> -1 OrElse _pressedIndex <> -1 Then
                ResetPointerState()
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Cancel and lost host focus both drop hover and press state unconditionally; the
        ''' selection is kept.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Keys are ignored while the bar is empty. Arrow movement clamps at both ends instead of
        ''' wrapping, and Home and End jump to the ends. Enter and Space open the selected menu,
        ''' which still needs rendered bounds and a presenter.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As System.Windows.Forms.Keys) As Boolean
            If _menus.Count <= 0 Then Return False

            Select Case keyCode
                Case System.Windows.Forms.Keys.Left
                    ' In right-to-left layout the indexes run from the right edge, so the Left key
                    ' moves to the next higher index.
                    MoveSelection(If(_lastRenderedRtl, 1, -1))
                    Return True

                ' Mirror of the Left case.
                Case System.Windows.Forms.Keys.Right
                    MoveSelection(If(_lastRenderedRtl, -1, 1))
                    Return True

                Case System.Windows.Forms.Keys.Home
                    SetSelectedIndexInternal(0, True)
                    Return True

                Case System.Windows.Forms.Keys.End
                    SetSelectedIndexInternal(_menus.Count - 1, True)
                    Return True

                Case System.Windows.Forms.Keys.Enter, System.Windows.Forms.Keys.Space
                    ShowMenuAtIndex(_selectedIndex)
                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Focus is offered only when the bar is visible, enabled and has at least one menu;
        ''' pointer focus follows the same rule.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled AndAlso _menus.Count > 0
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' Scans in index order and returns the first rectangle that contains the point. Cleared or
        ''' degenerate bounds are skipped, and -1 means no item.
        ''' </summary>
        Private Function HitIndex(ptPx As SKPoint) As Integer
            For i As Integer = 0 To _menus.Count - 1
                Dim rect As SKRect = _menus(i).BoundsPx
                If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                    Continue For
                End If
                If rect.Contains(ptPx.X, ptPx.Y) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Guards run in this order: a valid index and a bound presenter, then a builder, then
        ''' usable rendered bounds. An exception thrown by the presenter call is passed to the
        ''' silencer as DiagnosticOnly and is not rethrown.
        ''' </summary>
        Private Sub ShowMenuAtIndex(index As Integer)
            If index < 0 OrElse index >= _menus.Count OrElse _dropDownPresenter Is Nothing Then Return

            Dim entry As MenuEntry = _menus(index)
            If entry Is Nothing OrElse entry.Configure Is Nothing Then Return
            If entry.BoundsPx.IsEmpty Then Return
            If entry.BoundsPx.Width <= 1.0F OrElse entry.BoundsPx.Height <= 1.0F Then Return

            Try
                _dropDownPresenter(
                entry.BoundsPx,
                entry.Configure,
                Sub(commandId)
                    InvokeCommandHandlers(entry, commandId)
                End Sub
            )
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "DRAVOLIOMenuBar.ShowMenuAtIndex",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                "ShowMenuAtIndex")
            End Try
        End Sub

        ''' <summary>
        ''' Command ids are trimmed, and blank ids are dropped. The per-menu handler runs before the
        ''' global one inside one Try, so an exception in the per-menu handler also skips the global
        ''' handler.
        ''' </summary>
        Private Sub InvokeCommandHandlers(entry As MenuEntry, commandId As String)
            Dim safeCommandId As String = If(commandId, String.Empty).Trim()
            If safeCommandId.Length = 0 Then Return

            Try
                If entry IsNot Nothing AndAlso entry.CommandHandler IsNot Nothing Then entry.CommandHandler.Invoke(safeCommandId)
                If _globalCommandHandler IsNot Nothing Then _globalCommandHandler(safeCommandId)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
            ex,
            "DRAVOLIOMenuBar.CommandHandler",
            "InvokeCommandHandlers")
            End Try
        End Sub

        ''' <summary>
        ''' Moves from the normalized current index and clamps. Example: with three menus and 2
        ''' selected, a delta of +1 stays at 2, and no event fires because the value did not change.
        ''' </summary>
        Private Sub MoveSelection(delta As Integer)
            If _menus.Count <= 0 Then
                Return
            End If

            Dim current As Integer = NormalizeIndex(_selectedIndex)
            Dim nextIndex As Integer = current + delta

            If nextIndex < 0 Then nextIndex = 0
            If nextIndex >= _menus.Count Then nextIndex = _menus.Count - 1

            SetSelectedIndexInternal(nextIndex, True)
        End Sub

        ''' <summary>
        ''' Single path for selection changes. It normalizes, returns early when nothing changed, so
        ''' there is no event or repaint, and otherwise raises the event when asked to before
        ''' invalidating.
        ''' </summary>
        Private Sub SetSelectedIndexInternal(value As Integer, raiseChanged As Boolean)
            Dim normalized As Integer = NormalizeIndex(value)
            If _selectedIndex = normalized Then Return

            _selectedIndex = normalized
            If raiseChanged Then RaiseSelectedIndexChangedSafe()

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clamps into 0..Count-1, and maps every value to -1 when there are no menus.
        ''' </summary>
        Private Function NormalizeIndex(value As Integer) As Integer
            If _menus.Count <= 0 Then Return -1
            If value < 0 Then Return 0
            If value >= _menus.Count Then Return _menus.Count - 1
            Return value
        End Function

        ''' <summary>
        ''' Keeps an in-range selection and otherwise falls back to 0, without raising
        ''' SelectedIndexChanged.
        ''' </summary>
        Private Sub NormalizeSelectionAfterCollectionChange()
            If _menus.Count <= 0 Then
                _selectedIndex = -1
                Return
            End If

            If _selectedIndex < 0 OrElse _selectedIndex >= _menus.Count Then
                _selectedIndex = 0
            End If
        End Sub

        ''' <summary>
        ''' Compares normalized text with an ordinal case-insensitive match, so "file" finds a menu
        ''' added as "File". The first match wins when AddMenu created duplicates.
        ''' </summary>
        Private Function FindMenuEntry(ByVal text As String) As MenuEntry
            Dim normalized As String = NormalizeMenuText(text)
            If normalized.Length = 0 Then
                Return Nothing
            End If

            For Each menu As MenuEntry In _menus
                If menu IsNot Nothing AndAlso
               String.Equals(menu.Text, normalized, StringComparison.OrdinalIgnoreCase) Then
                    Return menu
                End If
            Next

            Return Nothing
        End Function

        Private Sub ResetPointerState()
            _hoverIndex = -1
            _pressedIndex = -1
        End Sub

        ''' <summary>
        ''' Exceptions thrown by subscribers are swallowed through the input boundary, so they do
        ''' not escape the setter or input handler that raised the event.
        ''' </summary>
        Private Sub RaiseSelectedIndexChangedSafe()
            Try
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
            ex,
            "DRAVOLIOMenuBar.SelectedIndexChanged",
            "RaiseSelectedIndexChangedSafe")
            End Try
        End Sub

        ''' <summary>
        ''' Pixel width of the text in the Small style. Without typography or a paint it estimates 7
        ''' px per character, so "Edit" gives 28. The result never falls below 1.
        ''' </summary>
        Private Function MeasureTextWidthPx(ctx As JalriRexContext, text As String) As Single
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
                Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)
            End If

            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolvePrimaryTextColor(ctx))
            If paint Is Nothing Then
                Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)
            End If

            Return Math.Max(1.0F, DRAVOLIOShapedText.MeasureWidth(If(text, String.Empty), paint))
        End Function

#End Region

#Region "Visual Resolve"

        ''' <summary>
        ''' Trims, then truncates to MenuBarMaxTextLength characters. Nothing becomes empty, which
        ''' callers treat as no menu.
        ''' </summary>
        Private Shared Function NormalizeMenuText(value As String) As String
            Dim safe As String = (If(value, String.Empty)).Trim()
            If safe.Length > MenuTokens.MenuBarMaxTextLength Then
                safe = safe.Substring(0, MenuTokens.MenuBarMaxTextLength)
            End If
            Return safe
        End Function

        ''' <summary>
        ''' Reads the current culture's direction; the layout picks up a culture change at the next
        ''' render.
        ''' </summary>
        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        Private Shared Function ResolveSurfaceColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then
                Return ctx.SurfaceTheme.SurfaceTop
            End If
            Return SKColors.White
        End Function

        Private Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText
            End If
            Return ZenleNor.Values.Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.MutedText
            End If
            Return SKColors.Gray
        End Function

        ''' <summary>
        ''' The accent falls back from the brand primary to the semantic info color, then to
        ''' DodgerBlue when neither theme is present.
        ''' </summary>
        Private Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If
            Return SKColors.DodgerBlue
        End Function

        ''' <summary>
        ''' Disabled wins over active, so a disabled bar draws every label muted, the selected one
        ''' included.
        ''' </summary>
        Private Shared Function ResolveTextColor(ctx As JalriRexContext, active As Boolean, enabled As Boolean) As SKColor
            If Not enabled Then Return ResolveMutedTextColor(ctx).WithAlpha(MenuTokens.MenuBarDisabledTextAlpha)
            If active Then Return ResolveAccentColor(ctx).WithAlpha(MenuTokens.MenuBarTextAlpha)
            Return ResolvePrimaryTextColor(ctx).WithAlpha(MenuTokens.MenuBarTextAlpha)
        End Function

#End Region

#Region "Dispose"

        ''' <summary>
        ''' Only the guard flag is local; all other cleanup belongs to the base class.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If _disposedLocal Then Return

            _disposedLocal = True

            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region "Models"

        ''' <summary>
        ''' Mutable record for one top-level menu: AddAction replaces Configure, and each render
        ''' replaces BoundsPx.
        ''' </summary>
        Private NotInheritable Class MenuEntry

            Private _Text As String
            Friend Property Text As String
                Get
                    Return _Text
                End Get
                Set(value As String)
                    _Text = value
                End Set
            End Property

            Private _Configure As Action(Of DRAVOLIODropDownMenuBuilder)
            Friend Property Configure As Action(Of DRAVOLIODropDownMenuBuilder)
                Get
                    Return _Configure
                End Get
                Set(value As Action(Of DRAVOLIODropDownMenuBuilder))
                    _Configure = value
                End Set
            End Property

            Private _CommandHandler As Action(Of String)
            Friend Property CommandHandler As Action(Of String)
                Get
                    Return _CommandHandler
                End Get
                Set(value As Action(Of String))
                    _CommandHandler = value
                End Set
            End Property

            Private _BoundsPx As SKRect
            Friend Property BoundsPx As SKRect
                Get
                    Return _BoundsPx
                End Get
                Set(value As SKRect)
                    _BoundsPx = value
                End Set
            End Property

            Friend Sub New(text As String, configure As Action(Of DRAVOLIODropDownMenuBuilder), commandHandler As Action(Of String))
                ' Normalizing again leaves already-normalized text unchanged, because trimming and
                ' truncating a second time give the same result.
                Me.Text = DRAVOLIOMenuBar.NormalizeMenuText(text)
                Me.Configure = configure
                Me.CommandHandler = commandHandler
                ' Empty bounds mark a menu that has not been rendered yet, so it cannot be hit or
                ' opened before the next paint.
                BoundsPx = SKRect.Empty
            End Sub

        End Class

#End Region

    End Class

End Namespace
