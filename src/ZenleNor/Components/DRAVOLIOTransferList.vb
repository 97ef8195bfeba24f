' Implements a two-list transfer control that moves string items between an available list and a
' selected list, with per-list filtering, a single shared row selection and a rail of four move
' buttons. Public setters and fluent methods change the two lists. Each change then goes through a
' shared normalization step that clamps the selections and scroll positions, and then raises the
' change events. Render computes a layout plan and stores it along with the panel, rail and button
' rectangles. The mouse handlers read these stored values, so pointer hit-testing only works after
' at least one render pass. Keyboard and text input act on the panel that was last clicked, which
' is tracked by a flag.
Imports System
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.General

Namespace ZenleNor.Components

    ''' <summary>
    ''' DRAVOLIOTransferList is a selectable two-list transfer host.
    ''' 
    ''' Coordinate and rendering contract:
    ''' - Render owns the DPI boundary and resolves pixelBounds through PixelSnap;
    ''' - structural rendering and hit-testing use DRAVOLIOTransferListLayoutPlan;
    ''' - layout participation reports through MinSize / PreferredSize.
    ''' 
    ''' It owns its item lists, filter text, selected indexes and scroll indexes.
    '''
    ''' Input boundary: pointer and keyboard state are component-local.
    '''
    ''' Layout/render boundary: render reads resolved bounds from the current layout pass; it does not request layout.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTransferList
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance; it is passed to the
        ''' card-surface painter and to both focus-policy queries.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTransferList))

        ''' <summary>
        ''' Identifies the rail button under the pointer or the button that was pressed. None, the
        ''' default value, means no button; the other four map one-to-one onto the four rail buttons
        ''' in top-to-bottom or left-to-right order.
        ''' </summary>
        Private Enum TransferAction
            None = 0
            AddOne = 1
            AddAll = 2
            RemoveOne = 3
            RemoveAll = 4
        End Enum

        ''' <summary>
        ''' Index -1 means no row was hit. AvailableList = True means the available list, which
        ''' sits on the right in right-to-left layouts. Index is a raw index into the list, not a
        ''' visual slot.
        ''' </summary>
        Private Structure RowHit
            ''' <summary>
            ''' True when the hit falls in the available list, no matter which side that panel is
            ''' drawn on.
            ''' </summary>
            Friend AvailableList As Boolean
            Friend Index As Integer

            ''' <summary>
            ''' Both fields are set together so that a miss can be built as New RowHit(False, -1)
            ''' and compared field by field.
            ''' </summary>
            Friend Sub New(ByVal availableList As Boolean, ByVal index As Integer)
                Me.AvailableList = availableList
                Me.Index = index
            End Sub
        End Structure

        ''' <summary>
        ''' Draws the card background behind the whole control in every Render pass.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Backing list for the available side, held in insertion order; the index fields below
        ''' refer to positions in this list.
        ''' </summary>
        Private ReadOnly _available As New List(Of String)()
        ''' <summary>
        ''' Backing list for the selected side, which is the target of add moves and the source of
        ''' remove moves.
        ''' </summary>
        Private ReadOnly _selected As New List(Of String)()

        ''' <summary>
        ''' The three title fields start with the same defaults that the property setters pass to
        ''' NormalizeTitle as fallbacks.
        ''' </summary>
        Private _title As String = "Transfer list"
        Private _availableTitle As String = "Available"
        Private _selectedTitle As String = "Selected"
        ''' <summary>
        ''' Filter text for each list; a row is shown when its text contains the trimmed filter,
        ''' ignoring case.
        ''' </summary>
        Private _availableFilterText As String = String.Empty
        Private _selectedFilterText As String = String.Empty
        ''' <summary>
        ''' Decides which filter receives typed characters, Backspace, Delete and Escape, and which
        ''' search box is drawn with the stronger fill; a mouse press inside a panel sets it.
        ''' </summary>
        Private _activeAvailablePanel As Boolean = True
        ''' <summary>
        ''' Raw list index of the selected row, or -1 when none; the selection setters keep at most
        ''' one of the two lists with a non-negative index.
        ''' </summary>
        Private _availableSelectedIndex As Integer = -1
        Private _selectedSelectedIndex As Integer = -1
        ''' <summary>
        ''' Scroll offsets counted in filtered rows (positions in the visible-index list), not raw
        ''' indexes; drawing and hit-testing clamp them before use.
        ''' </summary>
        Private _availableTopIndex As Integer
        Private _selectedTopIndex As Integer
        ''' <summary>
        ''' Hover and press rows use raw indexes, matching the values DrawRow compares against.
        ''' </summary>
        Private _hoverRow As RowHit = New RowHit(False, -1)
        Private _pressedRow As RowHit = New RowHit(False, -1)
        ''' <summary>
        ''' The hover and press actions only ever hold actions that were enabled when hit-tested,
        ''' because HitTestAction filters out disabled buttons.
        ''' </summary>
        Private _hoverAction As TransferAction = TransferAction.None
        Private _pressedAction As TransferAction = TransferAction.None

        ''' <summary>
        ''' These rectangles are written during Render and read by the mouse handlers. ResolveRects
        ''' resets the panel, rail and button rectangles at the start of each pass, so a button
        ''' whose rail was not drawn cannot be hit.
        ''' </summary>
        Private _leftPanelRect As SKRect = SKRect.Empty
        Private _rightPanelRect As SKRect = SKRect.Empty
        Private _railRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Plan from the most recent Render; HitTestRows reuses it so that row geometry for the
        ''' pointer matches what was drawn.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIOTransferListLayoutPlan = Nothing
        Private _availablePanelRect As SKRect = SKRect.Empty
        Private _selectedPanelRect As SKRect = SKRect.Empty
        Private _availableSearchRect As SKRect = SKRect.Empty
        Private _selectedSearchRect As SKRect = SKRect.Empty
        Private _addOneRect As SKRect = SKRect.Empty
        Private _addAllRect As SKRect = SKRect.Empty
        Private _removeOneRect As SKRect = SKRect.Empty
        Private _removeAllRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Scale from the last Render, used by HitTestRows to turn the dip-based header height into
        ''' pixels.
        ''' </summary>
        Private _lastDpi As Single = 1.0F

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Fills both lists without raising events, since a caller of this factory has not had a
        ''' chance to subscribe yet.
        ''' </summary>
        Public Shared Function Create(Optional ByVal availableItems As IEnumerable(Of String) = Nothing, Optional ByVal selectedItems As IEnumerable(Of String) = Nothing) As DRAVOLIOTransferList
            Dim transferList As New DRAVOLIOTransferList()
            transferList.SetItemsInternal(availableItems, selectedItems, shouldRaise:=False)
            Return transferList
        End Function

        Public Event SelectionChanged As EventHandler
        Public Event ItemsTransferred As EventHandler

        ''' <summary>
        ''' Title text drawn in the header row when the plan shows a title.
        ''' </summary>
        Public Property Title() As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                ' An ordinal compare after normalization means that setting an equal value skips
                ' the layout refresh and the repaint.
                Dim normalized As String = DRAVOLIOTransferListPolicy.NormalizeTitle(value, "Transfer list")
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' Title changes are reported as size-affecting, while filter changes below only
                ' repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.Title")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Header text of the available panel; the same normalize, compare, refresh and repaint
        ''' steps apply as for Title.
        ''' </summary>
        Public Property AvailableTitle() As String
            Get
                Return _availableTitle
            End Get
            Set(ByVal value As String)
                Dim normalized As String = DRAVOLIOTransferListPolicy.NormalizeTitle(value, "Available")
                If String.Equals(_availableTitle, normalized, StringComparison.Ordinal) Then Return
                _availableTitle = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.AvailableTitle")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Header text of the selected panel, handled in the same way as AvailableTitle.
        ''' </summary>
        Public Property SelectedTitle() As String
            Get
                Return _selectedTitle
            End Get
            Set(ByVal value As String)
                Dim normalized As String = DRAVOLIOTransferListPolicy.NormalizeTitle(value, "Selected")
                If String.Equals(_selectedTitle, normalized, StringComparison.Ordinal) Then Return
                _selectedTitle = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.SelectedTitle")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Setting a new filter scrolls the available list back to its first match, because the old
        ''' offset refers to a different visible-index list. The selection is left unchanged even if
        ''' the selected row no longer matches.
        ''' </summary>
        Public Property AvailableFilterText() As String
            Get
                Return _availableFilterText
            End Get
            Set(ByVal value As String)
                Dim normalized As String = DRAVOLIOTransferListPolicy.NormalizeItem(value)
                If String.Equals(_availableFilterText, normalized, StringComparison.Ordinal) Then Return
                _availableFilterText = normalized
                _availableTopIndex = 0
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Mirror of AvailableFilterText for the selected list; it resets only the selected list's
        ''' scroll offset.
        ''' </summary>
        Public Property SelectedFilterText() As String
            Get
                Return _selectedFilterText
            End Get
            Set(ByVal value As String)
                Dim normalized As String = DRAVOLIOTransferListPolicy.NormalizeItem(value)
                If String.Equals(_selectedFilterText, normalized, StringComparison.Ordinal) Then Return
                _selectedFilterText = normalized
                _selectedTopIndex = 0
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' ReadOnlyCollection wraps the live list instead of copying it, so a reference kept by a
        ''' caller shows later transfers.
        ''' </summary>
        Public ReadOnly Property AvailableItems() As IReadOnlyList(Of String)
            Get
                Return New ReadOnlyCollection(Of String)(_available)
            End Get
        End Property

        Public ReadOnly Property SelectedItems() As IReadOnlyList(Of String)
            Get
                Return New ReadOnlyCollection(Of String)(_selected)
            End Get
        End Property

        ''' <summary>
        ''' Counts the stored items and ignores the filter; the panel header shows the filtered
        ''' count beside this total.
        ''' </summary>
        Public ReadOnly Property AvailableCount() As Integer
            Get
                Return _available.Count
            End Get
        End Property

        Public ReadOnly Property SelectedCount() As Integer
            Get
                Return _selected.Count
            End Get
        End Property

        ''' <summary>
        ''' Assigning raises SelectionChanged when the value actually changes and may clear the
        ''' selection in the other list.
        ''' </summary>
        Public Property AvailableSelectedIndex() As Integer
            Get
                Return _availableSelectedIndex
            End Get
            Set(ByVal value As Integer)
                SetAvailableSelection(value, shouldRaise:=True)
            End Set
        End Property

        ''' <summary>
        ''' Assigning behaves like AvailableSelectedIndex, but for the selected list.
        ''' </summary>
        Public Property SelectedSelectedIndex() As Integer
            Get
                Return _selectedSelectedIndex
            End Get
            Set(ByVal value As Integer)
                SetSelectedSelection(value, shouldRaise:=True)
            End Set
        End Property

        ''' <summary>
        ''' Replaces the available list and then re-clamps both selections and scroll offsets
        ''' against the new contents. It raises SelectionChanged but not ItemsTransferred, unlike
        ''' SetItems.
        ''' </summary>
        Public Function SetAvailableItems(ByVal items As IEnumerable(Of String)) As DRAVOLIOTransferList
            _available.Clear()
            _available.AddRange(DRAVOLIOTransferListPolicy.NormalizeItems(items))
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.SetAvailableItems")
            InvalidateVisual()
            RaiseSelectionChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Replaces the selected list with the same steps and events as SetAvailableItems.
        ''' </summary>
        Public Function SetSelectedItems(ByVal items As IEnumerable(Of String)) As DRAVOLIOTransferList
            _selected.Clear()
            _selected.AddRange(DRAVOLIOTransferListPolicy.NormalizeItems(items))
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.SetSelectedItems")
            InvalidateVisual()
            RaiseSelectionChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Replaces both lists in one step and raises both SelectionChanged and ItemsTransferred.
        ''' </summary>
        Public Function SetItems(ByVal availableItems As IEnumerable(Of String), ByVal selectedItems As IEnumerable(Of String)) As DRAVOLIOTransferList
            SetItemsInternal(availableItems, selectedItems, shouldRaise:=True)
            Return Me
        End Function

        ''' <summary>
        ''' Appends a single item. An item that is empty after normalization, or that arrives when
        ''' the list already holds MaxStoredItems entries, is dropped without any event. No event is
        ''' raised on success either.
        ''' </summary>
        Public Function AddAvailableItem(ByVal text As String) As DRAVOLIOTransferList
            Dim item As String = DRAVOLIOTransferListPolicy.NormalizeItem(text)
            If item.Length = 0 OrElse _available.Count >= TransferListTokens.MaxStoredItems Then Return Me
            _available.Add(item)
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.AddAvailableItem")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Adds items one at a time through AddAvailableItem, so each one runs the normalization
        ''' and layout request separately, and items past capacity are dropped.
        ''' </summary>
        Public Function AddAvailableItems(ByVal items As IEnumerable(Of String)) As DRAVOLIOTransferList
            If items Is Nothing Then Return Me
            For Each item As String In items
                AddAvailableItem(item)
            Next

            Return Me
        End Function

        ''' <summary>
        ''' Moves the item selected in the available list to the end of the selected list; it does
        ''' nothing when no available row is selected.
        ''' </summary>
        Public Function MoveSelectedToTarget() As DRAVOLIOTransferList
            MoveOne(_available, _selected, _availableSelectedIndex, movingToTarget:=True)
            Return Me
        End Function

        ''' <summary>
        ''' Moves the item selected in the selected list to the end of the available list.
        ''' </summary>
        Public Function MoveTargetToAvailable() As DRAVOLIOTransferList
            MoveOne(_selected, _available, _selectedSelectedIndex, movingToTarget:=False)
            Return Me
        End Function

        ''' <summary>
        ''' Moves available items in their original order until the selected list reaches capacity.
        ''' </summary>
        Public Function MoveAllToTarget() As DRAVOLIOTransferList
            MoveAll(_available, _selected)
            Return Me
        End Function

        Public Function MoveAllToAvailable() As DRAVOLIOTransferList
            MoveAll(_selected, _available)
            Return Me
        End Function

        ''' <summary>
        ''' Returns early when both lists are already empty, so no events fire for a no-op clear.
        ''' </summary>
        Public Function ClearItems() As DRAVOLIOTransferList
            If _available.Count = 0 AndAlso _selected.Count = 0 Then Return Me
            _available.Clear()
            _selected.Clear()
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.ClearItems")
            InvalidateVisual()
            RaiseSelectionChangedSafe()
            RaiseItemsTransferredSafe()
            Return Me
        End Function

        ''' <summary>
        ''' The fluent With methods route through the property setters, so normalization, no-op
        ''' checks and events apply just as with direct assignment.
        ''' </summary>
        Public Function WithTitle(ByVal value As String) As DRAVOLIOTransferList
            Title = value
            Return Me
        End Function

        Public Function WithPanelTitles(ByVal availableTitle As String, ByVal selectedTitle As String) As DRAVOLIOTransferList
            Me.AvailableTitle = availableTitle
            Me.SelectedTitle = selectedTitle
            Return Me
        End Function

        Public Function WithAvailableItems(ByVal items As IEnumerable(Of String)) As DRAVOLIOTransferList
            Return SetAvailableItems(items)
        End Function

        Public Function WithSelectedItems(ByVal items As IEnumerable(Of String)) As DRAVOLIOTransferList
            Return SetSelectedItems(items)
        End Function

        Public Function WithAvailableFilter(ByVal value As String) As DRAVOLIOTransferList
            AvailableFilterText = value
            Return Me
        End Function

        Public Function WithSelectedFilter(ByVal value As String) As DRAVOLIOTransferList
            SelectedFilterText = value
            Return Me
        End Function

        ''' <summary>
        ''' Clears both filters through their setters, which also resets each list's scroll offset
        ''' when its filter was not empty.
        ''' </summary>
        Public Function ClearFilters() As DRAVOLIOTransferList
            AvailableFilterText = String.Empty
            SelectedFilterText = String.Empty
            Return Me
        End Function

        Public Function SelectAvailableIndex(ByVal index As Integer) As DRAVOLIOTransferList
            AvailableSelectedIndex = index
            Return Me
        End Function

        Public Function SelectSelectedIndex(ByVal index As Integer) As DRAVOLIOTransferList
            SelectedSelectedIndex = index
            Return Me
        End Function

        ''' <summary>
        ''' Hands the size intent to the base SetSize; MeasureIntrinsicSize later reads it as
        ''' SizeIntent.
        ''' </summary>
        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOTransferList
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout queries build a size context from the measure context and return one field
        ''' of the same intrinsic measurement.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' A null layout context is replaced with the default size context produced by
        ''' EnsureContext.
        ''' </summary>
        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            Return If(context Is Nothing, DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(CType(Nothing, DRAVOLIOSizeContext)), context.ToSizeContext())
        End Function

        ''' <summary>
        ''' The desired and minimum sizes are fixed token values and do not depend on item count or
        ''' title length. Width is capped at MaxWidthDip and height is left unbounded, with equal
        ''' padding on all four sides.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desired As New SKSize(TransferListTokens.PreferredWidthDip, TransferListTokens.PreferredHeightDip)
            Dim min As New SKSize(TransferListTokens.ContractMinWidthDip, TransferListTokens.ContractMinHeightDip)
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                min,
                New SKSize(TransferListTokens.MaxWidthDip, Single.PositiveInfinity),
                intent,
                safeContext,
                True,
                True,
                New DRAVOLIOLayoutInset(TransferListTokens.PaddingDip, TransferListTokens.PaddingDip, TransferListTokens.PaddingDip, TransferListTokens.PaddingDip),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' Steps run in a fixed order. The pass snaps the bounds and builds the plan, which it
        ''' caches for hit-testing. It then draws the card and title, resolves the panel and rail
        ''' rectangles, and draws both panels and the rail. The rail step must come last because it
        ''' computes the button rectangles that HitTestAction reads.
        ''' </summary>
        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal pixelBounds As SKRect)
            ' Skips drawing for a missing canvas or context, or for bounds of one pixel or less.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' The resolved scale is stored before any early return below, so hit-testing uses the
            ' latest value even when the content is too small to draw.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            Dim plan As DRAVOLIOTransferListLayoutPlan = DRAVOLIOTransferListLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIOTransferListLayoutPlan.Thresholds))
            _lastLayoutPlan = plan

            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            ' The content area is the snapped bounds shrunk by the plan's inset on all four sides;
            ' a second size check guards against insets larger than the control.
            Dim content As SKRect = PixelSnap.SnapRect(Inset(bounds, plan.ContentInsetPx), dpi)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return

            DrawTitle(canvas, ctx, content, dpi, plan)
            ' The body starts below the header. The header gap is added only when the plan gives a
            ' header height, so with no title the panels start at the top of the content.
            Dim body As New SKRect(content.Left, content.Top + plan.HeaderHeightPx + If(plan.HeaderHeightPx > 0.0F, plan.HeaderGapPx, 0.0F), content.Right, content.Bottom)
            ResolveRects(body, dpi, plan, DRAVOLIOTransferListPolicy.ResolveRightToLeft())
            DrawPanel(canvas, ctx, _availablePanelRect, dpi, plan, True)
            DrawPanel(canvas, ctx, _selectedPanelRect, dpi, plan, False)
            DrawRail(canvas, ctx, body, dpi, plan)
        End Sub

        ''' <summary>
        ''' Draws the title only when the plan asks for it and the header is taller than one pixel,
        ''' clipped to a single line across the full content width.
        ''' </summary>
        Private Sub DrawTitle(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal content As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan)
            If plan Is Nothing OrElse Not plan.ShowTitle OrElse plan.HeaderHeightPx <= 1.0F Then Return
            Dim titleRect As New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOTransferListPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Splits the body into two panels and a rail. In the stacked layout the available panel is
        ''' always on top. In the side-by-side layout the left and right rectangles swap roles in
        ''' right-to-left mode, so the available panel sits on the right.
        ''' </summary>
        Private Sub ResolveRects(ByVal body As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal isRtl As Boolean)
            ' Every rectangle is cleared first, so a body too small to lay out leaves no stale hit
            ' areas from an earlier pass.
            _leftPanelRect = SKRect.Empty
            _rightPanelRect = SKRect.Empty
            _availablePanelRect = SKRect.Empty
            _selectedPanelRect = SKRect.Empty
            _railRect = SKRect.Empty
            _addOneRect = SKRect.Empty
            _addAllRect = SKRect.Empty
            _removeOneRect = SKRect.Empty
            _removeAllRect = SKRect.Empty
            If body.Width <= 1.0F OrElse body.Height <= 1.0F OrElse plan Is Nothing Then Return

            Dim gap As Single = plan.GapPx

            If plan.IsStacked Then
                ' Stacked example with body height 400, rail height 40 and gap 12: each panel gets
                ' (400 - 40 - 24) / 2 = 168, giving a top panel 0..168, a rail 180..220 and a
                ' bottom panel 232..400.
                Dim railHeight As Single = Math.Max(24.0F * dpi, plan.RailHeightPx)
                Dim panelHeight As Single = Math.Max(24.0F * dpi, (body.Height - railHeight - (gap * 2.0F)) * 0.5F)
                Dim top As SKRect = PixelSnap.SnapRect(New SKRect(body.Left, body.Top, body.Right, Math.Min(body.Bottom, body.Top + panelHeight)), dpi)
                Dim railTop As Single = top.Bottom + gap
                _railRect = PixelSnap.SnapRect(New SKRect(body.Left, railTop, body.Right, Math.Min(body.Bottom, railTop + railHeight)), dpi)
                Dim bottom As Single = _railRect.Bottom + gap
                Dim bottomRect As SKRect = PixelSnap.SnapRect(New SKRect(body.Left, bottom, body.Right, body.Bottom), dpi)
                _leftPanelRect = top
                _rightPanelRect = bottomRect
                _availablePanelRect = top
                _selectedPanelRect = bottomRect
            Else
                ' Side-by-side example with body width 600, rail width 40 and gap 12: panelWidth =
                ' (600 - 40 - 24) / 2 = 268, giving a left panel 0..268, a rail 280..320 and a
                ' right panel 332..600.
                Dim railWidth As Single = Math.Max(28.0F * dpi, plan.RailWidthPx)
                Dim panelWidth As Single = Math.Max(80.0F * dpi, (body.Width - railWidth - (gap * 2.0F)) * 0.5F)
                ' The 80-dip floor can overflow a narrow body. For width 200, the floor gives 80 *
                ' 2 + 40 + 24 = 224 > 200, so the width falls back to max(24 dip, 68) = 68.
                If panelWidth * 2.0F + railWidth + gap * 2.0F > body.Width Then
                    panelWidth = Math.Max(24.0F * dpi, (body.Width - railWidth - (gap * 2.0F)) * 0.5F)
                End If

                Dim leftRect As SKRect = PixelSnap.SnapRect(New SKRect(body.Left, body.Top, body.Left + panelWidth, body.Bottom), dpi)
                Dim railLeft As Single = leftRect.Right + gap
                _railRect = PixelSnap.SnapRect(New SKRect(railLeft, body.Top, Math.Min(body.Right, railLeft + railWidth), body.Bottom), dpi)
                ' The right panel takes whatever width is left after the snapped rail, so rounding
                ' errors end up in that panel and the panel does not run past the body.
                Dim rightRect As SKRect = PixelSnap.SnapRect(New SKRect(_railRect.Right + gap, body.Top, body.Right, body.Bottom), dpi)
                _leftPanelRect = leftRect
                _rightPanelRect = rightRect
                _availablePanelRect = If(isRtl, rightRect, leftRect)
                _selectedPanelRect = If(isRtl, leftRect, rightRect)
            End If
        End Sub

        ''' <summary>
        ''' Draws one panel: its background, border, header with title and count, an optional search
        ''' box, and then its rows. HitTestRows repeats this vertical stacking (padding, header, row
        ''' gap, search, row gap), so a change here must be made there as well.
        ''' </summary>
        Private Sub DrawPanel(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal rect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal availablePanel As Boolean)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F OrElse plan Is Nothing Then Return
            Dim accent As SKColor = DRAVOLIOTransferListPolicy.ResolveAccentColor(ctx)
            Dim primary As SKColor = DRAVOLIOTransferListPolicy.ResolvePrimaryTextColor(ctx)
            Dim muted As SKColor = DRAVOLIOTransferListPolicy.ResolveMutedTextColor(ctx)
            Dim radius As Single = plan.PanelRadiusPx

            Using panelFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(TransferListTokens.PanelFillAlpha)}
                canvas.DrawRoundRect(rect, radius, radius, panelFill)
            End Using

            ' The border is inset by half a pixel and drawn with a radius half a pixel smaller (at
            ' least 2 dip), so the stroke stays inside the filled shape.
            Using panelStroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = muted.WithAlpha(TransferListTokens.PanelStrokeAlpha)}
                canvas.DrawRoundRect(Inset(rect, 0.5F * dpi), Math.Max(2.0F * dpi, radius - 0.5F * dpi), Math.Max(2.0F * dpi, radius - 0.5F * dpi), panelStroke)
            End Using

            Dim padding As Single = plan.PanelPaddingPx
            ' Header height is a dip token scaled by the display scale and the plan's chrome
            ' scale; HitTestRows computes the same value as headerH.
            Dim headerRect As New SKRect(rect.Left + padding, rect.Top + padding, rect.Right - padding, rect.Top + padding + (TransferListTokens.HeaderHeightDip * dpi * plan.ResponsiveProfile.ChromeScale))
            Dim panelTitle As String = If(availablePanel, _availableTitle, _selectedTitle)
            Dim visibleCount As Integer = BuildVisibleIndexes(If(availablePanel, _available, _selected), If(availablePanel, _availableFilterText, _selectedFilterText)).Count
            ' Shows filtered count over total count, for example 3 / 10 when three of ten items
            ' match the filter.
            Dim count As String = visibleCount.ToString(CultureInfo.CurrentCulture) & " / " & If(availablePanel, _available.Count, _selected.Count).ToString(CultureInfo.CurrentCulture)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, panelTitle, headerRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, primary, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            ' The count is right-aligned in the same header rectangle as the left-aligned title,
            ' so a long title and the count can overlap.
            If plan.ShowPanelCounts Then TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, count, headerRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, muted.WithAlpha(TransferListTokens.CountTextAlpha), TypographyTextPrimitives.TextAlign.Right, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            Dim cursorY As Single = headerRect.Bottom + plan.RowGapPx

            If plan.ShowSearch AndAlso plan.SearchHeightPx > 1.0F Then
                ' The search rectangle is stored per panel when drawn and cleared when the plan
                ' hides search.
                Dim searchRect As SKRect = PixelSnap.SnapRect(New SKRect(rect.Left + padding, cursorY, rect.Right - padding, cursorY + plan.SearchHeightPx), dpi)
                If availablePanel Then
                    _availableSearchRect = searchRect
                Else
                    _selectedSearchRect = searchRect
                End If
                DrawSearchBox(canvas, ctx, searchRect, dpi, plan, accent, muted, If(availablePanel, _availableFilterText, _selectedFilterText), availablePanel)
                cursorY = searchRect.Bottom + plan.RowGapPx
            Else
                If availablePanel Then
                    _availableSearchRect = SKRect.Empty
                Else
                    _selectedSearchRect = SKRect.Empty
                End If
            End If

            ' Rows fill what is left of the panel below the cursor, minus padding at the bottom.
            Dim rowsRect As New SKRect(rect.Left + padding, cursorY, rect.Right - padding, rect.Bottom - padding)
            DrawRows(canvas, ctx, rowsRect, dpi, plan, availablePanel, primary, muted, accent)
        End Sub

        ''' <summary>
        ''' Draws a pill-shaped search field with the radius at half its height. The active panel
        ''' gets a stronger fill, and the muted placeholder Search is drawn while the filter is
        ''' empty.
        ''' </summary>
        Private Sub DrawSearchBox(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal rect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal accent As SKColor, ByVal muted As SKColor, ByVal filterText As String, ByVal availablePanel As Boolean)
            Dim isActivePanel As Boolean = (_activeAvailablePanel = availablePanel)
            Using search As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(If(isActivePanel, CByte(34), CByte(22)))}
                canvas.DrawRoundRect(rect, rect.Height * 0.5F, rect.Height * 0.5F, search)
            End Using
            Dim displayText As String = If(String.IsNullOrEmpty(filterText), "Search", filterText)
            Dim textColor As SKColor = If(String.IsNullOrEmpty(filterText), muted.WithAlpha(132), DRAVOLIOTransferListPolicy.ResolvePrimaryTextColor(ctx))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, displayText, InsetHorizontal(rect, 10.0F * dpi * plan.ResponsiveProfile.GapScale), dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, textColor, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Draws the rows that pass the filter, starting at the stored scroll offset. An empty
        ''' result shows one of two messages: the empty-list text when the list has no items, or No
        ''' matches when the filter hides every item.
        ''' </summary>
        Private Sub DrawRows(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal rowsRect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal availablePanel As Boolean, ByVal primary As SKColor, ByVal muted As SKColor, ByVal accent As SKColor)
            Dim source As List(Of String) = If(availablePanel, _available, _selected)
            Dim selectedIndex As Integer = If(availablePanel, _availableSelectedIndex, _selectedSelectedIndex)
            Dim topIndex As Integer = If(availablePanel, _availableTopIndex, _selectedTopIndex)
            Dim filterText As String = If(availablePanel, _availableFilterText, _selectedFilterText)
            Dim emptyText As String = If(availablePanel, "No available items", "No selected items")
            Dim visibleIndexes As List(Of Integer) = BuildVisibleIndexes(source, filterText)
            If visibleIndexes.Count <= 0 Then
                Dim message As String = If(source.Count = 0, emptyText, "No matches")
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, message, rowsRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, muted.WithAlpha(TransferListTokens.EmptyTextAlpha), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                Return
            End If

            Dim rowHeight As Single = plan.RowHeightPx
            Dim gap As Single = plan.RowGapPx
            ' Clamps the stored offset into 0..visible-1 for this pass only, without writing it
            ' back; an offset past the end shows the last match.
            Dim safeTop As Integer = Math.Max(0, Math.Min(topIndex, Math.Max(0, visibleIndexes.Count - 1)))
            ' Counts the rows that fit, allowing for the gap after the last one. With height 200,
            ' row 32 and gap 4: floor(204 / 36) = 5 rows, and at least one row is always
            ' attempted.
            Dim fittingRows As Integer = Math.Max(1, CInt(Math.Floor((rowsRect.Height + gap) / Math.Max(1.0F, rowHeight + gap))))
            ' The row count is limited by the plan's MaxVisibleRows, by the rows that fit, and by
            ' the matches remaining after safeTop, so indexing into visibleIndexes stays in
            ' range.
            Dim maxRows As Integer = Math.Min(Math.Min(plan.MaxVisibleRows, fittingRows), visibleIndexes.Count - safeTop)
            ' Example: 7 matches, offset 4 and room for 5 gives maxRows = min(MaxVisibleRows, 5,
            ' 3) = 3, so visual rows 0..2 show matches 4..6.
            For visualIndex As Integer = 0 To maxRows - 1
                Dim actualIndex As Integer = visibleIndexes(safeTop + visualIndex)
                Dim rowTop As Single = rowsRect.Top + (visualIndex * (rowHeight + gap))
                ' Stops at the first row whose bottom would pass the rows area by more than half a
                ' scaled pixel; HitTestRows uses the same tolerance.
                If rowTop + rowHeight > rowsRect.Bottom + (0.5F * dpi) Then Exit For
                Dim rowRect As SKRect = PixelSnap.SnapRect(New SKRect(rowsRect.Left, rowTop, rowsRect.Right, rowTop + rowHeight), dpi)
                DrawRow(canvas, ctx, rowRect, dpi, plan, availablePanel, actualIndex, source(actualIndex), actualIndex = selectedIndex, primary, muted, accent)
            Next
        End Sub

        ''' <summary>
        ''' Row state is matched by raw index and by which list it belongs to, so the same index in
        ''' the other list is not highlighted.
        ''' </summary>
        Private Sub DrawRow(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal rowRect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal availablePanel As Boolean, ByVal index As Integer, ByVal text As String, ByVal selected As Boolean, ByVal primary As SKColor, ByVal muted As SKColor, ByVal accent As SKColor)
            Dim hovered As Boolean = (_hoverRow.Index = index AndAlso _hoverRow.AvailableList = availablePanel)
            Dim pressed As Boolean = (_pressedRow.Index = index AndAlso _pressedRow.AvailableList = availablePanel)
            Dim cornerRadius As Single = Math.Max(6.0F * dpi, rowRect.Height * 0.34F)

            If selected OrElse hovered OrElse pressed Then
                ' Pressed wins over selected, which wins over hover. A pressed row draws at alpha
                ' 54, lighter than the selected row at 74, until the press is released.
                Dim alpha As Byte = If(pressed, CByte(54), If(selected, CByte(74), CByte(34)))
                Using bg As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(alpha)}
                    canvas.DrawRoundRect(rowRect, cornerRadius, cornerRadius, bg)
                End Using
            End If

            Dim textRect As SKRect = Inset(rowRect, 10.0F * dpi * plan.ResponsiveProfile.GapScale)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, primary, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Picks the button layout from the plan: a vertical button column between side-by-side
        ''' panels, or a horizontal button row between stacked panels.
        ''' </summary>
        Private Sub DrawRail(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal body As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan)
            If plan Is Nothing OrElse _railRect.Width <= 1.0F OrElse _railRect.Height <= 1.0F Then Return

            If plan.IsStacked Then
                DrawHorizontalRail(canvas, ctx, dpi, plan)
            Else
                DrawVerticalRail(canvas, ctx, dpi, plan)
            End If
        End Sub

        ''' <summary>
        ''' Centers four equal buttons and three gaps on the rail's middle. With button height 32
        ''' and gap 8 the block is 152 tall, so it starts 76 above the center.
        ''' </summary>
        Private Sub DrawVerticalRail(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan)
            Dim centerY As Single = _railRect.MidY
            Dim buttonHeight As Single = plan.ButtonHeightPx
            Dim buttonGap As Single = plan.ButtonGapPx
            Dim buttonWidth As Single = Math.Max(28.0F * dpi, _railRect.Width)
            Dim buttonLeft As Single = _railRect.MidX - (buttonWidth * 0.5F)
            Dim blockTop As Single = centerY - (((buttonHeight * 4.0F) + (buttonGap * 3.0F)) * 0.5F)

            ' Each button is placed below the snapped bottom of the one before it, so snapping
            ' never makes neighbors overlap.
            _addOneRect = PixelSnap.SnapRect(New SKRect(buttonLeft, blockTop, buttonLeft + buttonWidth, blockTop + buttonHeight), dpi)
            _addAllRect = PixelSnap.SnapRect(New SKRect(buttonLeft, _addOneRect.Bottom + buttonGap, buttonLeft + buttonWidth, _addOneRect.Bottom + buttonGap + buttonHeight), dpi)
            _removeOneRect = PixelSnap.SnapRect(New SKRect(buttonLeft, _addAllRect.Bottom + buttonGap, buttonLeft + buttonWidth, _addAllRect.Bottom + buttonGap + buttonHeight), dpi)
            _removeAllRect = PixelSnap.SnapRect(New SKRect(buttonLeft, _removeOneRect.Bottom + buttonGap, buttonLeft + buttonWidth, _removeOneRect.Bottom + buttonGap + buttonHeight), dpi)

            ' In right-to-left mode the glyphs are mirrored, so the add arrows point from the
            ' available panel on the right toward the selected panel on the left.
            Dim rtl As Boolean = DRAVOLIOTransferListPolicy.ResolveRightToLeft()
            DrawTransferButton(canvas, ctx, _addOneRect, dpi, plan, TransferAction.AddOne, If(rtl, "‹", "›"), CanAddOne())
            ' The add-all and remove-all buttons are enabled whenever their source list has items;
            ' the single-item buttons need a valid selection.
            DrawTransferButton(canvas, ctx, _addAllRect, dpi, plan, TransferAction.AddAll, If(rtl, "‹‹", "››"), _available.Count > 0)
            DrawTransferButton(canvas, ctx, _removeOneRect, dpi, plan, TransferAction.RemoveOne, If(rtl, "›", "‹"), CanRemoveOne())
            DrawTransferButton(canvas, ctx, _removeAllRect, dpi, plan, TransferAction.RemoveAll, If(rtl, "››", "‹‹"), _selected.Count > 0)
        End Sub

        ''' <summary>
        ''' Sizes the buttons from the rail width and caps them at 54 dip times the chrome scale.
        ''' For a 300-pixel rail with gap 8 at scale 1, (300 - 24) / 4 = 69 is capped to 54, giving
        ''' a 240-pixel block centered on the rail.
        ''' </summary>
        Private Sub DrawHorizontalRail(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan)
            Dim buttonHeight As Single = Math.Min(plan.ButtonHeightPx, Math.Max(20.0F * dpi, _railRect.Height))
            Dim buttonGap As Single = plan.ButtonGapPx
            Dim buttonWidth As Single = Math.Min(54.0F * dpi * plan.ResponsiveProfile.ChromeScale, Math.Max(30.0F * dpi, (_railRect.Width - (buttonGap * 3.0F)) / 4.0F))
            Dim blockWidth As Single = (buttonWidth * 4.0F) + (buttonGap * 3.0F)
            Dim left As Single = _railRect.MidX - (blockWidth * 0.5F)
            Dim top As Single = _railRect.MidY - (buttonHeight * 0.5F)
            _addOneRect = PixelSnap.SnapRect(New SKRect(left, top, left + buttonWidth, top + buttonHeight), dpi)
            _addAllRect = PixelSnap.SnapRect(New SKRect(_addOneRect.Right + buttonGap, top, _addOneRect.Right + buttonGap + buttonWidth, top + buttonHeight), dpi)
            _removeOneRect = PixelSnap.SnapRect(New SKRect(_addAllRect.Right + buttonGap, top, _addAllRect.Right + buttonGap + buttonWidth, top + buttonHeight), dpi)
            _removeAllRect = PixelSnap.SnapRect(New SKRect(_removeOneRect.Right + buttonGap, top, _removeOneRect.Right + buttonGap + buttonWidth, top + buttonHeight), dpi)

            ' Down arrows add because the available panel is always on top in the stacked layout.
            DrawTransferButton(canvas, ctx, _addOneRect, dpi, plan, TransferAction.AddOne, "↓", CanAddOne())
            DrawTransferButton(canvas, ctx, _addAllRect, dpi, plan, TransferAction.AddAll, "↓↓", _available.Count > 0)
            DrawTransferButton(canvas, ctx, _removeOneRect, dpi, plan, TransferAction.RemoveOne, "↑", CanRemoveOne())
            DrawTransferButton(canvas, ctx, _removeAllRect, dpi, plan, TransferAction.RemoveAll, "↑↑", _selected.Count > 0)
        End Sub

        ''' <summary>
        ''' Fill alpha is chosen in this order of precedence: disabled, then pressed, then hover,
        ''' then the normal fill. A disabled button therefore never shows press or hover feedback,
        ''' and its glyph also switches to the muted color.
        ''' </summary>
        Private Sub DrawTransferButton(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal rect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOTransferListLayoutPlan, ByVal action As TransferAction, ByVal glyph As String, ByVal enabledAction As Boolean)
            Dim accent As SKColor = DRAVOLIOTransferListPolicy.ResolveAccentColor(ctx)
            Dim primary As SKColor = DRAVOLIOTransferListPolicy.ResolvePrimaryTextColor(ctx)
            Dim muted As SKColor = DRAVOLIOTransferListPolicy.ResolveMutedTextColor(ctx)
            Dim alpha As Byte = If(Not enabledAction, TransferListTokens.ButtonDisabledAlpha, If(_pressedAction = action, TransferListTokens.ButtonPressedAlpha, If(_hoverAction = action, TransferListTokens.ButtonHoverAlpha, TransferListTokens.ButtonFillAlpha)))
            Using buttonFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(alpha)}
                canvas.DrawRoundRect(rect, plan.ButtonRadiusPx, plan.ButtonRadiusPx, buttonFill)
            End Using
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, glyph, rect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, If(enabledAction, primary, muted), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Repaints only when the hovered action or the hovered row (list or index) actually
        ''' changes, which avoids a repaint on every pointer move inside the same row.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint)
            Dim previousAction As TransferAction = _hoverAction
            Dim previousHover As RowHit = _hoverRow
            _hoverAction = HitTestAction(ptPx)
            _hoverRow = HitTestRow(ptPx)
            If previousAction <> _hoverAction OrElse previousHover.AvailableList <> _hoverRow.AvailableList OrElse previousHover.Index <> _hoverRow.Index Then InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Only the left button is handled. A press inside either panel makes that panel active for
        ''' typing even when no row is hit. The event is consumed for a row or enabled action, or
        ''' anywhere inside a panel; presses on the title or rail gaps are not consumed.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            If _availablePanelRect.Contains(ptPx.X, ptPx.Y) Then _activeAvailablePanel = True
            If _selectedPanelRect.Contains(ptPx.X, ptPx.Y) Then _activeAvailablePanel = False
            _pressedAction = HitTestAction(ptPx)
            _pressedRow = HitTestRow(ptPx)
            If _pressedAction <> TransferAction.None OrElse _pressedRow.Index >= 0 Then
                InvalidateVisual()
                Return True
            End If

            Return _availablePanelRect.Contains(ptPx.X, ptPx.Y) OrElse _selectedPanelRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Follows click-on-release rules. An action runs only when the pointer is released over
        ''' the same enabled action it was pressed on, and a row is selected only when released over
        ''' the same row. The pressed state is cleared before either check, so a drag off the target
        ''' cancels the click.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim pressedAction As TransferAction = _pressedAction
            Dim pressedRow As RowHit = _pressedRow
            _pressedAction = TransferAction.None
            _pressedRow = New RowHit(False, -1)

            If pressedAction <> TransferAction.None AndAlso pressedAction = HitTestAction(ptPx) Then
                ExecuteAction(pressedAction)
                InvalidateVisual()
                Return True
            End If

            Dim row As RowHit = HitTestRow(ptPx)
            If pressedRow.Index >= 0 AndAlso pressedRow.AvailableList = row.AvailableList AndAlso pressedRow.Index = row.Index Then
                If pressedRow.AvailableList Then
                    SetAvailableSelection(pressedRow.Index, shouldRaise:=True)
                Else
                    SetSelectedSelection(pressedRow.Index, shouldRaise:=True)
                End If
                InvalidateVisual()
                Return True
            End If

            ' A press that ended elsewhere still consumes the release and repaints, clearing the
            ' pressed look.
            If pressedAction <> TransferAction.None OrElse pressedRow.Index >= 0 Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Leave and cancel clear both hover and pressed state.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ByVal ctx As JalriRexContext)
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnMouseCancel(ByVal ctx As JalriRexContext)
            ResetPointerState()
        End Sub

        ''' <summary>
        ''' Losing focus drops only the pressed state; hover stays until the pointer moves or
        ''' leaves.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ByVal ctx As JalriRexContext)
            _pressedAction = TransferAction.None
            _pressedRow = New RowHit(False, -1)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Filter-editing keys go first. When the active filter is empty, Backspace finds no
        ''' matching case below and is not consumed, while Delete and Escape fall through to
        ''' navigation. Navigation targets the selected list only when it holds the selection and
        ''' the available list does not; otherwise it targets the available list.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ByVal ctx As JalriRexContext, ByVal keyCode As Keys) As Boolean
            If Not Enabled Then Return False
            If keyCode = Keys.Back Then
                If TrimActiveFilterBack() Then Return True
            ElseIf keyCode = Keys.Delete OrElse keyCode = Keys.Escape Then
                If ClearActiveFilter() Then Return True
            End If
            Select Case keyCode
                Case Keys.Up
                    ' Example: with no selection anywhere, Up selects available index max(0, -2) =
                    ' 0.
                    If _selectedSelectedIndex >= 0 AndAlso _availableSelectedIndex < 0 Then
                        SetSelectedSelection(Math.Max(0, _selectedSelectedIndex - 1), shouldRaise:=True)
                    Else
                        SetAvailableSelection(Math.Max(0, _availableSelectedIndex - 1), shouldRaise:=True)
                    End If
                    Return True
                Case Keys.Down
                    If _selectedSelectedIndex >= 0 AndAlso _availableSelectedIndex < 0 Then
                        ' The index is capped at count - 1, so Down on the last row keeps it
                        ' there; an empty list passes -1 to the setter.
                        SetSelectedSelection(Math.Min(_selected.Count - 1, Math.Max(0, _selectedSelectedIndex + 1)), shouldRaise:=True)
                    Else
                        SetAvailableSelection(Math.Min(_available.Count - 1, Math.Max(0, _availableSelectedIndex + 1)), shouldRaise:=True)
                    End If
                    Return True
                ' Arrow keys follow screen direction. In right-to-left mode the available panel is
                ' on the right, so Right moves a selected item back toward it.
                Case Keys.Right
                    If DRAVOLIOTransferListPolicy.ResolveRightToLeft() Then
                        MoveTargetToAvailable()
                    Else
                        MoveSelectedToTarget()
                    End If
                    Return True
                Case Keys.Left
                    If DRAVOLIOTransferListPolicy.ResolveRightToLeft() Then
                        MoveSelectedToTarget()
                    Else
                        MoveTargetToAvailable()
                    End If
                    Return True
                ' Moves whichever list holds the selection, preferring the available list. The key
                ' is consumed even when neither list has one.
                Case Keys.Enter, Keys.Space
                    If _availableSelectedIndex >= 0 Then
                        MoveSelectedToTarget()
                    ElseIf _selectedSelectedIndex >= 0 Then
                        MoveTargetToAvailable()
                    End If
                    Return True
                Case Keys.Home
                    If _selectedSelectedIndex >= 0 AndAlso _availableSelectedIndex < 0 Then
                        SetSelectedSelection(0, shouldRaise:=True)
                    Else
                        SetAvailableSelection(0, shouldRaise:=True)
                    End If
                    Return True
                Case Keys.End
                    If _selectedSelectedIndex >= 0 AndAlso _availableSelectedIndex < 0 Then
                        SetSelectedSelection(_selected.Count - 1, shouldRaise:=True)
                    Else
                        SetAvailableSelection(_available.Count - 1, shouldRaise:=True)
                    End If
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Appends each non-control character to the active panel's filter. Both filters are then
        ''' normalized the same way as the filter setters, and only the active panel's scroll offset
        ''' resets. The input is consumed only if at least one character was added.
        ''' </summary>
        Protected Overrides Function OnTextInput(ByVal ctx As JalriRexContext, ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            Dim changed As Boolean = False
            For Each ch As Char In text
                If Not Char.IsControl(ch) Then
                    If _activeAvailablePanel Then
                        _availableFilterText &= ch
                    Else
                        _selectedFilterText &= ch
                    End If
                    changed = True
                End If
            Next

            If changed Then
                _availableFilterText = DRAVOLIOTransferListPolicy.NormalizeItem(_availableFilterText)
                _selectedFilterText = DRAVOLIOTransferListPolicy.NormalizeItem(_selectedFilterText)
                If _activeAvailablePanel Then _availableTopIndex = 0 Else _selectedTopIndex = 0
                InvalidateVisual()
            End If

            Return changed
        End Function

        ''' <summary>
        ''' Both focus answers come from the shared composite-content policy, based on the type
        ''' contract and current visibility and enabled state.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Me.Visible, Me.Enabled)
        End Function
        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Me.Visible, Me.Enabled, False)
        End Function

        ''' <summary>
        ''' Shared by the Create factory (silent) and SetItems (raising both events). Both lists are
        ''' replaced before normalization, so selections are clamped against the final contents of
        ''' both lists.
        ''' </summary>
        Private Sub SetItemsInternal(ByVal availableItems As IEnumerable(Of String), ByVal selectedItems As IEnumerable(Of String), ByVal shouldRaise As Boolean)
            _available.Clear()
            _selected.Clear()
            _available.AddRange(DRAVOLIOTransferListPolicy.NormalizeItems(availableItems))
            _selected.AddRange(DRAVOLIOTransferListPolicy.NormalizeItems(selectedItems))
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.SetItems")
            InvalidateVisual()
            If shouldRaise Then
                RaiseSelectionChangedSafe()
                RaiseItemsTransferredSafe()
            End If
        End Sub

        ''' <summary>
        ''' Clamps the index against the available list and returns early when nothing changed, so
        ''' no event or scroll happens. Any non-negative result clears the selected list's
        ''' selection. The scroll offset is adjusted using the row's position among the filtered
        ''' rows, which IndexOf reports as -1 when the filter hides it.
        ''' </summary>
        Private Sub SetAvailableSelection(ByVal index As Integer, ByVal shouldRaise As Boolean)
            Dim normalized As Integer = DRAVOLIOTransferListPolicy.ClampIndex(index, _available.Count)
            If _availableSelectedIndex = normalized Then Return
            _availableSelectedIndex = normalized
            If normalized >= 0 Then _selectedSelectedIndex = -1
            Dim visibleIndexes As List(Of Integer) = BuildVisibleIndexes(_available, _availableFilterText)
            _availableTopIndex = DRAVOLIOTransferListPolicy.EnsureVisibleTopIndex(visibleIndexes.IndexOf(_availableSelectedIndex), _availableTopIndex, visibleIndexes.Count)
            InvalidateVisual()
            If shouldRaise Then RaiseSelectionChangedSafe()
        End Sub

        ''' <summary>
        ''' Mirror of SetAvailableSelection for the selected list, clearing the available selection
        ''' when a row is chosen here.
        ''' </summary>
        Private Sub SetSelectedSelection(ByVal index As Integer, ByVal shouldRaise As Boolean)
            Dim normalized As Integer = DRAVOLIOTransferListPolicy.ClampIndex(index, _selected.Count)
            If _selectedSelectedIndex = normalized Then Return
            _selectedSelectedIndex = normalized
            If normalized >= 0 Then _availableSelectedIndex = -1
            Dim visibleIndexes As List(Of Integer) = BuildVisibleIndexes(_selected, _selectedFilterText)
            _selectedTopIndex = DRAVOLIOTransferListPolicy.EnsureVisibleTopIndex(visibleIndexes.IndexOf(_selectedSelectedIndex), _selectedTopIndex, visibleIndexes.Count)
            InvalidateVisual()
            If shouldRaise Then RaiseSelectionChangedSafe()
        End Sub

        ''' <summary>
        ''' Moves one item. The source index must be in range and the target must be below
        ''' MaxStoredItems, or nothing happens. The item is appended to the end of the target and
        ''' selected there with events suppressed. SelectionChanged and ItemsTransferred are then
        ''' raised once each at the end.
        ''' </summary>
        Private Sub MoveOne(ByVal source As List(Of String), ByVal target As List(Of String), ByVal sourceIndex As Integer, ByVal movingToTarget As Boolean)
            If source Is Nothing OrElse target Is Nothing OrElse sourceIndex < 0 OrElse sourceIndex >= source.Count OrElse target.Count >= TransferListTokens.MaxStoredItems Then Return
            Dim item As String = source(sourceIndex)
            source.RemoveAt(sourceIndex)
            target.Add(item)
            ' Clamps the source list's selection after the removal before the target selection is
            ' set; that setter then clears the source selection when the new index is
            ' non-negative.
            NormalizeSelectionAfterCollectionChange()
            If movingToTarget Then SetSelectedSelection(target.Count - 1, shouldRaise:=False) Else SetAvailableSelection(target.Count - 1, shouldRaise:=False)
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.MoveOne")
            InvalidateVisual()
            RaiseSelectionChangedSafe()
            RaiseItemsTransferredSafe()
        End Sub

        ''' <summary>
        ''' Takes items from the front of the source so their order is kept in the target. For
        ''' example, with room for 3 and 5 source items, the first three move and the last two stay.
        ''' Selections are only re-clamped here, not moved with the items.
        ''' </summary>
        Private Sub MoveAll(ByVal source As List(Of String), ByVal target As List(Of String))
            If source Is Nothing OrElse target Is Nothing OrElse source.Count = 0 Then Return
            Dim remainingCapacity As Integer = Math.Max(0, TransferListTokens.MaxStoredItems - target.Count)
            If remainingCapacity <= 0 Then Return
            For index As Integer = 0 To Math.Min(remainingCapacity, source.Count) - 1
                target.Add(source(0))
                source.RemoveAt(0)
            Next

            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.MoveAll")
            InvalidateVisual()
            RaiseSelectionChangedSafe()
            RaiseItemsTransferredSafe()
        End Sub

        ''' <summary>
        ''' Shared clean-up after any list change. It clamps both selections and lets the available
        ''' selection win if both are set. It then recomputes each scroll offset from the selected
        ''' row's filtered position and the filtered count.
        ''' </summary>
        Private Sub NormalizeSelectionAfterCollectionChange()
            _availableSelectedIndex = DRAVOLIOTransferListPolicy.ClampIndex(_availableSelectedIndex, _available.Count)
            _selectedSelectedIndex = DRAVOLIOTransferListPolicy.ClampIndex(_selectedSelectedIndex, _selected.Count)
            If _availableSelectedIndex >= 0 Then _selectedSelectedIndex = -1
            Dim availableVisible As List(Of Integer) = BuildVisibleIndexes(_available, _availableFilterText)
            Dim selectedVisible As List(Of Integer) = BuildVisibleIndexes(_selected, _selectedFilterText)
            _availableTopIndex = DRAVOLIOTransferListPolicy.EnsureVisibleTopIndex(availableVisible.IndexOf(_availableSelectedIndex), _availableTopIndex, availableVisible.Count)
            _selectedTopIndex = DRAVOLIOTransferListPolicy.EnsureVisibleTopIndex(selectedVisible.IndexOf(_selectedSelectedIndex), _selectedTopIndex, selectedVisible.Count)
        End Sub

        ''' <summary>
        ''' Checks the stored index against the current count, so the add-one button and hit-test
        ''' never act on a stale index.
        ''' </summary>
        Private Function CanAddOne() As Boolean
            Return _availableSelectedIndex >= 0 AndAlso _availableSelectedIndex < _available.Count
        End Function

        Private Function CanRemoveOne() As Boolean
            Return _selectedSelectedIndex >= 0 AndAlso _selectedSelectedIndex < _selected.Count
        End Function

        ''' <summary>
        ''' Maps a rail action to the public move method, so mouse clicks raise the same events as
        ''' calls from code.
        ''' </summary>
        Private Sub ExecuteAction(ByVal action As TransferAction)
            Select Case action
                Case TransferAction.AddOne
                    MoveSelectedToTarget()
                Case TransferAction.AddAll
                    MoveAllToTarget()
                Case TransferAction.RemoveOne
                    MoveTargetToAvailable()
                Case TransferAction.RemoveAll
                    MoveAllToAvailable()
            End Select
        End Sub

        ''' <summary>
        ''' An action counts as hit only when its button is enabled, so disabled buttons show no
        ''' hover or press state and cannot be clicked.
        ''' </summary>
        Private Function HitTestAction(ByVal pt As SKPoint) As TransferAction
            If _addOneRect.Contains(pt.X, pt.Y) AndAlso CanAddOne() Then Return TransferAction.AddOne
            If _addAllRect.Contains(pt.X, pt.Y) AndAlso _available.Count > 0 Then Return TransferAction.AddAll
            If _removeOneRect.Contains(pt.X, pt.Y) AndAlso CanRemoveOne() Then Return TransferAction.RemoveOne
            If _removeAllRect.Contains(pt.X, pt.Y) AndAlso _selected.Count > 0 Then Return TransferAction.RemoveAll
            Return TransferAction.None
        End Function

        ''' <summary>
        ''' The available panel is checked first; because the panels do not overlap, at most one of
        ''' the two can report a row.
        ''' </summary>
        Private Function HitTestRow(ByVal pt As SKPoint) As RowHit
            Dim availableHit As RowHit = HitTestRows(pt, True, _availablePanelRect, _available, _availableTopIndex)
            If availableHit.Index >= 0 Then Return availableHit
            Return HitTestRows(pt, False, _selectedPanelRect, _selected, _selectedTopIndex)
        End Function

        ''' <summary>
        ''' Rebuilds the same row geometry as DrawPanel and DrawRows from the cached plan and scale.
        ''' When no render has cached a plan, a fallback plan built from an empty logical size is
        ''' used.
        ''' </summary>
        Private Function HitTestRows(ByVal pt As SKPoint, ByVal availablePanel As Boolean, ByVal panelRect As SKRect, ByVal source As List(Of String), ByVal topIndex As Integer) As RowHit
            If Not panelRect.Contains(pt.X, pt.Y) OrElse source Is Nothing OrElse source.Count = 0 Then Return New RowHit(False, -1)

            Dim dpi As Single = Math.Max(1.0F, _lastDpi)
            Dim plan As DRAVOLIOTransferListLayoutPlan = If(_lastLayoutPlan, DRAVOLIOTransferListLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, SizeIntent, DRAVOLIOTransferListLayoutPlan.Thresholds)))
            Dim padding As Single = plan.PanelPaddingPx
            Dim headerH As Single = TransferListTokens.HeaderHeightDip * dpi * plan.ResponsiveProfile.ChromeScale
            Dim rowsTop As Single = panelRect.Top + padding + headerH + plan.RowGapPx
            If plan.ShowSearch AndAlso plan.SearchHeightPx > 1.0F Then rowsTop += plan.SearchHeightPx + plan.RowGapPx

            Dim rowsLeft As Single = panelRect.Left + padding
            Dim rowsRight As Single = panelRect.Right - padding
            Dim firstRowTop As Single = rowsTop
            If pt.X < rowsLeft OrElse pt.X > rowsRight OrElse pt.Y < firstRowTop Then Return New RowHit(False, -1)

            Dim rowHeight As Single = plan.RowHeightPx
            Dim gap As Single = plan.RowGapPx
            ' Example with row 32 and gap 4: a point 80 below the first row gives floor(80 / 36) =
            ' 2, and row 2 spans 72..104, so it hits. A point at 70 gives row 1, which spans
            ' 36..68, so the point lies in the gap and misses.
            Dim visualIndex As Integer = CInt(Math.Floor((pt.Y - firstRowTop) / Math.Max(1.0F, rowHeight + gap)))
            Dim visibleIndexes As List(Of Integer) = BuildVisibleIndexes(source, If(availablePanel, _availableFilterText, _selectedFilterText))
            Dim safeTop As Integer = Math.Max(0, Math.Min(topIndex, Math.Max(0, visibleIndexes.Count - 1)))
            ' Rejects slots past the plan's row limit or past the filtered matches, using the same
            ' clamped offset as DrawRows.
            If visualIndex < 0 OrElse visualIndex >= plan.MaxVisibleRows OrElse safeTop + visualIndex < 0 OrElse safeTop + visualIndex >= visibleIndexes.Count Then Return New RowHit(False, -1)
            Dim rowTop As Single = firstRowTop + visualIndex * (rowHeight + gap)
            ' Rejects points in the gap below a row and rows that DrawRows would have left out for
            ' overflowing the bottom.
            If pt.Y > rowTop + rowHeight OrElse rowTop + rowHeight > panelRect.Bottom - padding + (0.5F * dpi) Then Return New RowHit(False, -1)
            Return New RowHit(availablePanel, visibleIndexes(safeTop + visualIndex))
        End Function

        ''' <summary>
        ''' Returns raw indexes of matching items in list order, using a trimmed, case-insensitive
        ''' ordinal substring test. For ["Apple", "Banana", "Grape"] and filter "ap" the result is
        ''' [0, 2]; an empty or null filter keeps every index.
        ''' </summary>
        Private Function BuildVisibleIndexes(ByVal source As List(Of String), ByVal filterText As String) As List(Of Integer)
            Dim visibleIndexes As New List(Of Integer)()
            If source Is Nothing Then Return visibleIndexes
            Dim text As String = If(filterText, String.Empty).Trim()
            For index As Integer = 0 To source.Count - 1
                If text.Length = 0 OrElse source(index).IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 Then visibleIndexes.Add(index)
            Next
            Return visibleIndexes
        End Function

        Private Shared Function InsetHorizontal(ByVal rect As SKRect, ByVal insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top, rect.Right - insetPx, rect.Bottom)
        End Function

        ''' <summary>
        ''' Shrinks the rectangle by the same amount on all four sides; a large inset can produce
        ''' negative width or height.
        ''' </summary>
        Private Shared Function Inset(ByVal rect As SKRect, ByVal insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
        End Function

        ''' <summary>
        ''' Removes the last character of the active filter and scrolls that list to its first
        ''' match. It returns False when the filter is already empty, so the caller can treat the
        ''' key as unhandled.
        ''' </summary>
        Private Function TrimActiveFilterBack() As Boolean
            If _activeAvailablePanel Then
                If _availableFilterText.Length = 0 Then Return False
                _availableFilterText = _availableFilterText.Substring(0, _availableFilterText.Length - 1)
                _availableTopIndex = 0
            Else
                If _selectedFilterText.Length = 0 Then Return False
                _selectedFilterText = _selectedFilterText.Substring(0, _selectedFilterText.Length - 1)
                _selectedTopIndex = 0
            End If

            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Empties the active filter and resets its scroll offset; it reports False when there was
        ''' nothing to clear.
        ''' </summary>
        Private Function ClearActiveFilter() As Boolean
            If _activeAvailablePanel Then
                If _availableFilterText.Length = 0 Then Return False
                _availableFilterText = String.Empty
                _availableTopIndex = 0
            Else
                If _selectedFilterText.Length = 0 Then Return False
                _selectedFilterText = String.Empty
                _selectedTopIndex = 0
            End If

            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Skips the repaint when there is no hover or press state to clear.
        ''' </summary>
        Private Sub ResetPointerState()
            If _hoverAction = TransferAction.None AndAlso _pressedAction = TransferAction.None AndAlso _hoverRow.Index < 0 AndAlso _pressedRow.Index < 0 Then Return
            _hoverAction = TransferAction.None
            _pressedAction = TransferAction.None
            _hoverRow = New RowHit(False, -1)
            _pressedRow = New RowHit(False, -1)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Exceptions thrown by a subscriber are passed to the silencer rather than escaping into
        ''' input or mutation code. A throwing handler still stops later handlers in the same
        ''' invocation list.
        ''' </summary>
        Private Sub RaiseSelectionChangedSafe()
            Try
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTransferList.SelectionChanged", "RaiseSelectionChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TransferList\DRAVOLIOTransferList.Events.vb", 29)
            End Try
        End Sub

        ''' <summary>
        ''' Wraps ItemsTransferred in the same way as SelectionChanged, so a failing subscriber
        ''' cannot stop a transfer midway, since the lists have already changed.
        ''' </summary>
        Private Sub RaiseItemsTransferredSafe()
            Try
                RaiseEvent ItemsTransferred(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTransferList.ItemsTransferred", "RaiseItemsTransferredSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TransferList\DRAVOLIOTransferList.Events.vb", 37)
            End Try
        End Sub

    End Class

End Namespace
