' Implements a kanban board control that keeps columns and cards in in-memory state objects,
' indexed by three case-insensitive dictionaries. A fluent mutation API keeps those dictionaries,
' the card counter and the selection consistent. Render builds a layout plan from the theme and
' bounds, then draws the header, columns, cards and footer. While drawing, it records the column
' and card rectangles that the pointer handlers hit-test afterwards. Mouse presses become a
' selection or a drag that ends in MoveCard, the wheel scrolls one column's TopCardIndex, and
' arrow keys move the selection. NormalizeSelection runs after most changes to clamp the indices
' and scroll the selected column and card into view.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Values
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
Partial Public NotInheritable Class DRAVOLIOKanbanBoard
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' One card. Key is fixed at construction because it is the key in _cardLocationByKey, while
    ''' the display texts stay mutable.
    ''' </summary>
    Private NotInheritable Class KanbanCardState
        Friend Sub New(key As String, title As String, detail As String, badgeText As String)
            Me.Key = key
            Me.Title = title
            Me.Detail = detail
            Me.BadgeText = badgeText
        End Sub

        Friend ReadOnly Property Key As String
        Friend Property Title As String
        Friend Property Detail As String
        Friend Property BadgeText As String
    End Class

    ''' <summary>
    ''' One column. Cards holds the display order, and TopCardIndex is the first card drawn;
    ''' rendering, wheel scrolling and NormalizeSelection all adjust it.
    ''' </summary>
    Private NotInheritable Class KanbanColumnState
        Friend Sub New(key As String, title As String)
            Me.Key = key
            Me.Title = title
        End Sub

        Friend ReadOnly Property Key As String
        Friend Property Title As String
        Friend ReadOnly Property Cards As New List(Of KanbanCardState)
        Friend Property TopCardIndex As Integer
    End Class

    ''' <summary>
    ''' Pixel rectangle of one drawn card, together with its column and card index. DrawColumn
    ''' records these and they stay in use until the next Render clears them.
    ''' </summary>
    Private NotInheritable Class KanbanCardHit
        Friend Sub New(columnIndex As Integer, cardIndex As Integer, rect As SKRect)
            Me.ColumnIndex = columnIndex
            Me.CardIndex = cardIndex
            Me.Rect = rect
        End Sub

        Friend ReadOnly Property ColumnIndex As Integer
        Friend ReadOnly Property CardIndex As Integer
        Friend ReadOnly Property Rect As SKRect
    End Class

    ''' <summary>
    ''' Resolved once for the type and shared by every instance. It feeds the card-surface drawing
    ''' and both focus policies.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOKanbanBoard))

    ''' <summary>
    ''' Painter for the board's outer card surface, reused across frames.
    ''' </summary>
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
    ''' <summary>
    ''' The position in this list is the column index used by selection, hit tests and
    ''' _cardLocationByKey.
    ''' </summary>
    Private ReadOnly _columns As New List(Of KanbanColumnState)()
    ''' <summary>
    ''' Case-insensitive lookup, so keys that differ only in letter case refer to the same column.
    ''' </summary>
    Private ReadOnly _columnLookup As New Dictionary(Of String, KanbanColumnState)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Entries are added only in AddColumn and cleared only in ClearBoard. No column is removed on
    ''' its own, so a stored index never shifts.
    ''' </summary>
    Private ReadOnly _columnIndexByKey As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Board-wide map from card key to (column index, position in that column). Any change that
    ''' shifts a column's cards must rewrite it through ReindexCardLocationsForColumn.
    ''' </summary>
    Private ReadOnly _cardLocationByKey As New Dictionary(Of String, Tuple(Of Integer, Integer))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Rebuilt on every Render. Entry i describes column _leftColumnIndex + i, even in
    ''' right-to-left layout where the drawing order is mirrored.
    ''' </summary>
    Private ReadOnly _columnRects As New List(Of SKRect)()
    ''' <summary>
    ''' Rebuilt on every Render and holds only the cards actually drawn, so cards scrolled out of
    ''' view cannot be hit.
    ''' </summary>
    Private ReadOnly _cardHitRects As New List(Of KanbanCardHit)()
    Private _title As String = "Kanban board"
    ''' <summary>
    ''' -1 means no column is selected. A selected column with card index -1 means the column is
    ''' selected with no card in it.
    ''' </summary>
    Private _selectedColumnIndex As Integer = -1
    Private _selectedCardIndex As Integer = -1
    Private _hoverColumnIndex As Integer = -1
    Private _hoverCardIndex As Integer = -1
    ''' <summary>
    ''' Set on left button down and cleared on button up, mouse leave, cancel or focus loss. A
    ''' pressed card index of -1 with a column index of 0 or more means a press on the column
    ''' background.
    ''' </summary>
    Private _pressedColumnIndex As Integer = -1
    Private _pressedCardIndex As Integer = -1
    ''' <summary>
    ''' Last column hovered while dragging. It keeps its value when the pointer moves off all
    ''' columns, so a drop outside still targets that column.
    ''' </summary>
    Private _dragTargetColumnIndex As Integer = -1
    Private _draggingCard As Boolean
    ''' <summary>
    ''' First column shown. DrawBoard and NormalizeSelection move it so the selected column stays
    ''' visible.
    ''' </summary>
    Private _leftColumnIndex As Integer
    ''' <summary>
    ''' Kept as a counter instead of summing the columns. AddCard increments it, ClearBoard resets
    ''' it, and MoveCard leaves it unchanged.
    ''' </summary>
    Private _cardCount As Integer
    Private _contentRect As SKRect = SKRect.Empty
    Private _boardRect As SKRect = SKRect.Empty
    Private _lastDpi As Single = 1.0F
    ''' <summary>
    ''' Nothing until the first successful Render. Until then, the visible-count and scroll logic
    ''' falls back to KanbanBoardTokens and DRAVOLIOKanbanBoardPolicy.
    ''' </summary>
    Private _lastLayoutPlan As DRAVOLIOKanbanBoardLayoutPlan

    ''' <summary>
    ''' Assigns the private field in the initializer, bypassing the Title setter, so constructing
    ''' the board requests no layout refresh or repaint.
    ''' </summary>
    Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOKanbanBoard
        Return New DRAVOLIOKanbanBoard() With {
            ._title = DRAVOLIOKanbanBoardPolicy.NormalizeTitle(title)
        }
    End Function

#Region "Read Model"

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' The comparison runs on the normalized form, so a value that normalizes to the
            ' current title changes nothing.
            Dim normalized As String = DRAVOLIOKanbanBoardPolicy.NormalizeTitle(value)
            If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                Return
            End If

            _title = normalized
            ' The title is treated as size-affecting, so layout is asked to re-measure before the
            ' repaint.
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOKanbanBoard.Title")
            InvalidateVisual()
        End Set
    End Property

    Public ReadOnly Property ColumnCount As Integer
        Get
            Return _columns.Count
        End Get
    End Property

    Public ReadOnly Property CardCount As Integer
        Get
            Return _cardCount
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string rather than Nothing when no column is selected.
    ''' MoveSelectedCardToColumn relies on the same convention through SelectedCardKey.
    ''' </summary>
    Public ReadOnly Property SelectedColumnKey As String
        Get
            Dim column As KanbanColumnState = GetSelectedColumn()
            Return If(column Is Nothing, String.Empty, column.Key)
        End Get
    End Property

    Public ReadOnly Property SelectedCardKey As String
        Get
            Dim card As KanbanCardState = GetSelectedCard()
            Return If(card Is Nothing, String.Empty, card.Key)
        End Get
    End Property

    Public ReadOnly Property SummaryText As String
        Get
            ' Summary built from the column count and the counter-based card count; the header and
            ' footer both draw it.
            Return DRAVOLIOKanbanBoardPolicy.BuildSummary(ColumnCount, CardCount)
        End Get
    End Property

    ''' <summary>
    ''' Copies the keys into a new list, so the returned collection does not reflect later additions
    ''' or moves.
    ''' </summary>
    Public Function GetColumnKeys() As IReadOnlyList(Of String)
        Dim keys As New List(Of String)()
        For Each column As KanbanColumnState In _columns
            keys.Add(column.Key)
        Next column

        Return New ReadOnlyCollection(Of String)(keys)
    End Function

    ''' <summary>
    ''' A blank or unknown column key yields an empty list rather than Nothing.
    ''' </summary>
    Public Function GetCardKeys(columnKey As String) As IReadOnlyList(Of String)
        Dim column As KanbanColumnState = FindColumn(columnKey)
        Dim keys As New List(Of String)()
        If column IsNot Nothing Then
            For Each card As KanbanCardState In column.Cards
                keys.Add(card.Key)
            Next card
        End If

        Return New ReadOnlyCollection(Of String)(keys)
    End Function

#End Region

#Region "Board Mutation"

    ''' <summary>
    ''' Returns Me in every case for chaining. It silently does nothing once MaxColumns is reached
    ''' or when the normalized key already exists.
    ''' </summary>
    Public Function AddColumn(columnKey As String, title As String) As DRAVOLIOKanbanBoard
        If _columns.Count >= KanbanBoardTokens.MaxColumns Then
            Return Me
        End If

        ' Passes "column" and the 1-based position the new column would take to NormalizeKey,
        ' along with the caller's key.
        Dim normalizedKey As String = DRAVOLIOKanbanBoardPolicy.NormalizeKey(columnKey, "column", _columns.Count + 1)
        ' Duplicates are detected after normalization and without regard to letter case.
        If FindColumn(normalizedKey) IsNot Nothing Then
            Return Me
        End If

        Dim column As New KanbanColumnState(normalizedKey, DRAVOLIOKanbanBoardPolicy.NormalizeColumnTitle(title))
        ' The index is recorded before the list add, so it equals the new column's position. For
        ' example, with two columns the third gets index 2.
        _columnIndexByKey.Add(column.Key, _columns.Count)
        _columns.Add(column)
        _columnLookup.Add(column.Key, column)
        ' The first column added becomes the selected column, with no card selected.
        If _selectedColumnIndex < 0 Then
            _selectedColumnIndex = 0
            _selectedCardIndex = -1
        End If

        ' Clamps the selection and, when a layout plan exists, scrolls the selected column into
        ' view before the layout refresh.
        NormalizeSelection()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOKanbanBoard.AddColumn")
        InvalidateVisual()
        RaiseBoardChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Returns Me in every case. It silently ignores the request when MaxCards is reached, the
    ''' column is unknown, or the card key is already used anywhere on the board.
    ''' </summary>
    Public Function AddCard(columnKey As String,
                            cardKey As String,
                            title As String,
                            Optional detail As String = Nothing,
                            Optional badgeText As String = Nothing) As DRAVOLIOKanbanBoard
        If CardCount >= KanbanBoardTokens.MaxCards Then
            Return Me
        End If

        Dim column As KanbanColumnState = FindColumn(columnKey)
        If column Is Nothing Then
            Return Me
        End If

        ' The ordinal passed to NormalizeKey is the board-wide count plus one, not the position
        ' within the column.
        Dim normalizedKey As String = DRAVOLIOKanbanBoardPolicy.NormalizeKey(cardKey, "card", CardCount + 1)
        If FindCard(normalizedKey) IsNot Nothing Then
            Return Me
        End If

        ' Guards against a column found by key but missing from the index map; the card is then
        ' not added.
        Dim columnIndex As Integer = ResolveColumnIndex(column)
        If columnIndex < 0 Then
            Return Me
        End If

        column.Cards.Add(New KanbanCardState(
            normalizedKey,
            DRAVOLIOKanbanBoardPolicy.NormalizeCardTitle(title),
            DRAVOLIOKanbanBoardPolicy.NormalizeCardDetail(detail),
            DRAVOLIOKanbanBoardPolicy.NormalizeBadgeText(badgeText)))
        _cardCount += 1
        ' The card is appended, so its position is the last one. For example, the third card in
        ' column 1 is stored as (1, 2).
        _cardLocationByKey(normalizedKey) = Tuple.Create(columnIndex, column.Cards.Count - 1)
        ' If nothing was selected, this card's column becomes the selected column.
        If _selectedColumnIndex < 0 Then
            _selectedColumnIndex = columnIndex
        End If

        ' If the selected column had no selected card, its first card becomes selected; this is
        ' position 0 even when the new card is not the first.
        If _selectedColumnIndex = columnIndex AndAlso _selectedCardIndex < 0 Then
            _selectedCardIndex = 0
        End If

        NormalizeSelection()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOKanbanBoard.AddCard")
        InvalidateVisual()
        RaiseBoardChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Returns False for a blank or unknown key. SetSelection raises SelectedCardChanged only when
    ''' the selection actually changes.
    ''' </summary>
    Public Function SelectCard(cardKey As String) As Boolean
        Dim location As Tuple(Of Integer, Integer) = FindCardLocation(cardKey)
        If location Is Nothing Then
            Return False
        End If

        SetSelection(location.Item1, location.Item2, True)
        Return True
    End Function

    ''' <summary>
    ''' Moves the card to the end of the target column and makes it the selection. It returns False
    ''' for an unknown column, an unknown card or a stale location entry. A move into the card's own
    ''' column returns True with no change and no events.
    ''' </summary>
    Public Function MoveCard(cardKey As String, targetColumnKey As String) As Boolean
        Dim targetColumn As KanbanColumnState = FindColumn(targetColumnKey)
        If targetColumn Is Nothing Then
            Return False
        End If

        Dim location As Tuple(Of Integer, Integer) = FindCardLocation(cardKey)
        If location Is Nothing Then
            Return False
        End If

        ' Re-validates the stored location against the current lists before indexing into them.
        If location.Item1 < 0 OrElse location.Item1 >= _columns.Count Then
            Return False
        End If

        Dim sourceColumn As KanbanColumnState = _columns(location.Item1)
        If location.Item2 < 0 OrElse location.Item2 >= sourceColumn.Cards.Count Then
            Return False
        End If

        If ReferenceEquals(sourceColumn, targetColumn) Then
            Return True
        End If

        Dim card As KanbanCardState = sourceColumn.Cards(location.Item2)
        ' Removing the card shifts every later card in the source column up by one, so both
        ' columns are reindexed. For example, removing B from [A, B, C] moves C from (s, 2) to (s,
        ' 1).
        sourceColumn.Cards.RemoveAt(location.Item2)
        targetColumn.Cards.Add(card)
        Dim targetColumnIndex As Integer = ResolveColumnIndex(targetColumn)
        ReindexCardLocationsForColumn(location.Item1)
        ReindexCardLocationsForColumn(targetColumnIndex)
        ' The event is suppressed here because SelectedCardChanged is raised unconditionally
        ' below, after CardMoved. The event order is always BoardChanged, CardMoved,
        ' SelectedCardChanged.
        SetSelection(targetColumnIndex, targetColumn.Cards.Count - 1, shouldRaiseEvent:=False)
        NormalizeSelection()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOKanbanBoard.MoveCard")
        InvalidateVisual()
        RaiseBoardChangedSafe()
        RaiseCardMovedSafe()
        RaiseSelectedCardChangedSafe()
        Return True
    End Function

    ''' <summary>
    ''' Returns False when no card is selected; otherwise it behaves exactly like MoveCard with the
    ''' selected card's key.
    ''' </summary>
    Public Function MoveSelectedCardToColumn(targetColumnKey As String) As Boolean
        Dim cardKey As String = SelectedCardKey
        If cardKey.Length = 0 Then
            Return False
        End If

        Return MoveCard(cardKey, targetColumnKey)
    End Function

    ''' <summary>
    ''' Does nothing on a board with no columns. Otherwise it empties all four collections, resets
    ''' the counter, the selection and the column scroll, and raises SelectedCardChanged even if no
    ''' card was selected.
    ''' </summary>
    Public Function ClearBoard() As DRAVOLIOKanbanBoard
        If _columns.Count = 0 Then
            Return Me
        End If

        _columns.Clear()
        _columnLookup.Clear()
        _columnIndexByKey.Clear()
        _cardLocationByKey.Clear()
        _cardCount = 0
        _selectedColumnIndex = -1
        _selectedCardIndex = -1
        _leftColumnIndex = 0
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOKanbanBoard.ClearBoard")
        InvalidateVisual()
        RaiseBoardChangedSafe()
        RaiseSelectedCardChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Goes through the Title setter, so normalization, the no-op check and the layout refresh all
    ''' apply.
    ''' </summary>
    Public Function WithTitle(value As String) As DRAVOLIOKanbanBoard
        Title = value
        Return Me
    End Function

    ''' <summary>
    ''' Forwards the size intent to the base class and returns Me for chaining.
    ''' </summary>
    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOKanbanBoard
        MyBase.SetSize(sizeIntent)
        Return Me
    End Function

    ''' <summary>
    ''' Only trims the key before the case-insensitive lookup. A blank key returns Nothing without
    ''' touching the dictionary.
    ''' </summary>
    Private Function FindColumn(columnKey As String) As KanbanColumnState
        Dim normalized As String = (If(columnKey, String.Empty)).Trim()
        If normalized.Length = 0 Then
            Return Nothing
        End If

        Dim column As KanbanColumnState = Nothing
        If _columnLookup.TryGetValue(normalized, column) Then
            Return column
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves the key through _cardLocationByKey and then checks both indices against the current
    ''' lists, so a stale entry yields Nothing rather than an exception.
    ''' </summary>
    Private Function FindCard(cardKey As String) As KanbanCardState
        Dim location As Tuple(Of Integer, Integer) = FindCardLocation(cardKey)
        If location Is Nothing Then
            Return Nothing
        End If

        If location.Item1 < 0 OrElse location.Item1 >= _columns.Count Then
            Return Nothing
        End If

        Dim column As KanbanColumnState = _columns(location.Item1)
        If location.Item2 < 0 OrElse location.Item2 >= column.Cards.Count Then
            Return Nothing
        End If

        Return column.Cards(location.Item2)
    End Function

    ''' <summary>
    ''' Trims and ignores blank keys, as FindColumn does. The returned tuple is (column index,
    ''' position within the column).
    ''' </summary>
    Private Function FindCardLocation(cardKey As String) As Tuple(Of Integer, Integer)
        Dim normalized As String = (If(cardKey, String.Empty)).Trim()
        If normalized.Length = 0 Then
            Return Nothing
        End If

        Dim location As Tuple(Of Integer, Integer) = Nothing
        If _cardLocationByKey.TryGetValue(normalized, location) Then
            Return location
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns -1 for Nothing or for a column missing from the index map.
    ''' </summary>
    Private Function ResolveColumnIndex(column As KanbanColumnState) As Integer
        If column Is Nothing Then
            Return -1
        End If

        Dim index As Integer = -1
        If _columnIndexByKey.TryGetValue(column.Key, index) Then
            Return index
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Rewrites the location of every card in one column to its current position. An out-of-range
    ''' index, such as -1 from ResolveColumnIndex, is ignored.
    ''' </summary>
    Private Sub ReindexCardLocationsForColumn(columnIndex As Integer)
        If columnIndex < 0 OrElse columnIndex >= _columns.Count Then
            Return
        End If

        Dim column As KanbanColumnState = _columns(columnIndex)
        For i As Integer = 0 To column.Cards.Count - 1
            Dim card As KanbanCardState = column.Cards(i)
            If card Is Nothing Then
                Continue For
            End If

            _cardLocationByKey(card.Key) = Tuple.Create(columnIndex, i)
        Next i
    End Sub

    ''' <summary>
    ''' Largest TopCardIndex the wheel may reach in a column, never below 0.
    ''' </summary>
    Private Function ResolveColumnMaxTop(column As KanbanColumnState) As Integer
        If column Is Nothing Then
            Return 0
        End If

        ' Leaves the last layout plan's visible cards, or 5 when no layout plan is available. For
        ' example, 8 cards with 5 visible gives a max top of 3, and 4 cards gives 0.
        Return Math.Max(0, column.Cards.Count - If(_lastLayoutPlan Is Nothing, KanbanBoardTokens.MaxVisibleCardsPerColumn, _lastLayoutPlan.MaxVisibleCardsPerColumn))
    End Function

#End Region

#Region "Layout Contracts"

    ''' <summary>
    ''' Preferred and minimum sizes both come from one intrinsic measurement using the control's
    ''' SizeIntent, and differ only in which field is read.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
        Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return GetPreferredLayoutSize(context)
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
        Implements IMASLayoutParticipant.GetMinLayoutSize
        Return GetMinLayoutSize(context)
    End Function

    ''' <summary>
    ''' A missing measure context falls back to EnsureContext(Nothing) instead of failing.
    ''' </summary>
    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    ''' <summary>
    ''' The measurement ignores board content. Desired and minimum sizes are fixed token values,
    ''' width is capped at MaxWidthDip, height is unbounded, and equal token padding is applied on
    ''' all four sides.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) _
            As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim desired As New SKSize(KanbanBoardTokens.PreferredWidthDip, KanbanBoardTokens.PreferredHeightDip)
        Dim min As New SKSize(KanbanBoardTokens.MinWidthDip, KanbanBoardTokens.MinHeightDip)
        Return DRAVOLIOSizeResolver.FromMeasured(
            desired,
            min,
            New SKSize(KanbanBoardTokens.MaxWidthDip, Single.PositiveInfinity),
            intent,
            resolvedContext,
            True,
            True,
            New DRAVOLIOLayoutInset(KanbanBoardTokens.PaddingDip, KanbanBoardTokens.PaddingDip, KanbanBoardTokens.PaddingDip, KanbanBoardTokens.PaddingDip),
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

#End Region

#Region "Rendering"

    ''' <summary>
    ''' The steps are: snap the bounds, build the plan, paint the surface, compute the content
    ''' rectangle, reset the hit lists, then draw the header, board and footer. The early returns
    ''' before the reset keep the rectangles from the previous frame.
    ''' </summary>
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return
        End If

        ' The DPI is sanitized before snapping; it is then replaced by the plan's DPI once the
        ' plan is built.
        _lastDpi = PixelSnap.SafeDpi(ctx.Dpi)
        Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, _lastDpi)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
            Return
        End If

        Dim plan As DRAVOLIOKanbanBoardLayoutPlan = DRAVOLIOKanbanBoardLayoutPlan.Create(
            DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIOKanbanBoardLayoutPlan.Thresholds))
        ' Stored so that hit testing, wheel scrolling and NormalizeSelection use the visible
        ' counts from this frame.
        _lastLayoutPlan = plan
        _lastDpi = plan.Dpi
        _primitives.DrawCardSurface(canvas, ctx, bounds, _lastDpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

        _contentRect = PixelSnap.SnapRect(Inset(bounds, plan.PaddingPx), _lastDpi)
        If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then
            Return
        End If

        ' Both hit lists are refilled by DrawBoard and DrawColumn, so the pointer handlers test
        ' exactly what was drawn.
        _columnRects.Clear()
        _cardHitRects.Clear()
        ' Read once per frame and passed down to every draw step, so the whole frame mirrors
        ' consistently.
        Dim isRtl As Boolean = DRAVOLIOKanbanBoardPolicy.ResolveRightToLeft()
        Dim accent As SKColor = DRAVOLIOKanbanBoardPolicy.ResolveAccentColor(ctx)
        If plan.ShowHeader Then
            DrawHeader(canvas, ctx, _contentRect, plan, accent, isRtl)
        End If

        DrawBoard(canvas, ctx, _contentRect, plan, accent, isRtl)
        If plan.ShowFooter Then
            DrawFooter(canvas, ctx, _contentRect, plan, isRtl)
        End If
    End Sub

    ''' <summary>
    ''' Splits the header band between the title and an optional summary placed on the trailing
    ''' side: right in left-to-right layout, left in right-to-left.
    ''' </summary>
    Private Sub DrawHeader(canvas As SKCanvas,
                           ctx As JalriRexContext,
                           content As SKRect,
                           plan As DRAVOLIOKanbanBoardLayoutPlan,
                           accent As SKColor,
                           isRtl As Boolean)
        If plan.HeaderHeightPx <= 1.0F Then
            Return
        End If

        Dim dpi As Single = plan.Dpi
        Dim band As New SKRect(content.Left, content.Top, content.Right, Math.Min(content.Bottom, content.Top + plan.HeaderHeightPx))
        If band.Width <= 1.0F OrElse band.Height <= 1.0F Then
            Return
        End If

        Dim titleAlign As TypographyTextPrimitives.TextAlign = If(isRtl,
                                                                 TypographyTextPrimitives.TextAlign.Right,
                                                                 TypographyTextPrimitives.TextAlign.Left)
        Dim titleRect As SKRect = band
        If plan.ShowHeaderSummary Then
            ' The summary takes at most 45% of the band. For example, a band 400 px wide with
            ' SummaryWidthPx 220 gives a summary width of 180.
            Dim summaryWidth As Single = Math.Min(plan.SummaryWidthPx, band.Width * 0.45F)
            Dim summaryRect As SKRect
            If isRtl Then
                summaryRect = New SKRect(band.Left, band.Top, band.Left + summaryWidth, band.Bottom)
                titleRect = New SKRect(summaryRect.Right + plan.BadgeGapPx, band.Top, band.Right, band.Bottom)
            Else
                summaryRect = New SKRect(band.Right - summaryWidth, band.Top, band.Right, band.Bottom)
                titleRect = New SKRect(band.Left, band.Top, summaryRect.Left - plan.BadgeGapPx, band.Bottom)
            End If

            ' Text areas 12 px wide or less are skipped entirely rather than drawn truncated.
            If summaryRect.Width > 12.0F AndAlso summaryRect.Height > 1.0F Then
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                           ctx,
                                                           SummaryText,
                                                           summaryRect,
                                                           dpi,
                                                           DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                           DRAVOLIOKanbanBoardPolicy.ResolveMutedTextColor(ctx),
                                                           If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
                                                           False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            End If
        End If

        If titleRect.Width <= 12.0F Then
            Return
        End If

        TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                   ctx,
                                                   _title,
                                                   titleRect,
                                                   dpi,
                                                   DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                                                   DRAVOLIOKanbanBoardPolicy.ResolvePrimaryTextColor(ctx),
                                                   titleAlign,
                                                   False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The board area lies between the header and footer bands, using the plan's heights and gaps.
    ''' A degenerate area sets _boardRect to Empty, which also disables wheel handling.
    ''' </summary>
    Private Sub DrawBoard(canvas As SKCanvas,
                          ctx As JalriRexContext,
                          content As SKRect,
                          plan As DRAVOLIOKanbanBoardLayoutPlan,
                          accent As SKColor,
                          isRtl As Boolean)
        Dim dpi As Single = plan.Dpi
        Dim bodyTop As Single = content.Top + plan.HeaderHeightPx + plan.HeaderGapPx
        Dim bodyBottom As Single = content.Bottom - plan.FooterHeightPx - plan.FooterGapPx
        _boardRect = PixelSnap.SnapRect(New SKRect(content.Left, bodyTop, content.Right, bodyBottom), dpi)
        If _boardRect.Width <= 1.0F OrElse _boardRect.Height <= 1.0F Then
            _boardRect = SKRect.Empty
            Return
        End If

        ' An empty board draws a centered message and records no column or card rectangles.
        If _columns.Count = 0 Then
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                       ctx,
                                                       "No columns yet",
                                                       _boardRect,
                                                       dpi,
                                                       DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                                       DRAVOLIOKanbanBoardPolicy.ResolveMutedTextColor(ctx).WithAlpha(KanbanBoardTokens.EmptyTextAlpha),
                                                       TypographyTextPrimitives.TextAlign.Center,
                                                       False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            Return
        End If

        ' Selection is normalized first so that EnsureVisibleColumnIndex scrolls toward a valid
        ' column.
        NormalizeSelection()
        _leftColumnIndex = plan.EnsureVisibleColumnIndex(_selectedColumnIndex, _leftColumnIndex, _columns.Count)
        ' Shows at most MaxVisibleColumns, or fewer near the end, and at least 1 so the width
        ' division below is safe. For example, 3 allowed, 5 columns and a left index of 3 gives
        ' min(3, 2) = 2.
        Dim visibleCount As Integer = Math.Max(1, Math.Min(plan.MaxVisibleColumns, _columns.Count - _leftColumnIndex))
        Dim columnGap As Single = plan.ColumnGapPx
        ' Splits the width evenly after the gaps. For example, 600 px with 3 columns and 12 px
        ' gaps gives (600 - 24) / 3 = 192 px per column.
        Dim columnWidth As Single = (_boardRect.Width - columnGap * (visibleCount - 1)) / visibleCount
        If columnWidth <= 1.0F Then
            Return
        End If

        For visualIndex As Integer = 0 To visibleCount - 1
            Dim columnIndex As Integer = _leftColumnIndex + visualIndex
            ' In right-to-left layout the first visible column takes the rightmost slot. The
            ' rectangles are still appended in column order, so HitTestColumn can map list
            ' position i to column _leftColumnIndex + i.
            Dim displaySlot As Integer = If(isRtl, visibleCount - 1 - visualIndex, visualIndex)
            Dim left As Single = _boardRect.Left + displaySlot * (columnWidth + columnGap)
            Dim rect As SKRect = PixelSnap.SnapRect(
                New SKRect(left, _boardRect.Top, left + columnWidth, _boardRect.Bottom),
                dpi)
            _columnRects.Add(rect)
            DrawColumn(canvas, ctx, rect, plan, accent, isRtl, columnIndex)
        Next visualIndex
    End Sub

    ''' <summary>
    ''' Draws one column's tinted background, its outline, a header with an optional card-count
    ''' pill, and then the visible slice of its cards.
    ''' </summary>
    Private Sub DrawColumn(canvas As SKCanvas,
                           ctx As JalriRexContext,
                           rect As SKRect,
                           plan As DRAVOLIOKanbanBoardLayoutPlan,
                           accent As SKColor,
                           isRtl As Boolean,
                           columnIndex As Integer)
        If columnIndex < 0 OrElse columnIndex >= _columns.Count Then
            Return
        End If

        Dim dpi As Single = plan.Dpi
        Dim column As KanbanColumnState = _columns(columnIndex)
        Dim isSelected As Boolean = columnIndex = _selectedColumnIndex
        Dim radius As Single = plan.ColumnRadiusPx
        ' The drop highlight appears only while dragging, over the hovered column, and only if
        ' that column is not the card's source column.
        Dim isDragTarget As Boolean = _draggingCard AndAlso
                                      columnIndex = _dragTargetColumnIndex AndAlso
                                      columnIndex <> _pressedColumnIndex
        Dim fillAlpha As Byte = If(isSelected, KanbanBoardTokens.ColumnSelectedAlpha, KanbanBoardTokens.ColumnFillAlpha)
        If isDragTarget Then
            fillAlpha = CByte(Math.Min(255, 82))
        End If

        Using fillPaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = accent.WithAlpha(fillAlpha)
        }
            canvas.DrawRoundRect(rect, radius, radius, fillPaint)
        End Using

        Using strokePaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, dpi),
            .Color = accent.WithAlpha(KanbanBoardTokens.ColumnStrokeAlpha)
        }
            ' The stroke is inset by half a pixel scaled by DPI so that the outline stays inside
            ' the filled shape. The radius shrinks by the same amount and is kept at 1 or more.
            canvas.DrawRoundRect(Inset(rect, 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), strokePaint)
        End Using

        Dim content As SKRect = Inset(rect, plan.ColumnPaddingPx)
        If content.Width <= 1.0F OrElse content.Height <= 1.0F Then
            Return
        End If

        Dim header As New SKRect(content.Left, content.Top, content.Right, Math.Min(content.Bottom, content.Top + plan.ColumnHeaderHeightPx))
        If header.Height > 1.0F Then
            Dim titleRect As SKRect = header
            If plan.ShowColumnCountPill Then
                Dim count As String = column.Cards.Count.ToString(CultureInfo.CurrentCulture)
                ' The pill width is about 74% of the badge width, at least 24 dip, and capped at
                ' the larger of 18 dip or 34% of the header. For example, at DPI 1 with
                ' BadgeWidthPx 60 and a 200 px header: max(44.4, 24) = 44.4, the cap is max(18,
                ' 68) = 68, so the result is 44.4.
                Dim pillWidth As Single = Math.Min(Math.Max(plan.BadgeWidthPx * 0.74F, 24.0F * dpi), Math.Max(18.0F * dpi, header.Width * 0.34F))
                Dim pillRect As SKRect
                If isRtl Then
                    ' The pill sits 5 dip in from the top and bottom of the header, on the
                    ' trailing side, and the title takes the rest minus the badge gap.
                    pillRect = New SKRect(header.Left, header.Top + 5.0F * dpi, header.Left + pillWidth, header.Bottom - 5.0F * dpi)
                    titleRect = New SKRect(pillRect.Right + plan.BadgeGapPx, header.Top, header.Right, header.Bottom)
                Else
                    pillRect = New SKRect(header.Right - pillWidth, header.Top + 5.0F * dpi, header.Right, header.Bottom - 5.0F * dpi)
                    titleRect = New SKRect(header.Left, header.Top, pillRect.Left - plan.BadgeGapPx, header.Bottom)
                End If

                If pillRect.Width > 6.0F AndAlso pillRect.Height > 4.0F Then
                    DrawPill(canvas, ctx, pillRect, plan, count, accent)
                End If
            End If

            If titleRect.Width > 8.0F Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, column.Title, titleRect, dpi,
                                                           DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                                           DRAVOLIOKanbanBoardPolicy.ResolvePrimaryTextColor(ctx),
                                                           If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                                                           False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            End If
        End If

        ' Without a visible header the card list starts at the top of the column's content area.
        Dim listTop As Single = If(header.Height > 1.0F, header.Bottom + plan.CardGapPx, content.Top)
        Dim listRect As New SKRect(content.Left, listTop, content.Right, content.Bottom)
        If listRect.Width <= 1.0F OrElse listRect.Height <= 1.0F Then
            Return
        End If

        If column.Cards.Count = 0 Then
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No cards", listRect, dpi,
                                                       DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                       DRAVOLIOKanbanBoardPolicy.ResolveMutedTextColor(ctx).WithAlpha(KanbanBoardTokens.EmptyTextAlpha),
                                                       TypographyTextPrimitives.TextAlign.Center,
                                                       False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            Return
        End If

        ' Only the selected column is scrolled toward its selected card. Other columns pass -1 and
        ' keep or adjust their own TopCardIndex.
        column.TopCardIndex = plan.EnsureVisibleCardIndex(
            If(columnIndex = _selectedColumnIndex, _selectedCardIndex, -1),
            column.TopCardIndex,
            column.Cards.Count)
        Dim cardHeight As Single = plan.CardHeightPx
        Dim cardGap As Single = plan.CardGapPx
        ' Counts how many cards fit, given that no gap follows the last card: floor((H + gap) / (h
        ' + gap)). For example, H 300, gap 8 and h 64 give floor(308 / 72) = 4.
        Dim sourceVisibleCardCount As Integer =
                Math.Max(1,
                         CInt(Math.Floor((listRect.Height + cardGap) / (cardHeight + cardGap))))
        ' Also limited by the plan maximum and by the cards remaining from TopCardIndex, with at
        ' least one card drawn.
        Dim visibleCardCount As Integer = Math.Max(1, Math.Min(plan.MaxVisibleCardsPerColumn,
                                                              Math.Min(sourceVisibleCardCount,
                                                                       column.Cards.Count - column.TopCardIndex)))
        For visualIndex As Integer = 0 To visibleCardCount - 1
            Dim cardIndex As Integer = column.TopCardIndex + visualIndex
            ' The last card may be cut short by Math.Min against the list bottom, and the
            ' resulting rectangle is still recorded for hit testing.
            Dim top As Single = listRect.Top + visualIndex * (cardHeight + cardGap)
            Dim cardRect As SKRect = PixelSnap.SnapRect(
                New SKRect(listRect.Left, top, listRect.Right, Math.Min(listRect.Bottom, top + cardHeight)),
                dpi)
            If cardRect.Width <= 1.0F OrElse cardRect.Height <= 1.0F Then
                Continue For
            End If

            ' Only drawn cards get hit rectangles, so HitTestCard sees exactly the visible slice.
            _cardHitRects.Add(New KanbanCardHit(columnIndex, cardIndex, cardRect))
            DrawCard(canvas, ctx, cardRect, plan, accent, isRtl, columnIndex, cardIndex)
        Next visualIndex
    End Sub

    ''' <summary>
    ''' Paints one card. The fill alpha resolves with the priority pressed, then hover, then
    ''' selected, then normal, because each later assignment overwrites the earlier one.
    ''' </summary>
    Private Sub DrawCard(canvas As SKCanvas,
                         ctx As JalriRexContext,
                         rect As SKRect,
                         plan As DRAVOLIOKanbanBoardLayoutPlan,
                         accent As SKColor,
                         isRtl As Boolean,
                         columnIndex As Integer,
                         cardIndex As Integer)
        Dim dpi As Single = plan.Dpi
        Dim card As KanbanCardState = _columns(columnIndex).Cards(cardIndex)
        Dim isSelected As Boolean = columnIndex = _selectedColumnIndex AndAlso cardIndex = _selectedCardIndex
        Dim isHover As Boolean = columnIndex = _hoverColumnIndex AndAlso cardIndex = _hoverCardIndex
        Dim fillAlpha As Byte = KanbanBoardTokens.CardFillAlpha
        If isSelected Then
            fillAlpha = KanbanBoardTokens.CardSelectedAlpha
        End If

        If isHover Then
            fillAlpha = KanbanBoardTokens.CardHoverAlpha
        End If

        If columnIndex = _pressedColumnIndex AndAlso cardIndex = _pressedCardIndex Then
            fillAlpha = KanbanBoardTokens.CardPressedAlpha
        End If

        Dim radius As Single = plan.CardRadiusPx
        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = accent.WithAlpha(fillAlpha)
        }
            canvas.DrawRoundRect(rect, radius, radius, fill)
        End Using

        Using stroke As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, dpi),
            .Color = accent.WithAlpha(KanbanBoardTokens.CardStrokeAlpha)
        }
            canvas.DrawRoundRect(Inset(rect, 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), stroke)
        End Using

        ' The selection marker is a narrow bar 2 dip in from the leading edge (left in
        ' left-to-right layout, right in right-to-left), inset vertically by MarkerInsetPx.
        If isSelected Then
            Dim marker As SKRect = If(isRtl,
                                     New SKRect(rect.Right - plan.MarkerWidthPx - 2.0F * dpi, rect.Top + plan.MarkerInsetPx, rect.Right - 2.0F * dpi, rect.Bottom - plan.MarkerInsetPx),
                                     New SKRect(rect.Left + 2.0F * dpi, rect.Top + plan.MarkerInsetPx, rect.Left + 2.0F * dpi + plan.MarkerWidthPx, rect.Bottom - plan.MarkerInsetPx))
            If marker.Width > 0.0F AndAlso marker.Height > 0.0F Then
                Using markerPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(220)
            }
                    canvas.DrawRoundRect(marker, 2.0F * dpi, 2.0F * dpi, markerPaint)
                End Using
            End If
        End If

        Dim content As SKRect = Inset(rect, plan.CardInnerPaddingPx)
        If content.Width <= 1.0F OrElse content.Height <= 1.0F Then
            Return
        End If

        Dim badgeRect As SKRect = SKRect.Empty
        ' The badge shows only when the plan allows it, the text is non-empty, and the content is
        ' wide enough to leave more than 40 dip for the title beside the badge and gap.
        Dim showBadge As Boolean = plan.ShowCardBadge AndAlso card.BadgeText.Length > 0 AndAlso
                                    content.Width > plan.BadgeWidthPx + plan.BadgeGapPx + 40.0F * dpi
        If showBadge Then
            If isRtl Then
                ' The badge sits at the top trailing corner, and the text area is narrowed by its
                ' width plus the gap so the text cannot overlap it.
                badgeRect = New SKRect(content.Left, content.Top, content.Left + plan.BadgeWidthPx, content.Top + plan.BadgeHeightPx)
                content.Left = badgeRect.Right + plan.BadgeGapPx
            Else
                badgeRect = New SKRect(content.Right - plan.BadgeWidthPx, content.Top, content.Right, content.Top + plan.BadgeHeightPx)
                content.Right = badgeRect.Left - plan.BadgeGapPx
            End If
        End If

        ' When details are shown, the title gets 24 dip scaled by the profile's content scale, and
        ' the detail line takes the rest below a 2 dip gap. Otherwise the title fills the whole
        ' content height.
        Dim titleHeight As Single = Math.Min(content.Height, If(plan.ShowCardDetail, 24.0F * dpi * plan.ResponsiveProfile.ContentScale, content.Height))
        Dim titleRect As New SKRect(content.Left, content.Top, content.Right, content.Top + titleHeight)
        Dim detailRect As New SKRect(content.Left, titleRect.Bottom + 2.0F * dpi, content.Right, content.Bottom)
        If titleRect.Width > 1.0F AndAlso titleRect.Height > 1.0F Then
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, card.Title, titleRect, dpi,
                                                       DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                                       DRAVOLIOKanbanBoardPolicy.ResolvePrimaryTextColor(ctx),
                                                       If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                                                       False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End If

        If plan.ShowCardDetail AndAlso card.Detail.Length > 0 AndAlso detailRect.Width > 1.0F AndAlso detailRect.Height > 1.0F Then
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, card.Detail, detailRect, dpi,
                                                       DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                       DRAVOLIOKanbanBoardPolicy.ResolveMutedTextColor(ctx),
                                                       If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                                                       False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End If

        If showBadge Then
            DrawPill(canvas, ctx, badgeRect, plan, card.BadgeText, accent)
        End If
    End Sub

    ''' <summary>
    ''' Shared by the column count pill and the card badges. Capping the radius at half the height
    ''' gives fully rounded ends, and the text is inset by 3 dip.
    ''' </summary>
    Private Sub DrawPill(canvas As SKCanvas,
                         ctx As JalriRexContext,
                         rect As SKRect,
                         plan As DRAVOLIOKanbanBoardLayoutPlan,
                         text As String,
                         accent As SKColor)
        If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
            Return
        End If

        Dim dpi As Single = plan.Dpi
        Dim radius As Single = Math.Min(plan.BadgeRadiusPx, rect.Height * 0.5F)
        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = accent.WithAlpha(KanbanBoardTokens.BadgeFillAlpha)
        }
            canvas.DrawRoundRect(rect, radius, radius, fill)
        End Using

        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, Inset(rect, 3.0F * dpi), dpi,
                                                   DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                   DRAVOLIOKanbanBoardPolicy.ResolvePrimaryTextColor(ctx),
                                                   TypographyTextPrimitives.TextAlign.Center,
                                                   False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Draws one muted status line at the bottom. The selected card's key is appended to the
    ''' summary unless no card is selected or the plan is in Compact mode.
    ''' </summary>
    Private Sub DrawFooter(canvas As SKCanvas,
                           ctx As JalriRexContext,
                           content As SKRect,
                           plan As DRAVOLIOKanbanBoardLayoutPlan,
                           isRtl As Boolean)
        If plan.FooterHeightPx <= 1.0F Then
            Return
        End If

        Dim dpi As Single = plan.Dpi
        Dim footerTop As Single = Math.Max(content.Top, content.Bottom - plan.FooterHeightPx)
        Dim band As New SKRect(content.Left, footerTop, content.Right, content.Bottom)
        If band.Width <= 1.0F OrElse band.Height <= 1.0F Then
            Return
        End If

        Dim currentCardKey As String = SelectedCardKey
        Dim text As String = If(currentCardKey.Length = 0 OrElse plan.Mode = DRAVOLIOResponsiveLayoutMode.Compact,
                                SummaryText,
                                SummaryText + " • selected " + currentCardKey)
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, band, dpi,
                                                   DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                   DRAVOLIOKanbanBoardPolicy.ResolveMutedTextColor(ctx),
                                                   If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                                                   False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

#End Region

#Region "Input"

    ''' <summary>
    ''' A card hit takes priority, and otherwise the column under the pointer is used. Any movement
    ''' while a card is pressed starts a drag; there is no distance threshold.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
        Dim hit As KanbanCardHit = HitTestCard(ptPx)
        Dim hoverColumn As Integer = If(hit Is Nothing, HitTestColumn(ptPx), hit.ColumnIndex)
        Dim hoverCard As Integer = If(hit Is Nothing, -1, hit.CardIndex)

        If _pressedCardIndex >= 0 AndAlso _pressedColumnIndex >= 0 Then
            _draggingCard = True
            ' Moving off every column keeps the previous drag target, so a release outside still
            ' drops onto the last column hovered.
            If hoverColumn >= 0 Then
                _dragTargetColumnIndex = hoverColumn
            End If
        End If

        ' Repaints whenever the hover changes, and on every move during a drag so the target
        ' highlight follows the pointer.
        If hoverColumn <> _hoverColumnIndex OrElse hoverCard <> _hoverCardIndex OrElse _draggingCard Then
            _hoverColumnIndex = hoverColumn
            _hoverCardIndex = hoverCard
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Handles only the left button. Pressing a card records that card, pressing a column
    ''' background records the column with card -1, and a press anywhere else in the content area is
    ''' consumed without recording state.
    ''' </summary>
    Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        Dim hit As KanbanCardHit = HitTestCard(ptPx)
        If hit IsNot Nothing Then
            _pressedColumnIndex = hit.ColumnIndex
            _pressedCardIndex = hit.CardIndex
            InvalidateVisual()
            Return True
        End If

        Dim columnIndex As Integer = HitTestColumn(ptPx)
        If columnIndex >= 0 Then
            _pressedColumnIndex = columnIndex
            _pressedCardIndex = -1
            InvalidateVisual()
            Return True
        End If

        Return _contentRect.Contains(ptPx.X, ptPx.Y)
    End Function

    ''' <summary>
    ''' Pressed state is copied and cleared before any decision. The checks then run in order: drop
    ''' onto another column moves the card; release on the pressed card selects it; release on the
    ''' pressed column background selects its first card; otherwise it only repaints.
    ''' </summary>
    Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        Dim pressedColumn As Integer = _pressedColumnIndex
        Dim pressedCard As Integer = _pressedCardIndex
        _pressedColumnIndex = -1
        _pressedCardIndex = -1

        Dim hit As KanbanCardHit = HitTestCard(ptPx)
        Dim hoverColumn As Integer = HitTestColumn(ptPx)
        ' The drag target takes precedence over the column under the release point.
        Dim targetColumn As Integer = If(_dragTargetColumnIndex >= 0, _dragTargetColumnIndex, hoverColumn)
        Dim wasDraggingCard As Boolean = _draggingCard
        _draggingCard = False
        _dragTargetColumnIndex = -1
        If wasDraggingCard AndAlso pressedCard >= 0 AndAlso pressedColumn >= 0 AndAlso
           targetColumn >= 0 AndAlso targetColumn < _columns.Count AndAlso
           targetColumn <> pressedColumn Then
            Dim sourceColumn As KanbanColumnState = If(pressedColumn >= 0 AndAlso pressedColumn < _columns.Count, _columns(pressedColumn), Nothing)
            If sourceColumn IsNot Nothing AndAlso pressedCard >= 0 AndAlso pressedCard < sourceColumn.Cards.Count Then
                ' The move goes through MoveCard by key, so the location index is re-validated and
                ' the usual events are raised.
                MoveCard(sourceColumn.Cards(pressedCard).Key, _columns(targetColumn).Key)
                Return True
            End If
        End If

        ' A click counts only if the press and release fall on the same card.
        If hit IsNot Nothing AndAlso hit.ColumnIndex = pressedColumn AndAlso hit.CardIndex = pressedCard Then
            SetSelection(hit.ColumnIndex, hit.CardIndex, shouldRaiseEvent:=True)
            Return True
        End If

        ' A column click selects its first card, or the column alone when it is empty.
        If pressedCard < 0 AndAlso hoverColumn >= 0 AndAlso hoverColumn = pressedColumn Then
            SetSelection(hoverColumn, If(_columns(hoverColumn).Cards.Count > 0, 0, -1), shouldRaiseEvent:=True)
            Return True
        End If

        If pressedColumn >= 0 Then
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
        ResetPointerState()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
        ResetPointerState()
    End Sub

    ''' <summary>
    ''' Focus loss cancels a press or drag but keeps the hover state, unlike ResetPointerState.
    ''' </summary>
    Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
        _pressedColumnIndex = -1
        _pressedCardIndex = -1
        _dragTargetColumnIndex = -1
        _draggingCard = False
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Wheel input is wanted only inside the board area over a column drawn in the last render.
    ''' </summary>
    Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
        Return Visible AndAlso
               Enabled AndAlso
               _boardRect.Contains(ptPx.X, ptPx.Y) AndAlso
               ResolveWheelColumnIndex(ptPx) >= 0
    End Function

    ''' <summary>
    ''' Reports True only when OnMouseWheel would actually change TopCardIndex for the column under
    ''' the pointer.
    ''' </summary>
    Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext,
                                                    delta As Integer,
                                                    ptPx As SKPoint) As Boolean
        If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then
            Return False
        End If

        Dim columnIndex As Integer = ResolveWheelColumnIndex(ptPx)
        Return CanScrollColumnByWheel(columnIndex, delta)
    End Function

    ''' <summary>
    ''' Each wheel event scrolls by exactly one card, whatever the magnitude of delta. A negative
    ''' delta moves down toward ResolveColumnMaxTop.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
        Dim columnIndex As Integer = ResolveWheelColumnIndex(ptPx)
        If CanScrollColumnByWheel(columnIndex, delta) Then
            Dim column As KanbanColumnState = _columns(columnIndex)
            Dim previousTop As Integer = column.TopCardIndex
            If delta < 0 Then
                column.TopCardIndex = Math.Min(ResolveColumnMaxTop(column), column.TopCardIndex + 1)
            ElseIf delta > 0 Then
                column.TopCardIndex = Math.Max(0, column.TopCardIndex - 1)
            End If

            If previousTop <> column.TopCardIndex Then
                InvalidateVisual()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False when disabled or empty so the key can go elsewhere. In right-to-left layout,
    ''' Left and Right swap direction so the arrows follow the visual order.
    ''' </summary>
    Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
        If Not Enabled OrElse _columns.Count = 0 Then
            Return False
        End If

        NormalizeSelection()
        Select Case keyCode
            Case Keys.Left
                MoveSelectionToColumn(If(DRAVOLIOKanbanBoardPolicy.ResolveRightToLeft(), 1, -1))
                Return True

            Case Keys.Right
                MoveSelectionToColumn(If(DRAVOLIOKanbanBoardPolicy.ResolveRightToLeft(), -1, 1))
                Return True

            Case Keys.Up
                MoveSelectionWithinColumn(-1)
                Return True

            Case Keys.Down
                MoveSelectionWithinColumn(1)
                Return True

            Case Keys.Home
                ' Home selects the first column and its first card; End selects the last column
                ' and its last card. An empty column gets card -1.
                SetSelection(0, If(_columns(0).Cards.Count > 0, 0, -1), shouldRaiseEvent:=True)
                Return True

            Case Keys.End
                Dim lastIndex As Integer = _columns.Count - 1
                SetSelection(lastIndex, If(_columns(lastIndex).Cards.Count > 0, _columns(lastIndex).Cards.Count - 1, -1), shouldRaiseEvent:=True)
                Return True
        End Select

        Return False
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
    End Function

    ''' <summary>
    ''' Keeps the same card row when changing column, limited to the target's length. For example,
    ''' row 4 moving into a two-card column becomes row 1, and no selected card becomes row 0.
    ''' </summary>
    Private Sub MoveSelectionToColumn(delta As Integer)
        Dim targetIndex As Integer = DRAVOLIOKanbanBoardPolicy.ClampIndex(_selectedColumnIndex + delta, _columns.Count)
        ' A negative result from ClampIndex means there is no column to move to.
        If targetIndex < 0 Then
            Return
        End If

        Dim cardIndex As Integer = -1
        If _columns(targetIndex).Cards.Count > 0 Then
            cardIndex = Math.Min(Math.Max(0, _selectedCardIndex), _columns(targetIndex).Cards.Count - 1)
        End If

        SetSelection(targetIndex, cardIndex, shouldRaiseEvent:=True)
    End Sub

    ''' <summary>
    ''' With no card selected the move starts from row 0, so the first Down goes to row 1, not row
    ''' 0.
    ''' </summary>
    Private Sub MoveSelectionWithinColumn(delta As Integer)
        If _selectedColumnIndex < 0 OrElse _selectedColumnIndex >= _columns.Count Then
            Return
        End If

        Dim column As KanbanColumnState = _columns(_selectedColumnIndex)
        If column.Cards.Count = 0 Then
            Return
        End If

        Dim fromIndex As Integer = If(_selectedCardIndex < 0, 0, _selectedCardIndex)
        SetSelection(_selectedColumnIndex, DRAVOLIOKanbanBoardPolicy.ClampIndex(fromIndex + delta, column.Cards.Count), shouldRaiseEvent:=True)
    End Sub

#End Region

#Region "Selection"

    ''' <summary>
    ''' Change detection compares against the clamped values before NormalizeSelection runs. The
    ''' control repaints every time, but the event fires only on a real change when shouldRaiseEvent
    ''' is set.
    ''' </summary>
    Private Sub SetSelection(columnIndex As Integer, cardIndex As Integer, shouldRaiseEvent As Boolean)
        Dim normalizedColumn As Integer = DRAVOLIOKanbanBoardPolicy.ClampIndex(columnIndex, _columns.Count)
        Dim normalizedCard As Integer = -1
        If normalizedColumn >= 0 Then
            normalizedCard = DRAVOLIOKanbanBoardPolicy.ClampIndex(cardIndex, _columns(normalizedColumn).Cards.Count)
        End If

        Dim changed As Boolean = _selectedColumnIndex <> normalizedColumn OrElse _selectedCardIndex <> normalizedCard
        _selectedColumnIndex = normalizedColumn
        _selectedCardIndex = normalizedCard
        NormalizeSelection()
        InvalidateVisual()

        If changed AndAlso shouldRaiseEvent Then
            RaiseSelectedCardChangedSafe()
        End If
    End Sub

    ''' <summary>
    ''' Clamps both selection indices, clears the card index when no column is valid, and then
    ''' scrolls the column's cards and the column strip. It uses the last layout plan when available
    ''' and the policy defaults otherwise.
    ''' </summary>
    Private Sub NormalizeSelection()
        _selectedColumnIndex = DRAVOLIOKanbanBoardPolicy.ClampIndex(_selectedColumnIndex, _columns.Count)
        If _selectedColumnIndex >= 0 Then
            Dim column As KanbanColumnState = _columns(_selectedColumnIndex)
            _selectedCardIndex = DRAVOLIOKanbanBoardPolicy.ClampIndex(_selectedCardIndex, column.Cards.Count)
            If _lastLayoutPlan IsNot Nothing Then
                column.TopCardIndex = _lastLayoutPlan.EnsureVisibleCardIndex(_selectedCardIndex, column.TopCardIndex, column.Cards.Count)
            Else
                column.TopCardIndex = DRAVOLIOKanbanBoardPolicy.EnsureVisibleCardIndex(_selectedCardIndex, column.TopCardIndex, column.Cards.Count)
            End If
        Else
            _selectedCardIndex = -1
        End If

        If _lastLayoutPlan IsNot Nothing Then
            _leftColumnIndex = _lastLayoutPlan.EnsureVisibleColumnIndex(_selectedColumnIndex, _leftColumnIndex, _columns.Count)
        Else
            _leftColumnIndex = DRAVOLIOKanbanBoardPolicy.EnsureVisibleColumnIndex(_selectedColumnIndex, _leftColumnIndex, _columns.Count)
        End If
    End Sub

    Private Function GetSelectedColumn() As KanbanColumnState
        If _selectedColumnIndex < 0 OrElse _selectedColumnIndex >= _columns.Count Then
            Return Nothing
        End If

        Return _columns(_selectedColumnIndex)
    End Function

    Private Function GetSelectedCard() As KanbanCardState
        Dim column As KanbanColumnState = GetSelectedColumn()
        If column Is Nothing Then
            Return Nothing
        End If

        If _selectedCardIndex < 0 OrElse _selectedCardIndex >= column.Cards.Count Then
            Return Nothing
        End If

        Return column.Cards(_selectedCardIndex)
    End Function

    ''' <summary>
    ''' A column whose card count is within the plan's visible maximum never scrolls. The limit used
    ''' is the plan maximum, not the smaller number of cards that might fit in DrawColumn's space.
    ''' </summary>
    Private Function CanScrollColumnByWheel(columnIndex As Integer, delta As Integer) As Boolean
        If columnIndex < 0 OrElse columnIndex >= _columns.Count OrElse delta = 0 Then
            Return False
        End If

        Dim column As KanbanColumnState = _columns(columnIndex)
        Dim visibleCardCount As Integer = If(_lastLayoutPlan Is Nothing,
                                             KanbanBoardTokens.MaxVisibleCardsPerColumn,
                                             _lastLayoutPlan.MaxVisibleCardsPerColumn)
        If column Is Nothing OrElse column.Cards.Count <= visibleCardCount Then
            Return False
        End If

        Dim maxTopCardIndex As Integer = ResolveColumnMaxTop(column)
        If delta < 0 Then
            Return column.TopCardIndex < maxTopCardIndex
        End If

        If delta > 0 Then
            Return column.TopCardIndex > 0
        End If

        Return False
    End Function

    Private Function ResolveWheelColumnIndex(ptPx As SKPoint) As Integer
        Dim hoveredColumn As Integer = HitTestColumn(ptPx)
        If hoveredColumn >= 0 Then
            Return hoveredColumn
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Uses only the rectangles from the last render. Returns -1 when the left index already lies
    ''' at or past the last column, since no column is then on screen.
    ''' </summary>
    Private Function HitTestColumn(pt As SKPoint) As Integer
        If _columns.Count = 0 Then
            Return -1
        End If

        Dim visibleCount As Integer = Math.Min(If(_lastLayoutPlan Is Nothing, KanbanBoardTokens.MaxVisibleColumns,
                                                  _lastLayoutPlan.MaxVisibleColumns),
                                               _columns.Count - _leftColumnIndex)
        If visibleCount <= 0 Then
            Return -1
        End If

        For i As Integer = 0 To _columnRects.Count - 1
            If _columnRects(i).Contains(pt.X, pt.Y) Then
                Return _leftColumnIndex + i
            End If
        Next i

        Return -1
    End Function

    ''' <summary>
    ''' Returns the first recorded card rectangle that contains the point, in drawing order.
    ''' </summary>
    Private Function HitTestCard(pt As SKPoint) As KanbanCardHit
        For Each hit As KanbanCardHit In _cardHitRects
            If hit.Rect.Contains(pt.X, pt.Y) Then
                Return hit
            End If
        Next hit

        Return Nothing
    End Function

    ''' <summary>
    ''' Clears hover, press and drag state together, and repaints only if any of it was set.
    ''' </summary>
    Private Sub ResetPointerState()
        If _hoverColumnIndex >= 0 OrElse _hoverCardIndex >= 0 OrElse _pressedColumnIndex >= 0 OrElse _pressedCardIndex >= 0 OrElse _dragTargetColumnIndex >= 0 OrElse _draggingCard Then
            _hoverColumnIndex = -1
            _hoverCardIndex = -1
            _pressedColumnIndex = -1
            _pressedCardIndex = -1
            _dragTargetColumnIndex = -1
            _draggingCard = False
            InvalidateVisual()
        End If
    End Sub

#End Region

#Region "Utility"

    ''' <summary>
    ''' Shrinks the rectangle on all sides. An inset larger than half the size gives a negative
    ''' width or height, which is why callers check Width and Height against 1.
    ''' </summary>
    Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
        Return New SKRect(rect.Left + insetPx,
                          rect.Top + insetPx,
                          rect.Right - insetPx,
                          rect.Bottom - insetPx)
    End Function

#End Region

    ''' <summary>
    ''' Returns the default manifest; the board's current state is not consulted.
    ''' </summary>
    Friend Function CreateKanbanBoardReadinessManifest() As DRAVOLIOKanbanBoardReadinessManifest
        Return DRAVOLIOKanbanBoardReadinessManifest.CreateDefault()
    End Function

End Class
End Namespace
