' Draws a list view in four layouts: Details with a sortable, resizable column header, List, Tiles
' and a LargeIcon grid. It keeps items, columns, sort state and the selection in memory. Render
' works out the host, header, rail and rows rectangles from the pixel bounds, stores them in the
' _last*Px fields, passes the total content height to the scroll adapter and hands off to one draw
' path per mode. The mouse and keyboard overrides hit-test against those stored rectangles, so
' input only maps correctly after a Render. Sort state is drawn and reported but never applied to
' the items.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports SkiaSharp

Imports JalriRex.Animation
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.Input
Imports JalriRex.SkiaScroll
Imports JalriRex.Scroll
Imports JalriRex.Theming
Imports JalriRex.Types
Imports JalriRex.Values

Imports JalriRex.Components.ListPopup
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Rendering.Offscreen
Imports JalriRex.Scroll.Resolve
Imports JalriRex.Icons

Namespace JalriRex.Components

    ''' <summary>
    ''' Premium ListView-style component with a four-mode architecture:
    ''' Details, List, Tiles, and LargeIcon.
    ''' 
    ''' - owns a standalone scroll runtime
    ''' - owns layered surface rendering
    ''' - uses the shared list text pipeline
    ''' - supports keyboard and mouse wheel navigation
    '''
    ''' Details adds premium columns and a styled header while List remains the
    ''' compact single-column rendering path. Tiles and LargeIcon provide a tile
    ''' grid foundation with clipped visible-content scrolling.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOListView
        Inherits ControlsBase

        ' ---------------------------------------------------------------------
        ' Static architecture
        ' ---------------------------------------------------------------------

        Private Shared ReadOnly _rowContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(ListRendering.DRAVOLIOListRowContract))

        ''' <summary>
        ''' Both contracts are resolved in shared initializers, so an exception from either
        ''' resolution is raised from the type initializer the first time the class is used.
        ''' _rowContract drives row metrics, row layout and interaction overlays, while _contract
        ''' drives the surface radius and the layered shadow of the container.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOListView))

        ' ---------------------------------------------------------------------
        ' Data
        ' ---------------------------------------------------------------------

        Private ReadOnly _items As New List(Of DRAVOLIOListViewItem)()
        ''' <summary>
        ''' Columns are stored in actual order. The column layout engine maps between actual indices
        ''' and the visible order of drawn rectangles, so header and cell code translate with
        ''' GetActualColumnIndexFromVisibleIndex before indexing this list.
        ''' </summary>
        Private ReadOnly _columns As New List(Of DRAVOLIOListViewColumn)()

        ' ---------------------------------------------------------------------
        ' Rendering
        ' ---------------------------------------------------------------------

        Private ReadOnly _surface As New DRAVOLIOFrameSurfacePainter()
        ''' <summary>
        ''' Both surface painters live as long as the control and are released only in Dispose, each
        ''' in its own Try.
        ''' </summary>
        Private ReadOnly _shadow As New SurfaceShadowPainter()

        ''' <summary>
        ''' Built lazily by EnsureRuntime and rebuilt whenever the theme context carries a different
        ''' Typography instance. It stays Nothing until the first call that passes a ThemeContext,
        ''' so draw paths check it before use.
        ''' </summary>
        Private _rowPainter As ListRowPainter = Nothing

        ' ---------------------------------------------------------------------
        ' Scroll
        ' ---------------------------------------------------------------------

        Private _scroll As SkiaScrollAdapter = Nothing
        ''' <summary>
        ''' Holds the Typography the current row painter was built from. It is compared by
        ''' reference, so a new instance with identical settings still forces a rebuild.
        ''' </summary>
        Private _lastTypography As Typography = Nothing

        ' ---------------------------------------------------------------------
        ' Interaction
        ' ---------------------------------------------------------------------

        Private _hoverIndex As Integer = -1
        ''' <summary>
        ''' Hover and pressed indices use -1 for none. Pressed is set by a left press on a
        ''' selectable item and cleared on release, cancel or leave. In ResolveRowState it outranks
        ''' both selection and hover.
        ''' </summary>
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' Tracks scrollbar hover, dragging and rail presses against _lastRailRectPx, independently
        ''' of item hover and the column resize controller.
        ''' </summary>
        Private ReadOnly _scrollInteraction As New DRAVOLIOScrollInteractionController()
        ''' <summary>
        ''' Two separate trackers: item clicks are keyed by item index and resize-handle clicks by
        ''' column index. A double click on a header divider therefore never counts as an item
        ''' activation, and the reverse holds too.
        ''' </summary>
        Private ReadOnly _itemDoubleClick As New DRAVOLIODoubleClickTracker(Of Integer)()
        Private ReadOnly _headerResizeDoubleClick As New DRAVOLIODoubleClickTracker(Of Integer)()

        ' ---------------------------------------------------------------------
        ' Geometry memory
        ' ---------------------------------------------------------------------

        Private _lastHostRectPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Rectangles captured by the last Render, in device pixels. The mouse handlers, the hit
        ''' test service and the LargeIcon column count read them between frames. They stay empty
        ''' until a frame with usable bounds has been drawn, so hit tests find nothing before then.
        ''' </summary>
        Private _lastContentRectPx As SKRect = SKRect.Empty
        Private _lastRailRectPx As SKRect = SKRect.Empty
        Private _lastHeaderRectPx As SKRect = SKRect.Empty
        Private _lastRowsViewportPx As SKRect = SKRect.Empty

        ' ---------------------------------------------------------------------
        ' Mode / header state
        ' ---------------------------------------------------------------------

        Private _viewMode As DRAVOLIOListViewMode = DRAVOLIOListViewMode.List
        ''' <summary>
        ''' The HeaderHeightDip setter keeps this at 20 dip or more. Render turns it into pixels
        ''' only in Details mode with at least one column.
        ''' </summary>
        Private _headerHeightDip As Single = 32.0F
        Private ReadOnly _columnResize As New DRAVOLIOListViewColumnResizeController()
        ''' <summary>
        ''' Replaced, not updated in place, by each DrawHeader call. The resize controller and
        ''' DrawColumnResizeCue index it by visible column position.
        ''' </summary>
        Private _lastHeaderColumnRectsPx As New List(Of SKRect)()
        ''' <summary>
        ''' A value of -1 together with None means unsorted. SetSortState keeps the two in step by
        ''' forcing the index to -1 whenever the direction is None.
        ''' </summary>
        Private _sortColumnIndex As Integer = -1
        Private _sortDirection As DRAVOLIOListViewSortDirection = DRAVOLIOListViewSortDirection.None

        ' ---------------------------------------------------------------------
        ' Icon infrastructure
        ' ---------------------------------------------------------------------

        Private _ownsIconResolver As Boolean = False
        ''' <summary>
        ''' Holds a value only when the current resolver also raises IconChanged. It is kept
        ''' separately so the handler is removed from the same object it was added to, even after
        ''' _iconResolver changes.
        ''' </summary>
        Private _iconResolver As IMASIconResolver = Nothing
        Private _iconInvalidationSource As IMASIconInvalidationSource = Nothing
        ''' <summary>
        ''' The chrome mode picks both the viewport inset in ResolveViewportHostRect and which
        ''' container layers DrawContainer paints.
        ''' </summary>
        Private _chromeMode As DRAVOLIOListViewChromeMode = DRAVOLIOListViewChromeMode.Standalone
        ''' <summary>
        ''' Holds the primary index and the full set of selected indices. Every mutation goes
        ''' through it with IsItemEnabled as the filter, and its Boolean results decide whether
        ''' SelectedIndexChanged is raised and a repaint requested.
        ''' </summary>
        Private ReadOnly _selection As New DRAVOLIOListViewSelectionState()

        ' ---------------------------------------------------------------------
        ' Density defaults
        ' ---------------------------------------------------------------------

        Private _iconSizeMode As DRAVOLIOListTreeIconSizeMode = DRAVOLIOListTreeIconSizeMode.Large
        ''' <summary>
        ''' Row height and icon size start at the Large mode's tokens, so they match _iconSizeMode
        ''' before any setter has run.
        ''' </summary>
        Private _rowHeightDip As Single = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Large)
        Private _itemIconSizeDip As Single = CollectionTokens.IconSizeDip(DRAVOLIOListTreeIconSizeMode.Large)

        ' ---------------------------------------------------------------------
        ' Events
        ' ---------------------------------------------------------------------

        Public Event ColumnHeaderClicked As EventHandler(Of DRAVOLIOListViewColumnClickEventArgs)
        ''' <summary>
        ''' SelectedIndexChanged is raised for every change to the selected set, including Ctrl,
        ''' Shift, Ctrl+A and Escape changes that leave the primary index alone. ItemActivated
        ''' carries no item; the fluent OnItemActivated overload reads SelectedItem when the event
        ''' fires.
        ''' </summary>
        Public Event SelectedIndexChanged As EventHandler
        Public Event ItemActivated As EventHandler

        ''' <summary>
        ''' Order matters here. The old resolver is detached and, if this view owned it, disposed
        ''' before the new one is stored, so ownership never covers two resolvers at once. Passing
        ''' Nothing leaves DrawItemIcon on its built-in folder and file fallback.
        ''' </summary>
        Public Sub SetIconResolver(resolver As IMASIconResolver, ownsResolver As Boolean)
            DisposeOwnedIconResolver()

            _iconResolver = resolver
            _ownsIconResolver = ownsResolver
            AttachIconResolverEvents()
            InvalidateVisual()
        End Sub

        Public Property ChromeMode As DRAVOLIOListViewChromeMode
            Get
                Return _chromeMode
            End Get
            Set(value As DRAVOLIOListViewChromeMode)
                If _chromeMode <> value Then
                    _chromeMode = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public ReadOnly Property SortColumnIndex As Integer
            Get
                Return _sortColumnIndex
            End Get
        End Property

        Public ReadOnly Property SortDirection As DRAVOLIOListViewSortDirection
            Get
                Return _sortDirection
            End Get
        End Property

        ''' <summary>
        ''' Normalizes before comparing. Any index below -1 becomes -1, and a None direction always
        ''' clears the column, so (5, None) is stored as (-1, None). An index past the last column
        ''' is stored as given, and DrawHeader then shows no arrow because no drawn column maps to
        ''' it. When the normalized pair equals the current one, nothing is repainted.
        ''' </summary>
        Public Sub SetSortState(columnIndex As Integer,
                                direction As DRAVOLIOListViewSortDirection)
            If columnIndex < -1 Then columnIndex = -1

            If direction = DRAVOLIOListViewSortDirection.None Then
                columnIndex = -1
            End If

            If _sortColumnIndex = columnIndex AndAlso _sortDirection = direction Then
                Return
            End If

            _sortColumnIndex = columnIndex
            _sortDirection = direction
            InvalidateVisual()
        End Sub

        Public Sub ClearSortState()
            SetSortState(-1, DRAVOLIOListViewSortDirection.None)
        End Sub


        ''' <summary>
        ''' Both properties return the live lists themselves as read-only views, so a reference held
        ''' by a caller reflects later additions and clears.
        ''' </summary>
        Public ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOListViewItem)
            Get
                Return _items
            End Get
        End Property

        Public ReadOnly Property Columns As IReadOnlyList(Of DRAVOLIOListViewColumn)
            Get
                Return _columns
            End Get
        End Property

        Public Property ViewMode As DRAVOLIOListViewMode
            Get
                Return _viewMode
            End Get
            Set(value As DRAVOLIOListViewMode)
                ' Switching mode drops any column resize in progress and restores the default
                ' cursor, since resize handles only exist in Details. Selection, items and columns
                ' are kept across the switch.
                If _viewMode = value Then Return

                _viewMode = value
                _columnResize.Reset()
                ResetResizeCursor()
                InvalidateVisual()
            End Set
        End Property

        Public Property HeaderHeightDip As Single
            Get
                Return _headerHeightDip
            End Get
            Set(value As Single)
                ' NaN, infinity and values under 20 fall back to the 32 dip default rather than
                ' being raised to 20. So 18 yields 32 while 24 is kept. Changes smaller than
                ' 0.0001 are ignored to avoid repaints that would change nothing.
                Dim clamped As Single = value
                If Single.IsNaN(clamped) OrElse Single.IsInfinity(clamped) OrElse clamped < 20.0F Then
                    clamped = 32.0F
                End If

                If Math.Abs(_headerHeightDip - clamped) < 0.0001F Then Return

                _headerHeightDip = clamped
                InvalidateVisual()
            End Set
        End Property

        Public Property IconSizeMode As DRAVOLIOListTreeIconSizeMode
            Get
                Return _iconSizeMode
            End Get
            Set(value As DRAVOLIOListTreeIconSizeMode)
                ' Changing the size mode overwrites RowHeightDip and ItemIconSizeDip with that
                ' mode's token values. Custom sizes must therefore be set after the mode, not
                ' before, or they are lost.
                Dim normalized = CollectionTokens.NormalizeMode(value)
                If _iconSizeMode = normalized Then Return

                _iconSizeMode = normalized
                _rowHeightDip = CollectionTokens.RowHeightDip(normalized)
                _itemIconSizeDip = CollectionTokens.IconSizeDip(normalized)
                InvalidateVisual()
            End Set
        End Property

        Public Property RowHeightDip As Single
            Get
                Return _rowHeightDip
            End Get
            Set(value As Single)
                ' The clamp depends on the current icon size mode, which is one more reason to set
                ' IconSizeMode before RowHeightDip.
                Dim clamped = CollectionTokens.ClampRowHeightDip(value, _iconSizeMode, 28.0F)
                If Math.Abs(_rowHeightDip - clamped) < 0.0001F Then Return

                _rowHeightDip = clamped
                InvalidateVisual()
            End Set
        End Property

        Public Property ItemIconSizeDip As Single
            Get
                Return _itemIconSizeDip
            End Get
            Set(value As Single)
                ' Clamped for the current mode here, and clamped again by GetItemIconSizeDip at
                ' draw time. Tiles and LargeIcon ignore this value and use fixed 44 and 64 dip
                ' icons.
                Dim clamped = CollectionTokens.ClampIconSizeDip(value, _iconSizeMode)
                If Math.Abs(_itemIconSizeDip - clamped) < 0.0001F Then Return

                _itemIconSizeDip = clamped
                InvalidateVisual()
            End Set
        End Property

        Public Property IconResolver As IMASIconResolver
            Get
                Return _iconResolver
            End Get
            Set(value As IMASIconResolver)
                ' The property form never takes ownership. Use SetIconResolver or WithIconResolver
                ' with ownsResolver True if Dispose should release the resolver.
                SetIconResolver(value, False)
            End Set
        End Property

        ''' <summary>
        ''' Clears every piece of state that refers to column indices, including sort state, the
        ''' remembered header rectangles and resize double-click memory. This keeps stale indices
        ''' away from the resize controller and the sort arrow.
        ''' </summary>
        Public Sub ClearColumns()
            _columns.Clear()
            _lastHeaderColumnRectsPx.Clear()
            _columnResize.Reset()
            ResetHeaderResizeClickMemory()
            ClearSortState()
            ResetResizeCursor()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Appending keeps all existing column indices valid, so sort and resize state need no
        ''' reset here.
        ''' </summary>
        Public Function AddColumn(text As String, widthDip As Single) As DRAVOLIOListViewColumn
            Dim column = New DRAVOLIOListViewColumn(text, widthDip)
            _columns.Add(column)
            InvalidateVisual()
            Return column
        End Function

        Public Sub AddColumn(column As DRAVOLIOListViewColumn)
            ' A Nothing column is ignored silently rather than stored.
            If column Is Nothing Then Return
            _columns.Add(column)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Resets all index-based interaction state, because the old indices no longer name any
        ''' item. The selection is cleared without raising SelectedIndexChanged, even when items
        ''' were selected before.
        ''' </summary>
        Public Sub ClearItems()
            _items.Clear()
            _hoverIndex = -1
            _pressedIndex = -1
            ResetItemClickMemory()
            _selection.Clear()
            CancelScrollInteraction()
            _columnResize.CancelInteraction()
            ResetResizeCursor()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Adding changes neither selection nor hover, since existing indices still point at the
        ''' same items.
        ''' </summary>
        Public Function AddItem(text As String) As DRAVOLIOListViewItem
            Dim item = New DRAVOLIOListViewItem(text)
            _items.Add(item)
            InvalidateVisual()
            Return item
        End Function

        Public Sub AddItem(item As DRAVOLIOListViewItem)
            If item Is Nothing Then Return
            _items.Add(item)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Replaces the whole list. Entries that are Nothing are skipped, and a Nothing sequence
        ''' leaves the view empty. ClearItems has already cleared the selection, so no old index
        ''' survives the swap.
        ''' </summary>
        Public Sub SetItemsFrom(items As IEnumerable(Of DRAVOLIOListViewItem))
            ClearItems()

            If items Is Nothing Then
                InvalidateVisual()
                Return
            End If

            For Each item In items
                If item Is Nothing Then Continue For
                _items.Add(item)
            Next

            _selection.NormalizeAfterItemsChanged(_items.Count)

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Uses the list's own search, so if the same instance was added twice, the first position
        ''' is returned.
        ''' </summary>
        Public Function IndexOfItem(item As DRAVOLIOListViewItem) As Integer
            If item Is Nothing Then Return -1
            Return _items.IndexOf(item)
        End Function

        Public Shared Function Create() As DRAVOLIOListView
            Return New DRAVOLIOListView()
        End Function

        ''' <summary>
        ''' Names the same mode, chrome and size mode as the field defaults, so the result is
        ''' configured like a plain Create.
        ''' </summary>
        Public Shared Function [Default]() As DRAVOLIOListView
            Return Create() _
                .WithViewMode(DRAVOLIOListViewMode.List) _
                .WithChrome(DRAVOLIOListViewChromeMode.Standalone) _
                .WithIconSizeMode(DRAVOLIOListTreeIconSizeMode.Large)
        End Function

        Public Function SetBounds(bounds As SKRect) As DRAVOLIOListView
            BoundsLogical = bounds
            Return Me
        End Function

        Public Function WithBounds(bounds As SKRect) As DRAVOLIOListView
            Return SetBounds(bounds)
        End Function

        Public Function WithBounds(x As Single,
                                   y As Single,
                                   width As Single,
                                   height As Single) As DRAVOLIOListView
            ' Negative sizes collapse to zero. WithBounds(10, 20, -5, 30) gives a rectangle from x
            ' 10 to x 10, which Render then skips as too small to draw.
            BoundsLogical = New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height))
            Return Me
        End Function

        Public Function WithViewMode(mode As DRAVOLIOListViewMode) As DRAVOLIOListView
            ViewMode = mode
            Return Me
        End Function

        Public Function WithDetailsView() As DRAVOLIOListView
            Return WithViewMode(DRAVOLIOListViewMode.Details)
        End Function

        Public Function WithListView() As DRAVOLIOListView
            Return WithViewMode(DRAVOLIOListViewMode.List)
        End Function

        Public Function WithTilesView() As DRAVOLIOListView
            Return WithViewMode(DRAVOLIOListViewMode.Tiles)
        End Function

        Public Function WithLargeIconsView() As DRAVOLIOListView
            Return WithViewMode(DRAVOLIOListViewMode.LargeIcon)
        End Function

        Public Function WithChrome(mode As DRAVOLIOListViewChromeMode) As DRAVOLIOListView
            ChromeMode = mode
            Return Me
        End Function

        Public Function StandaloneChrome() As DRAVOLIOListView
            Return WithChrome(DRAVOLIOListViewChromeMode.Standalone)
        End Function

        Public Function EmbeddedChrome() As DRAVOLIOListView
            Return WithChrome(DRAVOLIOListViewChromeMode.Embedded)
        End Function

        Public Function TransparentChrome() As DRAVOLIOListView
            Return WithChrome(DRAVOLIOListViewChromeMode.Transparent)
        End Function

        Public Function WithHeaderHeight(valueDip As Single) As DRAVOLIOListView
            HeaderHeightDip = valueDip
            Return Me
        End Function

        Public Function WithIconSizeMode(mode As DRAVOLIOListTreeIconSizeMode) As DRAVOLIOListView
            IconSizeMode = mode
            Return Me
        End Function

        Public Function WithRowHeight(valueDip As Single) As DRAVOLIOListView
            RowHeightDip = valueDip
            Return Me
        End Function

        Public Function WithItemIconSize(valueDip As Single) As DRAVOLIOListView
            ItemIconSizeDip = valueDip
            Return Me
        End Function

        Public Function WithIconResolver(resolver As IMASIconResolver,
                                         Optional ownsResolver As Boolean = False) As DRAVOLIOListView
            SetIconResolver(resolver, ownsResolver)
            Return Me
        End Function

        ''' <summary>
        ''' Replaces rather than appends. A Nothing sequence leaves the view without columns, and
        ''' Nothing entries in the sequence are dropped by AddColumn.
        ''' </summary>
        Public Function WithColumns(columns As IEnumerable(Of DRAVOLIOListViewColumn)) As DRAVOLIOListView
            ClearColumns()

            If columns IsNot Nothing Then
                For Each c In columns
                    AddColumn(c)
                Next
            End If

            Return Me
        End Function

        Public Function AddColumnFluent(text As String, widthDip As Single) As DRAVOLIOListView
            AddColumn(text, widthDip)
            Return Me
        End Function

        Public Function AddColumnFluent(column As DRAVOLIOListViewColumn) As DRAVOLIOListView
            AddColumn(column)
            Return Me
        End Function

        Public Function ClearColumnsFluent() As DRAVOLIOListView
            ClearColumns()
            Return Me
        End Function

        Public Function WithSort(columnIndex As Integer,
                                 direction As DRAVOLIOListViewSortDirection) As DRAVOLIOListView
            SetSortState(columnIndex, direction)
            Return Me
        End Function

        Public Function WithoutSort() As DRAVOLIOListView
            ClearSortState()
            Return Me
        End Function

        Public Function WithItems(items As IEnumerable(Of DRAVOLIOListViewItem)) As DRAVOLIOListView
            SetItemsFrom(items)
            Return Me
        End Function

        ''' <summary>
        ''' Replaces the items, unlike AddTextRange, which appends to the existing list.
        ''' </summary>
        Public Function WithTextItems(items As IEnumerable(Of String)) As DRAVOLIOListView
            ClearItems()

            If items IsNot Nothing Then
                For Each text In items
                    AddItem(text)
                Next
            End If

            Return Me
        End Function

        Public Function Add(text As String) As DRAVOLIOListView
            AddItem(text)
            Return Me
        End Function

        Public Function Add(item As DRAVOLIOListViewItem) As DRAVOLIOListView
            AddItem(item)
            Return Me
        End Function

        Public Function AddRange(items As IEnumerable(Of DRAVOLIOListViewItem)) As DRAVOLIOListView
            If items IsNot Nothing Then
                For Each item In items
                    AddItem(item)
                Next
            End If

            Return Me
        End Function

        Public Function AddTextRange(items As IEnumerable(Of String)) As DRAVOLIOListView
            If items IsNot Nothing Then
                For Each text In items
                    AddItem(text)
                Next
            End If

            Return Me
        End Function

        ''' <summary>
        ''' In Details, group headers are drawn as caption rows with a divider and no state.
        ''' ResolveItemRowHeightPx gives them a fixed 30 dip height.
        ''' </summary>
        Public Function AddGroupHeader(text As String) As DRAVOLIOListView
            AddItem(DRAVOLIOListViewItem.CreateGroupHeader(text))
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOListView
            ClearItems()
            Return Me
        End Function

        Public Function SelectIndex(index As Integer) As DRAVOLIOListView
            SelectedIndex = index
            Return Me
        End Function

        ''' <summary>
        ''' Requests index 0 even if that item is not selectable. The selection state judges the
        ''' request with IsItemEnabled, so for a non-selectable first item the outcome is left to
        ''' SetSingle.
        ''' </summary>
        Public Function SelectFirstItem() As DRAVOLIOListView
            If _items.Count > 0 Then
                SelectedIndex = 0
            Else
                SelectedIndex = -1
            End If
            Return Me
        End Function

        Public Function ClearSelection() As DRAVOLIOListView
            SelectedIndex = -1
            Return Me
        End Function

        Public Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOListView
            If handler IsNot Nothing Then AddHandler SelectedIndexChanged, handler
            Return Me
        End Function

        Public Function OnSelectionChanged(action As Action(Of DRAVOLIOListView, Integer, DRAVOLIOListViewItem)) As DRAVOLIOListView
            If action Is Nothing Then
                Return Me
            End If

            ' The lambda reads SelectedIndex and SelectedItem when the event fires, not when the
            ' handler is attached. Handlers added this way cannot be removed later, because the
            ' lambda instance is not kept anywhere.
            AddHandler SelectedIndexChanged, Sub(sender, e) action.Invoke(Me, SelectedIndex, SelectedItem)
            Return Me
        End Function

        Public Function OnItemActivated(handler As EventHandler) As DRAVOLIOListView
            If handler IsNot Nothing Then AddHandler ItemActivated, handler
            Return Me
        End Function

        Public Function OnItemActivated(action As Action(Of DRAVOLIOListView, DRAVOLIOListViewItem)) As DRAVOLIOListView
            If action Is Nothing Then
                Return Me
            End If

            AddHandler ItemActivated, Sub(sender, e) action.Invoke(Me, SelectedItem)
            Return Me
        End Function

        Public Function OnColumnHeaderClicked(handler As EventHandler(Of DRAVOLIOListViewColumnClickEventArgs)) As DRAVOLIOListView
            If handler IsNot Nothing Then AddHandler ColumnHeaderClicked, handler
            Return Me
        End Function

        Public Function OnColumnHeaderClicked(action As Action(Of DRAVOLIOListView, Integer, DRAVOLIOListViewSortDirection)) As DRAVOLIOListView
            If action Is Nothing Then
                Return Me
            End If

            ' Event arguments that are Nothing are ignored instead of being passed to the action.
            AddHandler ColumnHeaderClicked,
                Sub(sender, e)
                    If e IsNot Nothing Then
                        action.Invoke(Me, e.ColumnIndex, e.Direction)
                    End If
                End Sub
            Return Me
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Always detaches first, so repeated calls never stack duplicate IconChanged handlers on
        ''' the same source.
        ''' </summary>
        Private Sub AttachIconResolverEvents()
            DetachIconResolverEvents()

            _iconInvalidationSource = TryCast(_iconResolver, IMASIconInvalidationSource)
            If _iconInvalidationSource IsNot Nothing Then
                AddHandler _iconInvalidationSource.IconChanged, AddressOf OnIconChanged
            End If
        End Sub

        ''' <summary>
        ''' Errors while removing the handler are swallowed, and the source is forgotten either way.
        ''' A failing source therefore cannot block a resolver swap or Dispose.
        ''' </summary>
        Private Sub DetachIconResolverEvents()
            If _iconInvalidationSource IsNot Nothing Then
                Try
                    RemoveHandler _iconInvalidationSource.IconChanged, AddressOf OnIconChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DetachIconResolverEvents")
                End Try

                _iconInvalidationSource = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Any icon change triggers a full repaint. The resolver is asked again for each drawn item
        ''' during the next Render.
        ''' </summary>
        Private Sub OnIconChanged(sender As Object, e As EventArgs)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A resolver the view does not own is only forgotten, never disposed. An owned one is
        ''' disposed with errors swallowed. In both cases _iconResolver ends up as Nothing.
        ''' </summary>
        Private Sub DisposeOwnedIconResolver()
            DetachIconResolverEvents()

            If Not _ownsIconResolver Then
                _iconResolver = Nothing
                Return
            End If

            Dim disposable = TryCast(_iconResolver, IDisposable)
            If disposable IsNot Nothing Then
                Try
                    disposable.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DisposeOwnedIconResolver")
                End Try
            End If

            _iconResolver = Nothing
        End Sub

        ' ---------------------------------------------------------------------
        ' Runtime helpers
        ' ---------------------------------------------------------------------

        Private Sub EnsureRuntime(ctx As ThemeContext)
            ' Lazily builds the runtime shared by the draw and input paths. A Nothing context is a
            ' no-op that leaves _scroll and _rowPainter as they were, possibly Nothing, which is
            ' why callers guard against both. The scroll adapter is created once, with
            ' InvalidateVisual as its repaint callback, and afterwards only refreshed with the new
            ' theme context.
            If ctx Is Nothing Then Return

            If _scroll Is Nothing Then
                _scroll = ScrollFactory.Create(ctx, AddressOf InvalidateVisual, 10.0F, 36.0F)
            Else
                _scroll.UpdateThemeContext(ctx)
            End If

            ' The row painter is tied to one Typography instance. When the context carries a
            ' different instance, the old painter is disposed, with failures swallowed, and a new
            ' one is built, so row text metrics follow theme changes.
            If _rowPainter Is Nothing OrElse Not Object.ReferenceEquals(_lastTypography, ctx.Typography) Then
                Try
                    _rowPainter?.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "EnsureRuntime")
                End Try

                _rowPainter = New ListRowPainter(ctx.Typography)
                _lastTypography = ctx.Typography
            End If
        End Sub

        ''' <summary>
        ''' Clamps an index to the item range. With 5 items, 9 maps to 4 and -3 maps to -1; on an
        ''' empty list every index maps to -1.
        ''' </summary>
        Private Function NormalizeIndex(index As Integer) As Integer
            If _items.Count <= 0 Then Return -1
            If index < 0 Then Return -1
            If index >= _items.Count Then Return _items.Count - 1
            Return index
        End Function

        ''' <summary>
        ''' Text callback for ListRenderEngine. Out-of-range indices and Nothing text both yield an
        ''' empty string, so the row renderer never receives Nothing.
        ''' </summary>
        Private Function GetItemText(index As Integer) As String
            If index < 0 OrElse index >= _items.Count Then
                Return String.Empty
            End If

            Return If(_items(index).Text, String.Empty)
        End Function

        Private Sub CancelScrollInteraction()
            _scrollInteraction.Cancel(_scroll)
        End Sub

        Private Shared Function Clamp01(v As Single) As Single
            ' NaN and the infinities map to 0 before the range checks, because every comparison
            ' with NaN is false and would otherwise let it through unchanged.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        Private Sub ResetItemClickMemory()
            _itemDoubleClick.Reset()
        End Sub

        Private Sub ResetHeaderResizeClickMemory()
            _headerResizeDoubleClick.Reset()
        End Sub

        ''' <summary>
        ''' Drops transient pointer state when the control leaves its host. Selection and items are
        ''' kept, and no repaint is requested.
        ''' </summary>
        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            CancelScrollInteraction()
            _columnResize.CancelInteraction()
            _pressedIndex = -1
            _hoverIndex = -1
            ResetResizeCursor()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As ThemeContext)
            ' Clears every transient pointer state (press, hover, scrollbar interaction and column
            ' resize) but keeps the selection. A repaint is requested only if something was
            ' actually cleared; the cursor is reset either way.
            Dim changed As Boolean = False

            If _pressedIndex <> -1 Then
                _pressedIndex = -1
                changed = True
            End If

            If _hoverIndex <> -1 Then
                _hoverIndex = -1
                changed = True
            End If

            If _scrollInteraction.Cancel(_scroll) Then
                changed = True
            End If

            If _columnResize.IsDragging OrElse _columnResize.HoverColumnIndex <> -1 Then
                _columnResize.CancelInteraction()
                changed = True
            End If

            ResetResizeCursor()

            If changed Then
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As ThemeContext)
            ' Losing focus is handled like a mouse cancel, so a drag interrupted by a focus change
            ' cannot stay latched.
            OnMouseCancel(ctx)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' The owned resolver is released first, which also detaches its IconChanged
                ' handler. Each painter is then disposed in its own Try, so one failing Dispose
                ' does not leave the others alive.
                DisposeOwnedIconResolver()

                Try
                    _surface.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
                End Try

                Try
                    _shadow.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
                End Try

                Try
                    _rowPainter?.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
                End Try

                Try
                    _scroll?.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
                End Try

                ' Clearing the fields means a later EnsureRuntime call rebuilds fresh objects
                ' rather than reusing disposed ones.
                _rowPainter = Nothing
                _scroll = Nothing
                _lastTypography = Nothing
            End If

            MyBase.Dispose(disposing)
        End Sub

        ' ---------------------------------------------------------------------
        ' Interaction overrides
        ' ---------------------------------------------------------------------

        Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
            ' EnsureRuntime runs first so _scroll exists for the scrollbar test. An active column
            ' drag takes the move exclusively and returns early, so item hover and scrollbar hover
            ' are frozen while a column is resized.
            EnsureRuntime(ctx)

            If _columnResize.IsDragging Then
                If _columnResize.UpdateDrag(_columns, PixelSnap.SafeDpi(ctx.Dpi), ptPx) Then
                    InvalidateVisual()
                End If

                UpdateResizeCursor()

                Return
            End If

            ' Resize handles only exist in Details. In other modes any leftover handle hover is
            ' cleared, with a repaint when ClearHoverOnly reports a change.
            If _viewMode = DRAVOLIOListViewMode.Details Then
                If _columnResize.UpdateHover(_lastHeaderRectPx, _lastHeaderColumnRectsPx, _columns, PixelSnap.SafeDpi(ctx.Dpi), ptPx) Then
                    InvalidateVisual()
                End If
            ElseIf _columnResize.ClearHoverOnly() Then
                InvalidateVisual()
            End If

            UpdateResizeCursor()

            ' The scrollbar gets the move before item hover. When it consumes the move,
            ' HandleScrollbarMove has already cleared _hoverIndex.
            If HandleScrollbarMove(ptPx) Then
                Return
            End If

            ' Items that are Nothing or not selectable never show hover, so the pointer over one
            ' of them behaves like empty space.
            Dim index = HitTestItemIndex(ctx, ptPx)
            If index >= 0 AndAlso index < _items.Count Then
                If _items(index) Is Nothing OrElse Not _items(index).IsSelectable Then
                    index = -1
                End If
            End If

            If _hoverIndex <> index Then
                _hoverIndex = index
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            EnsureRuntime(ctx)

            ' For the left button, stages are tried in this order: resize handle double click,
            ' resize drag start, sortable header click, scrollbar, then items. Each stage that
            ' consumes the press returns True, and _pressedIndex is cleared where an earlier item
            ' press might otherwise linger.
            If button = CInt(MouseButtons.Left) Then
                If _viewMode = DRAVOLIOListViewMode.Details Then
                    Dim resizeHit = _columnResize.HitTest(_lastHeaderRectPx, _lastHeaderColumnRectsPx, _columns, PixelSnap.SafeDpi(ctx.Dpi), ptPx)

                    If resizeHit.IsValid Then
                        ' A second press on the same column's handle, as judged by the tracker,
                        ' auto-fits that column instead of starting a drag. The press is consumed
                        ' even when AutoFitColumn reports no width change.
                        If _headerResizeDoubleClick.IsDoubleClick(resizeHit.ColumnIndex, ptPx) Then
                            If AutoFitColumn(resizeHit.ColumnIndex, ctx) Then
                                InvalidateVisual()
                            End If

                            _pressedIndex = -1
                            UpdateResizeCursor()

                            Return True
                        End If

                        ' A drag starts only when BeginDrag accepts the hit. Otherwise the press
                        ' falls through to the header sort test and the item tests.
                        If _columnResize.BeginDrag(_lastHeaderRectPx, _lastHeaderColumnRectsPx, _columns, PixelSnap.SafeDpi(ctx.Dpi), ptPx) Then
                            _pressedIndex = -1
                            UpdateResizeCursor()
                            InvalidateVisual()

                            Return True
                        End If
                    End If

                    Dim headerIndex = HitTestHeaderColumnIndex(ptPx, PixelSnap.SafeDpi(ctx.Dpi))
                    If headerIndex >= 0 AndAlso headerIndex < _columns.Count Then
                        Dim headerColumn = _columns(headerIndex)

                        ' Sort cycle: a different column starts at Ascending, while the same
                        ' column flips Ascending to Descending and anything else back to
                        ' Ascending. Clicking column 2 three times gives Ascending, Descending,
                        ' Ascending; clicks never produce None. The state is stored before the
                        ' event fires, so handlers see the new values. Clicks on non-sortable
                        ' headers fall through.
                        If headerColumn IsNot Nothing AndAlso headerColumn.Sortable Then
                            Dim nextDirection As DRAVOLIOListViewSortDirection

                            If _sortColumnIndex <> headerIndex Then
                                nextDirection = DRAVOLIOListViewSortDirection.Ascending
                            Else
                                If _sortDirection = DRAVOLIOListViewSortDirection.Ascending Then
                                    nextDirection = DRAVOLIOListViewSortDirection.Descending
                                Else
                                    nextDirection = DRAVOLIOListViewSortDirection.Ascending
                                End If
                            End If

                            SetSortState(headerIndex, nextDirection)
                            RaiseEvent ColumnHeaderClicked(Me, New DRAVOLIOListViewColumnClickEventArgs(headerIndex, nextDirection))
                            UpdateResizeCursor()

                            Return True
                        End If
                    End If
                End If

                ' Scrollbar presses are only handled for the left button. Right presses go
                ' straight to the item test below.
                If HandleScrollbarMouseDown(ptPx, ctx.Dpi) Then
                    UpdateResizeCursor()
                    Return True
                End If
            End If

            Dim clickedIndex = HitTestItemIndex(ctx, ptPx)
            ' A right click selects the item under the pointer unless it is already the primary
            ' selection. Right-clicking the primary item keeps a multi-selection intact, while
            ' right-clicking another selected item collapses the selection to that item. Right
            ' clicks on empty space or on non-selectable items return False and leave the
            ' selection alone.
            If button = CInt(MouseButtons.Right) Then
                If clickedIndex >= 0 AndAlso clickedIndex < _items.Count AndAlso _items(clickedIndex) IsNot Nothing AndAlso _items(clickedIndex).IsSelectable Then
                    If Not _selection.IsSelected(clickedIndex) OrElse SelectedIndex <> clickedIndex Then
                        If SelectSingle(clickedIndex) Then
                            EnsureSelectedVisible()
                            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                            InvalidateVisual()
                        End If
                    End If

                    Return True
                End If

                Return False
            End If

            ' Middle and extra buttons are not handled.
            If button <> CInt(MouseButtons.Left) Then Return False

            ' A left press on empty space clears the selection and forgets the last item click, so
            ' a later click on an item cannot pair with an earlier one into a double click. The
            ' return value reports whether anything was cleared.
            If clickedIndex < 0 Then
                _pressedIndex = -1

                Dim cleared As Boolean = _selection.Clear()
                ResetItemClickMemory()

                If cleared Then
                    RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If

                UpdateResizeCursor()
                Return cleared
            End If

            ' Pressing an item that is Nothing or not selectable returns False and leaves the
            ' selection unchanged.
            If _items(clickedIndex) Is Nothing OrElse Not _items(clickedIndex).IsSelectable Then
                _pressedIndex = -1
                UpdateResizeCursor()
                Return False
            End If

            _pressedIndex = clickedIndex

            ' Modifier keys are read from the global keyboard state at the moment of the press.
            ' Shift wins over Ctrl, so Ctrl+Shift+click extends a range instead of toggling.
            Dim ctrlDown As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
            Dim shiftDown As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

            Dim selectionChanged As Boolean

            If shiftDown Then
                selectionChanged = SelectRange(clickedIndex)
            ElseIf ctrlDown Then
                selectionChanged = ToggleSelection(clickedIndex)
            Else
                selectionChanged = SelectSingle(clickedIndex)
            End If

            ' Any change to the selected set raises SelectedIndexChanged, not only a change of the
            ' primary index. The repaint happens regardless, because _pressedIndex now marks this
            ' row.
            If selectionChanged Then
                EnsureSelectedVisible()
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            End If

            UpdateResizeCursor()
            InvalidateVisual()

            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            EnsureRuntime(ctx)

            ' Ending a column drag consumes the release, so it never also counts as an item click.
            ' If EndDrag reports False, the release continues down the normal path.
            If button = CInt(MouseButtons.Left) AndAlso _columnResize.IsDragging Then
                If _columnResize.EndDrag() Then
                    UpdateResizeCursor()
                    InvalidateVisual()
                    Return True
                End If
            End If

            Dim changed As Boolean = False

            If button = CInt(MouseButtons.Left) Then
                If _scrollInteraction.HandleMouseUp(_scroll) Then
                    changed = True
                End If
            End If

            If button <> CInt(MouseButtons.Left) Then
                If changed Then InvalidateVisual()
                Return changed
            End If

            ' The pending press is consumed exactly once, here. Activation needs the release to
            ' land on the same selectable item as the press, and the tracker must see it as the
            ' second click on that index. A release elsewhere forgets the click, so it cannot pair
            ' later.
            Dim pressed = _pressedIndex
            _pressedIndex = -1

            If pressed >= 0 Then
                Dim current = HitTestItemIndex(ctx, ptPx)
                If current = pressed AndAlso current < _items.Count AndAlso _items(current) IsNot Nothing AndAlso _items(current).IsSelectable Then
                    If _itemDoubleClick.IsDoubleClick(current, ptPx) Then
                        RaiseEvent ItemActivated(Me, EventArgs.Empty)
                    End If
                Else
                    ResetItemClickMemory()
                End If

                ' Returns True whenever a press was pending, because clearing _pressedIndex
                ' changes how that row looks.
                changed = True
            End If

            UpdateResizeCursor()

            If changed Then InvalidateVisual()
            Return changed
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
            Dim changed As Boolean = False

            ' Leaving the control keeps an active column drag and an active scrollbar drag alive,
            ' so a drag that strays outside can still finish on release. Only hover, idle press
            ' state and idle scrollbar hover are dropped.
            If Not _columnResize.IsDragging AndAlso _columnResize.HoverColumnIndex <> -1 Then
                _columnResize.ClearHoverOnly()
                changed = True
            End If

            If _hoverIndex <> -1 Then
                _hoverIndex = -1
                changed = True
            End If

            If Not _scrollInteraction.IsDragging AndAlso _pressedIndex <> -1 Then
                _pressedIndex = -1
                changed = True
            End If

            If Not _scrollInteraction.IsDragging AndAlso _scrollInteraction.HandleMouseLeave(_scroll) Then
                changed = True
            End If

            ResetResizeCursor()

            If changed Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' The wheel delta goes to the adapter together with the current mode's step in pixels. The
        ''' adapter decides whether the offset changed, and InvalidateVisual runs only when it did.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As ThemeContext, delta As Integer, ptPx As SKPoint)
            EnsureRuntime(ctx)
            If _scroll Is Nothing Then Return

            Dim stepPx = ResolveScrollStepPx(PixelSnap.SafeDpi(ctx.Dpi))
            If _scroll.MouseWheel(delta, stepPx) Then
                InvalidateVisual()
            End If
        End Sub

        Private Function HandleScrollbarMove(ptPx As SKPoint) As Boolean
            ' wasHover is captured before the move, so entering or leaving the rail still repaints
            ' even when the controller does not consume the move.
            Dim wasHover As Boolean = _scrollInteraction.IsHover

            If _scrollInteraction.HandleMove(_scroll, _lastRailRectPx, ptPx) Then
                _hoverIndex = -1
                InvalidateVisual()
                Return True
            End If

            If wasHover <> _scrollInteraction.IsHover Then
                InvalidateVisual()
            End If

            Return False
        End Function

        Private Function HandleScrollbarMouseDown(ptPx As SKPoint, dpi As Single) As Boolean
            ' The controller receives the same per-mode step the wheel uses, so both scrolling
            ' inputs share one unit size.
            Dim dpiSafe As Single = PixelSnap.SafeDpi(dpi)
            Dim stepPx As Single = ResolveScrollStepPx(dpiSafe)

            If _scrollInteraction.HandleMouseDown(_scroll, _lastRailRectPx, ptPx, stepPx, 0.9F) Then
                _hoverIndex = -1
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Step sizes per mode at dpi 1.5: LargeIcon uses the 120 dip tile height (180 px), Tiles
        ''' at least 102 px from the 68 dip minimum, and other modes the row height, so 36 dip
        ''' becomes 54 px. Invalid dpi values fall back to 1.
        ''' </summary>
        Private Function ResolveScrollStepPx(dpi As Single) As Single
            Dim safeDpi As Single = dpi
            If safeDpi <= 0.0F OrElse Single.IsNaN(safeDpi) OrElse Single.IsInfinity(safeDpi) Then
                safeDpi = 1.0F
            End If

            Select Case _viewMode
                Case DRAVOLIOListViewMode.LargeIcon
                    Return ResolveLargeIconTileSize(safeDpi).Height
                Case DRAVOLIOListViewMode.Tiles
                    Return ResolveTileRowHeight(safeDpi)
                Case Else
                    Return Math.Max(1.0F, _rowHeightDip * safeDpi)
            End Select
        End Function

        Protected Overrides Function OnKeyDown(ctx As ThemeContext, keyCode As Keys) As Boolean
            ' An empty list consumes no keys. With no selection, current starts at the first
            ' selectable item, which gives navigation a starting point.
            If _items.Count <= 0 Then Return False

            Dim current = SelectedIndex
            If current < 0 Then current = FindNextSelectable(0)

            Select Case keyCode
                Case Keys.Up
                    ' Up with no selection searches before the first selectable item, finds
                    ' nothing and returns False. It only moves once something is selected.
                    current = FindKeyboardTargetIndex(current, -1, vertical:=True)
                    If current >= 0 Then
                        SelectedIndex = current
                        Return True
                    End If

                Case Keys.Down
                    ' Down with no selection selects current itself, the first selectable item,
                    ' instead of skipping past it.
                    current = If(SelectedIndex < 0, current, FindKeyboardTargetIndex(current, 1, vertical:=True))
                    If current >= 0 Then
                        SelectedIndex = current
                        Return True
                    End If

                Case Keys.Left
                    ' Left and Right navigate only in LargeIcon. In other modes they drop out of
                    ' the Select and return False.
                    If _viewMode = DRAVOLIOListViewMode.LargeIcon Then
                        current = FindKeyboardTargetIndex(current, -1, vertical:=False)
                        If current >= 0 Then
                            SelectedIndex = current
                            Return True
                        End If
                    End If

                Case Keys.Right
                    If _viewMode = DRAVOLIOListViewMode.LargeIcon Then
                        ' Right with no selection behaves like Down: it lands on the first
                        ' selectable item itself.
                        current = If(SelectedIndex < 0, current, FindKeyboardTargetIndex(current, 1, vertical:=False))
                        If current >= 0 Then
                            SelectedIndex = current
                            Return True
                        End If
                    End If

                Case Keys.Home
                    current = FindNextSelectable(0)
                    If current >= 0 Then
                        SelectedIndex = current
                        Return True
                    End If

                Case Keys.End
                    ' Home and End pick the outermost selectable items, skipping entries that are
                    ' Nothing or not selectable at either end.
                    current = FindPreviousSelectable(_items.Count - 1)
                    If current >= 0 Then
                        SelectedIndex = current
                        Return True
                    End If

                Case Keys.Space
                    ' Space is consumed when a selectable item is selected, but changes nothing.
                    If SelectedIndex >= 0 AndAlso SelectedIndex < _items.Count AndAlso _items(SelectedIndex) IsNot Nothing AndAlso _items(SelectedIndex).IsSelectable Then
                        Return True
                    End If

                Case Keys.Enter
                    ' Enter raises ItemActivated for the primary selection, the same event a
                    ' double click raises.
                    If SelectedIndex >= 0 AndAlso SelectedIndex < _items.Count AndAlso _items(SelectedIndex) IsNot Nothing AndAlso _items(SelectedIndex).IsSelectable Then
                        RaiseEvent ItemActivated(Me, EventArgs.Empty)
                        Return True
                    End If

                Case Keys.A
                    ' Only Ctrl+A selects all; a plain A falls through and returns False. The key
                    ' counts as handled only when SelectAllEnabled reports a change.
                    If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                        Dim changed As Boolean = _selection.SelectAllEnabled(_items.Count, AddressOf IsItemEnabled)
                        If changed Then
                            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                            InvalidateVisual()
                        End If

                        Return changed
                    End If

                Case Keys.Escape
                    ' Escape clears the whole selection and counts as handled only if there was
                    ' something to clear.
                    Dim cleared As Boolean = _selection.Clear()
                    If cleared Then
                        RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                        InvalidateVisual()
                    End If

                    Return cleared
            End Select

            Return False
        End Function

        Private Function FindKeyboardTargetIndex(currentIndex As Integer,
                                                 direction As Integer,
                                                 vertical As Boolean) As Integer
            ' Walks from currentIndex in steps of direction, skipping items that are Nothing or
            ' not selectable, and returns -1 when it runs off either end, so the selection stays
            ' put at the edges. An out-of-range start is replaced by a virtual position just
            ' outside the list, so a forward walk begins at 0 and a backward walk at the last
            ' item.
            If _items.Count <= 0 Then Return -1
            ' A zero direction means no movement and yields -1.
            If direction = 0 Then Return -1

            Dim start As Integer = currentIndex

            If start < 0 OrElse start >= _items.Count Then
                start = If(direction > 0, -1, _items.Count)
            End If

            Dim stepSize = direction

            ' LargeIcon is a true tile grid. Up/down must move by a full row,
            ' not by one item. Left/right keep the natural flat-list behavior.
            If _viewMode = DRAVOLIOListViewMode.LargeIcon Then
                ' For vertical moves in LargeIcon, the stride becomes the column count. It is
                ' derived from the last drawn viewport width and the host context's dpi, or dpi 1
                ' when that is unavailable.
                If vertical Then
                    Dim dpi As Single = 1.0F

                    Try
                        If Host IsNot Nothing AndAlso Host.Context IsNot Nothing Then
                            dpi = PixelSnap.SafeDpi(Host.Context.Dpi)
                        End If
                    Catch
                        dpi = 1.0F
                    End Try

                    Dim tileSize = ResolveLargeIconTileSize(dpi)
                    Dim columns = ResolveLargeIconColumnCount(tileSize.Width)

                    If columns > 0 Then
                        stepSize = direction * columns
                    End If
                End If
            End If

            ' Non-selectable targets are skipped by repeating the same stride. In a 4-column grid,
            ' Down from 5 tries 9 and then 13, staying in the same column; if nothing selectable
            ' is found before the end, the result is -1.
            Dim i As Integer = start + stepSize

            While i >= 0 AndAlso i < _items.Count
                If _items(i) IsNot Nothing AndAlso _items(i).IsSelectable Then
                    Return i
                End If

                i += stepSize
            End While

            Return -1
        End Function

        Private Function FindNextSelectable(startIndex As Integer) As Integer
            ' Start indices are clamped into range, so FindNextSelectable(-7) scans from 0 and
            ' FindPreviousSelectable(99) scans from the last item.
            If _items.Count <= 0 Then Return -1

            For i = Math.Max(0, startIndex) To _items.Count - 1
                If _items(i) IsNot Nothing AndAlso _items(i).IsSelectable Then
                    Return i
                End If
            Next

            Return -1
        End Function

        Private Function FindPreviousSelectable(startIndex As Integer) As Integer
            If _items.Count <= 0 Then Return -1

            For i = Math.Min(_items.Count - 1, startIndex) To 0 Step -1
                If _items(i) IsNot Nothing AndAlso _items(i).IsSelectable Then
                    Return i
                End If
            Next

            Return -1
        End Function

        Private Sub UpdateResizeCursor()
            ' Writes Cursor.Current directly, and the mouse handlers call this after their events.
            ' SizeWE shows while a column is dragged or a resize handle is hovered; otherwise the
            ' default cursor is restored.
            If _columnResize Is Nothing Then
                ResetResizeCursor()
                Return
            End If

            If _columnResize.IsDragging OrElse _columnResize.HoverColumnIndex >= 0 Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.SizeWE
                Return
            End If

            ResetResizeCursor()
        End Sub

        Private Sub ResetResizeCursor()
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Sub


        Private Function BuildColumnRects(contentRect As SKRect,
                                          dpi As Single) As List(Of SKRect)
            ' The layout engine rebuilds column rectangles from _columns on each call. DrawHeader
            ' passes the header rectangle and DrawDetailsRows the rows viewport, and Render gives
            ' both the content rectangle's left and right edges, which keeps cells under their
            ' headers.
            Return DRAVOLIOListViewColumnLayoutEngine.BuildColumnRects(contentRect, _columns, dpi)
        End Function

        Private Function GetVisibleColumnIndex(actualColumnIndex As Integer) As Integer
            Return DRAVOLIOListViewColumnLayoutEngine.GetVisibleColumnIndex(_columns, actualColumnIndex)
        End Function

        Private Function GetActualColumnIndexFromVisibleIndex(visibleIndex As Integer) As Integer
            Return DRAVOLIOListViewColumnLayoutEngine.GetActualColumnIndexFromVisibleIndex(_columns, visibleIndex)
        End Function

        Private Function HitTestHeaderColumnIndex(ptPx As SKPoint, dpi As Single) As Integer
            ' Header hits only exist in Details, and are tested against the header rectangle from
            ' the last Render.
            If _viewMode <> DRAVOLIOListViewMode.Details Then Return -1
            Return DRAVOLIOListViewHitTestService.HitTestHeaderColumnIndex(ptPx, _lastHeaderRectPx, _columns, dpi)
        End Function

        Private Function HitTestItemIndex(ctx As ThemeContext, ptPx As SKPoint) As Integer
            ' Delegates to the hit test service along with the view's own sizing functions, so hit
            ' areas follow per-item row heights, tile heights and the LargeIcon column count. A
            ' Nothing context gives -1.
            If ctx Is Nothing Then Return -1

            Return DRAVOLIOListViewHitTestService.HitTestItemIndex(
                ptPx,
                _viewMode,
                _lastRowsViewportPx,
                _items,
                _scroll,
                PixelSnap.SafeDpi(ctx.Dpi),
                AddressOf ResolveItemRowHeightPx,
                AddressOf ResolveTileRowHeight,
                AddressOf ResolveLargeIconTileSize,
                AddressOf ResolveLargeIconColumnCount)
        End Function


        Private Function AutoFitColumn(columnIndex As Integer,
                                       ctx As ThemeContext) As Boolean
            ' Passes the service the current icon size and sort state. The caller repaints only
            ' when this returns True.
            Return DRAVOLIOListViewColumnAutoFitService.AutoFitColumn(
                columnIndex,
                _columns,
                _items,
                ctx,
                GetItemIconSizeDip(),
                _sortColumnIndex,
                _sortDirection)
        End Function

        ' ---------------------------------------------------------------------
        ' Rendering
        ' ---------------------------------------------------------------------

        Protected Overrides Sub Render(canvas As SKCanvas,
                                       ctx As ThemeContext,
                                       pixelBounds As SKRect)
            ' Frame pipeline: snap the host rectangle, inset it for the chrome, reserve the header
            ' band in Details, split the rest into rows viewport and scroll rail, update the
            ' scroll adapter, then paint the container, the mode content and the scrollbar, in
            ' that order. Each stage returns early when its rectangle is 1 px or smaller, which
            ' leaves rectangles stored by earlier frames in place.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            EnsureRuntime(ctx)

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim metrics = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)

            _lastHostRectPx = SurfaceRing.SnapBaseRect(pixelBounds, metrics)
            If _lastHostRectPx.Width <= 1.0F OrElse _lastHostRectPx.Height <= 1.0F Then Return

            Dim viewportHostRect = ResolveViewportHostRect(_lastHostRectPx, dpi)
            If viewportHostRect.Width <= 1.0F OrElse viewportHostRect.Height <= 1.0F Then Return

            Dim headerHeight As Single = 0.0F
            ' The header band exists only in Details with at least one column; at dpi 1.5 the 32
            ' dip default becomes 48 px. Details without columns draws rows from the top with no
            ' header.
            If _viewMode = DRAVOLIOListViewMode.Details AndAlso _columns.Count > 0 Then
                headerHeight = Math.Max(20.0F * dpi, _headerHeightDip * dpi)
            End If

            Dim contentSurfaceRect As New SKRect(viewportHostRect.Left,
                                          viewportHostRect.Top + headerHeight,
                                          viewportHostRect.Right,
                                          viewportHostRect.Bottom)

            If contentSurfaceRect.Width <= 1.0F OrElse contentSurfaceRect.Height <= 1.0F Then Return

            ' The rail is carved from the area below the header. The header rectangle then takes
            ' the content rectangle's horizontal span, so header columns sit above the row cells
            ' and not above the rail.
            Dim railFrame = ScrollRailPolicy.Build(contentSurfaceRect, dpi)

            _lastRailRectPx = railFrame.RailRect
            _lastContentRectPx = railFrame.ContentRect

            ' Both branches set the same rows viewport. The header only pushes content down
            ' through contentSurfaceRect.
            If headerHeight > 0.0F Then
                _lastHeaderRectPx = New SKRect(
                    railFrame.ContentRect.Left,
                    viewportHostRect.Top,
                    railFrame.ContentRect.Right,
                    viewportHostRect.Top + headerHeight)
                _lastRowsViewportPx = railFrame.ContentRect
            Else
                _lastHeaderRectPx = SKRect.Empty
                _lastRowsViewportPx = railFrame.ContentRect
            End If

            Dim viewHeight = ResolveViewContentHeight(dpi)

            If _scroll IsNot Nothing Then
                ' Update runs before any drawing, so the visible ranges the draw methods request
                ' use this frame's viewport and content height.
                _scroll.Update(contentSurfaceRect, dpi, viewHeight)
            End If

            DrawContainer(canvas, ctx, dpi)

            Select Case _viewMode
                Case DRAVOLIOListViewMode.Details
                    DrawHeader(canvas, ctx, dpi)
                    DrawDetailsRows(canvas, ctx, dpi)

                Case DRAVOLIOListViewMode.LargeIcon
                    DrawLargeIconItems(canvas, ctx, dpi)

                Case DRAVOLIOListViewMode.Tiles
                    DrawTileItems(canvas, ctx, dpi)

                Case Else
                    DrawListRows(canvas, ctx, dpi)
            End Select

            ' The scrollbar is drawn last, on top of the rows, and only when the rail has a usable
            ' size.
            If _scroll IsNot Nothing AndAlso _lastRailRectPx.Width > 1.0F AndAlso _lastRailRectPx.Height > 1.0F Then
                _scroll.Draw(canvas, _scrollInteraction.IsHover)
            End If
        End Sub

        Private Function ResolveViewportHostRect(surfaceRect As SKRect,
                                         dpi As Single) As SKRect
            ' Standalone, Embedded and any mode not listed inset the viewport by 8 dip, which is
            ' 16 px at dpi 2. Transparent uses no inset and snaps the full rectangle the same way
            ' Render snaps the host.
            If surfaceRect.Width <= 1.0F OrElse surfaceRect.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Dim inset As Single

            Select Case _chromeMode
                Case DRAVOLIOListViewChromeMode.Embedded
                    inset = 8.0F * dpi

                Case DRAVOLIOListViewChromeMode.Transparent
                    inset = 0.0F

                Case Else
                    inset = 8.0F * dpi
            End Select

            If inset <= 0.0F Then
                Return SurfaceRing.SnapBaseRect(
                    surfaceRect,
                    SurfaceRing.GetMetrics(dpi, -1, -1, -1, -1))
            End If

            Return PixelSnap.SnapRectHalf(PixelSnap.InsetAll(surfaceRect, inset))
        End Function

        Private Sub DrawContainer(canvas As SKCanvas, ctx As ThemeContext, dpi As Single)
            ' Transparent draws no container at all. Standalone gets the layered shadow and then
            ' the frame surface, and Embedded gets neither. Nothing is drawn unless the theme
            ' provides a FrameSurface.
            If _chromeMode = DRAVOLIOListViewChromeMode.Transparent Then
                Return
            End If

            Dim appTheme = ctx.Theme
            If appTheme Is Nothing OrElse appTheme.FrameSurface Is Nothing Then Return

            Dim frameSurface = appTheme.FrameSurface
            Dim surface = appTheme.Surface

            If _chromeMode = DRAVOLIOListViewChromeMode.Standalone AndAlso surface IsNot Nothing Then
                ' The shadow also needs the theme's Surface. It is drawn before the frame, so the
                ' frame paints on top of it.
                _shadow.DrawLayeredShadow(canvas, _lastHostRectPx, _contract, dpi, surface)
            End If

            If _chromeMode <> DRAVOLIOListViewChromeMode.Embedded Then
                Dim surfaceRadius As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, _lastHostRectPx, dpi)

                _surface.Draw(canvas,
                              _lastHostRectPx,
                              surfaceRadius,
                              dpi,
                              frameSurface,
                              FrameSurfaceStrength.Level5,
                              FrameSurfaceStrength.Level5)
            End If
        End Sub

        Private Sub DrawListRows(canvas As SKCanvas, ctx As ThemeContext, dpi As Single)
            ' List rows are clipped to a rounded rectangle using the contract's surface radius, so
            ' rows scrolled to the edge stay inside the rounded corners. ListRenderEngine receives
            ' a uniform row height of RowHeightDip in pixels, along with the hover, selected and
            ' pressed indices.
            If _rowPainter Is Nothing OrElse _scroll Is Nothing Then Return
            If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then Return
            If _items.Count <= 0 Then Return

            ' Save paired with RestoreToCount in Finally guarantees the clip is dropped even if
            ' rendering throws.
            Dim restore = canvas.Save()

            Try
                Dim radiusPx = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, _lastRowsViewportPx, dpi)

                Using rr As New SKRoundRect()
                    rr.SetRectRadii(_lastRowsViewportPx, New SKPoint() {
                        New SKPoint(radiusPx, radiusPx),
                        New SKPoint(radiusPx, radiusPx),
                        New SKPoint(radiusPx, radiusPx),
                        New SKPoint(radiusPx, radiusPx)
                    })

                    ' Antialiased clipping keeps the rounded corners smooth.
                    canvas.ClipRoundRect(rr, SKClipOperation.Intersect, True)
                End Using

                ListRenderEngine.RenderRows(
                    _rowContract,
                    canvas,
                    ctx,
                    _items.Count,
                    AddressOf GetItemText,
                    _lastRowsViewportPx,
                    _rowPainter,
                    _scroll,
                    dpi,
                    Math.Max(1.0F, _rowHeightDip * dpi),
                    _hoverIndex,
                    SelectedIndex,
                    _pressedIndex)
            Finally
                canvas.RestoreToCount(restore)
            End Try
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As ThemeContext,
                               dpi As Single)
            If _lastHeaderRectPx.Width <= 1.0F OrElse _lastHeaderRectPx.Height <= 1.0F Then Return
            If _columns.Count <= 0 Then Return

            Dim appTheme = ctx.Theme
            If appTheme Is Nothing OrElse appTheme.List Is Nothing Then Return

            ' The header fill is a mix 34 percent of the way toward the mid surface tone, at alpha
            ' 102 of 255 (40 percent), so the container beneath shows through.
            Dim headerFill = ColorMath.Mix(
            appTheme.List.Surface.SurfaceTop,
            appTheme.List.Surface.SurfaceMid,
            0.34F).WithAlpha(102)

            Dim divider = appTheme.List.Surface.BorderHairline.WithAlpha(92)
            ' Header labels use the context's primary text color rather than the row text theme,
            ' so they do not react to row states.
            Dim textColor = ctx.TextColorTheme.PrimaryText

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = headerFill
            }
                canvas.DrawRect(_lastHeaderRectPx, paint)
            End Using

            Using divPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = divider
            }
                canvas.DrawLine(
                _lastHeaderRectPx.Left,
                PixelSnap.SnapHalf(_lastHeaderRectPx.Bottom),
                _lastHeaderRectPx.Right,
                PixelSnap.SnapHalf(_lastHeaderRectPx.Bottom),
                divPaint)
            End Using

            ' Stored for the input side: resize hit tests and the resize cue read these rectangles
            ' between frames, indexed by visible position.
            Dim columnRects = BuildColumnRects(_lastHeaderRectPx, dpi)
            _lastHeaderColumnRectsPx = columnRects

            For i As Integer = 0 To columnRects.Count - 1
                Dim rect = columnRects(i)

                ' Separators go at each column's left edge except the first, inset 4 dip from the
                ' header's top and bottom, at alpha 34.
                If i > 0 Then
                    Using sepPaint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = False,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                        .Color = divider.WithAlpha(34)
                    }
                        canvas.DrawLine(
                            PixelSnap.SnapHalf(rect.Left),
                            _lastHeaderRectPx.Top + 4.0F * dpi,
                            PixelSnap.SnapHalf(rect.Left),
                            _lastHeaderRectPx.Bottom - 4.0F * dpi,
                            sepPaint)
                    End Using
                End If

                ' Drawn rectangles are in visible order. Each index is mapped back to the actual
                ' column before reading its text or comparing it with the sort column.
                Dim actualColumnIndex = GetActualColumnIndexFromVisibleIndex(i)
                If actualColumnIndex < 0 OrElse actualColumnIndex >= _columns.Count Then Continue For

                Dim showSortIndicator As Boolean =
                    actualColumnIndex = _sortColumnIndex AndAlso
                    _sortDirection <> DRAVOLIOListViewSortDirection.None

                ' When the arrow shows, the label loses 14 dip on the right, and the arrow sits in
                ' a 10 dip band ending 6 dip before the column edge. At dpi 1, for a 100 px column
                ' starting at 0, the text spans 10 to 78 and the arrow 84 to 94.
                Dim sortIndicatorWidth As Single = If(showSortIndicator, 14.0F * dpi, 0.0F)

                Dim textRect As New SKRect(
                    rect.Left + 10.0F * dpi,
                    rect.Top,
                    rect.Right - 8.0F * dpi - sortIndicatorWidth,
                    rect.Bottom)

                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    If(_columns(actualColumnIndex).Text, String.Empty),
                    textRect,
                    dpi,
                    Typography.TextStyle.Caption,
                    textColor,
                    TypographyTextPrimitives.TextAlign.Left,
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)

                If showSortIndicator Then
                    Dim indicatorRect As New SKRect(
                        rect.Right - 16.0F * dpi,
                        rect.Top,
                        rect.Right - 6.0F * dpi,
                        rect.Bottom)

                    DrawSortArrow(
                        canvas,
                        indicatorRect,
                        dpi,
                        textColor,
                        _sortDirection)
                End If

            Next

            ' The resize cue is drawn after the labels so it stays on top of them.
            DrawColumnResizeCue(canvas, ctx, dpi)
        End Sub

        Private Sub DrawDetailsRows(canvas As SKCanvas,
                                    ctx As ThemeContext,
                                    dpi As Single)
            If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then Return
            If _scroll Is Nothing OrElse _items.Count <= 0 Then Return
            ' The visible range uses the size mode's token row height, while the row positions
            ' below use each item's own height from ResolveItemRowHeightPx.
            Dim rowHPx As Single = Math.Max(1.0F, CollectionTokens.RowHeightDip(_iconSizeMode) * dpi)

            ' Only the range's FirstIndex and StartY are used here, to work out where item 0
            ' begins.
            Dim range = _scroll.GetVisibleRange(rowHPx, _items.Count)

            If range Is Nothing OrElse range.FirstIndex < 0 OrElse range.LastIndex < range.FirstIndex Then Return

            Dim columnRects = BuildColumnRects(_lastRowsViewportPx, dpi)

            Dim restore = canvas.Save()
            Try
                canvas.ClipRect(_lastRowsViewportPx, SKClipOperation.Intersect, True)

                ' Wir berechnen den vertikalen Versatz für die erste sichtbare Zeile
                Dim firstItemY As Single = (range.FirstIndex * rowHPx) - (range.StartY - _lastRowsViewportPx.Top)

                ' A negative offset is clamped, so item 0 never starts below the viewport top.
                ' With FirstIndex 3, rowHPx 40 and StartY 10 px above the viewport top, firstItemY
                ' is 120 + 10 = 130, and item 0 begins 130 px above the top.
                If firstItemY < 0 Then firstItemY = 0

                ' CollectionTokens.ContainerFooterPaddingDip for the current mode is added to the
                ' starting y, shifting every row down by that amount.
                Dim y As Single = _lastRowsViewportPx.Top - firstItemY + CollectionTokens.ContainerFooterPaddingDip(_iconSizeMode) * dpi

                ' Positions are summed from item 0 on every frame using each item's own height,
                ' because group headers have their own 30 dip height and only a running sum places
                ' later rows correctly. Rows wholly above the viewport are skipped without
                ' drawing, and the loop stops at the first row starting below it.
                For i As Integer = 0 To _items.Count - 1
                    Dim item = _items(i)
                    Dim rowHeightPx As Single = ResolveItemRowHeightPx(i, dpi)

                    ' Zeilen oberhalb des sichtbaren Bereichs werden übersprungen
                    If y + rowHeightPx < _lastRowsViewportPx.Top Then
                        y += rowHeightPx
                        Continue For
                    End If

                    ' Unterhalb des sichtbaren Bereichs wird nichts mehr gezeichnet
                    If y > _lastRowsViewportPx.Bottom Then Exit For

                    ' Group header rows get no background, state or cells, only the caption and
                    ' its divider.
                    If item IsNot Nothing AndAlso item.IsGroupHeader Then
                        Dim headerRowRect As New SKRect(
                            _lastRowsViewportPx.Left,
                            y,
                            _lastRowsViewportPx.Right,
                            y + rowHeightPx)

                        DrawGroupHeaderRow(canvas, ctx, dpi, headerRowRect, item.Text)

                        y += rowHeightPx
                        Continue For
                    End If

                    ' State priority comes from ResolveRowState; the background is painted from it
                    ' before the cells go on top.
                    Dim state = ResolveRowState(i)

                    Dim bodyMetrics = ListRowLayout.BuildRowMetrics(
                    _rowContract,
                    _lastRowsViewportPx,
                    y,
                    rowHeightPx, dpi, i, _items.Count)

                    DrawDetailsRowBackground(canvas, ctx, dpi, bodyMetrics, state)
                    DrawDetailsRowCells(canvas, ctx, dpi, bodyMetrics, columnRects, item)

                    y += rowHeightPx

                Next

            Finally
                canvas.RestoreToCount(restore)

            End Try
        End Sub

        ''' <summary>
        ''' Paints the row body from the list theme's row surface, blended with the state overlay;
        ''' Normal rows keep the plain fill and border. Fill and stroke are each skipped when fully
        ''' transparent. DrawTileItems reuses this for tile rows.
        ''' </summary>
        Private Sub DrawDetailsRowBackground(canvas As SKCanvas,
                                             ctx As ThemeContext,
                                             dpi As Single,
                                             metrics As JalriRex.Components.ListPopup.ListRowLayout.RowMetrics,
                                             state As JalriRex.General.InteractionState)
            Dim appTheme = ctx.Theme
            If appTheme Is Nothing OrElse appTheme.List Is Nothing Then Return

            Dim rowSurface = appTheme.List.RowSurface
            If rowSurface Is Nothing Then Return

            Dim baseFill = rowSurface.Fill
            Dim baseBorder = rowSurface.Border

            Dim fill = ResolveRowFillColor(baseFill, appTheme, state)
            Dim border = ResolveRowBorderColor(baseBorder, appTheme, state)

            If fill.Alpha > 0 Then
                Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = fill
            }
                    canvas.DrawRoundRect(metrics.BodyRect, metrics.RadiusPx, metrics.RadiusPx, fillPaint)
                End Using
            End If

            ' Fill and stroke share the rounded body rectangle and radius from the row metrics.
            ' The 0.9 dip stroke is floored at 1 px.
            If border.Alpha > 0 Then
                Using strokePaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 0.9F * dpi),
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .Color = border
            }
                    canvas.DrawRoundRect(metrics.BodyRect, metrics.RadiusPx, metrics.RadiusPx, strokePaint)
                End Using
            End If
        End Sub

        Private Sub DrawDetailsRowCells(canvas As SKCanvas,
                                        ctx As ThemeContext,
                                        dpi As Single,
                                        metrics As ListRowLayout.RowMetrics,
                                        columnsPx As List(Of SKRect),
                                        item As DRAVOLIOListViewItem)
            If item Is Nothing OrElse columnsPx Is Nothing OrElse columnsPx.Count <= 0 Then Return

            Dim appTheme = ctx.Theme
            If appTheme Is Nothing OrElse appTheme.List Is Nothing Then Return

            Dim rowText = appTheme.List.RowText
            If rowText Is Nothing Then Return

            ' The row state is found again by searching for the item, which is linear in the item
            ' count for every row drawn. If one instance appears twice, both rows take the state
            ' of its first position.
            Dim itemIndex As Integer = _items.IndexOf(item)
            Dim state = If(itemIndex >= 0, ResolveRowState(itemIndex), InteractionState.Normal)
            Dim textColor = ResolveTextColor(rowText, appTheme, state)

            Dim total As Integer = columnsPx.Count

            For idx As Integer = 0 To total - 1
                Dim baseColumn = columnsPx(idx)

                Dim textRect As New SKRect(
                baseColumn.Left + (8.0F * dpi),
                metrics.BodyRect.Top,
                baseColumn.Right - (8.0F * dpi),
                metrics.BodyRect.Bottom)

                ' Only the first visible column gets the item icon, with its text starting 7 dip
                ' after the icon. With 8 dip padding and a 16 px icon at dpi 1, a column starting
                ' at 0 has the icon at 8 to 24 and the text from 31.
                If idx = 0 Then

                    Dim iconRect = ResolveItemIconRect(textRect, dpi)

                    If iconRect.Width > 1.0F AndAlso iconRect.Height > 1.0F Then
                        DrawItemIcon(canvas, item, iconRect, dpi)

                        textRect = New SKRect(
                        iconRect.Right + (7.0F * dpi),
                        textRect.Top,
                        textRect.Right,
                        textRect.Bottom)
                    End If
                End If

                Dim actualColumnIndex = GetActualColumnIndexFromVisibleIndex(idx)
                Dim textAlign = TypographyTextPrimitives.TextAlign.Left

                If actualColumnIndex >= 0 AndAlso actualColumnIndex < _columns.Count Then
                    ' Alignment comes from the actual column. Anything other than Center or Right,
                    ' including a column that cannot be mapped, draws left-aligned.
                    Select Case _columns(actualColumnIndex).TextAlign
                        Case DRAVOLIOListViewColumnTextAlign.Center
                            textAlign = TypographyTextPrimitives.TextAlign.Center
                        Case DRAVOLIOListViewColumnTextAlign.Right
                            textAlign = TypographyTextPrimitives.TextAlign.Right
                        Case Else
                            textAlign = TypographyTextPrimitives.TextAlign.Left
                    End Select
                End If

                ' Cell text is looked up by actual column index, so when visible columns are
                ' reordered the text moves with its header.
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    item.GetCellText(actualColumnIndex),
                    textRect,
                    dpi,
                    Typography.TextStyle.Body,
                    textColor,
                    textAlign,
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)

                ' Cell separators repeat the header separators at alpha 16, fainter than the
                ' header's alpha 34.
                If idx > 0 Then
                    Using sepPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = False,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                    .Color = appTheme.List.Surface.BorderHairline.WithAlpha(16)
                }
                        canvas.DrawLine(
                            PixelSnap.SnapHalf(baseColumn.Left),
                    metrics.BodyRect.Top + (4.0F * dpi),
                    PixelSnap.SnapHalf(baseColumn.Left),
                    metrics.BodyRect.Bottom - (4.0F * dpi),
                    sepPaint)
                    End Using
                End If

            Next
        End Sub

        ''' <summary>
        ''' Returns the total height the scroll adapter scrolls over. LargeIcon counts grid rows: 10
        ''' items in 3 columns make 4 rows, 480 px at dpi 1 with 120 dip tiles. The other listed
        ''' modes sum per-item heights, so group headers count at their own height. An empty list
        ''' yields 0.
        ''' </summary>
        Private Function ResolveViewContentHeight(dpi As Single) As Single
            If _items.Count <= 0 Then Return 0.0F

            Select Case _viewMode
                Case DRAVOLIOListViewMode.LargeIcon
                    Dim tileSize = ResolveLargeIconTileSize(dpi)
                    Dim columns = ResolveLargeIconColumnCount(tileSize.Width)
                    ' The division is done in Double, so the ceiling counts a partly filled last
                    ' row.
                    Dim rows = CInt(Math.Ceiling(_items.Count / CDbl(columns)))
                    Return rows * tileSize.Height

                Case DRAVOLIOListViewMode.Details, DRAVOLIOListViewMode.List, DRAVOLIOListViewMode.Tiles
                    Dim totalContentHeight As Single = 0.0F
                    For i As Integer = 0 To _items.Count - 1
                        totalContentHeight += ResolveItemRowHeightPx(i, dpi)
                    Next
                    Return totalContentHeight

                Case Else
                    Return _items.Count * Math.Max(1.0F, _rowHeightDip * dpi)
            End Select
        End Function

        Private Sub DrawGroupHeaderRow(canvas As SKCanvas,
                                       ctx As ThemeContext,
                                       dpi As Single,
                                       rowRect As SKRect,
                                       text As String)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If rowRect.Width <= 1.0F OrElse rowRect.Height <= 1.0F Then Return

            Dim appTheme = ctx.Theme
            If appTheme Is Nothing OrElse appTheme.List Is Nothing Then Return

            ' The caption is drawn at alpha 190 of the primary text color and inset 12 dip. The
            ' divider, at alpha 90, is drawn 1 dip above the row bottom and inset 10 dip.
            Dim divider = appTheme.List.Surface.BorderHairline.WithAlpha(90)
            Dim textColor = ctx.TextColorTheme.PrimaryText.WithAlpha(190)

            Dim contentRect As New SKRect(
        rowRect.Left + (12.0F * dpi),
        rowRect.Top,
        rowRect.Right - (12.0F * dpi),
        rowRect.Bottom)

            TypographyTextPrimitives.DrawSingleLineText(
        canvas,
        ctx,
        If(text, String.Empty),
        contentRect,
        dpi,
        Typography.TextStyle.Caption,
        textColor,
        TypographyTextPrimitives.TextAlign.Left,
        False,
        Nothing,
        0.6F,
        18,
        0,
        0.75F,
        Nothing,
        Nothing)

            Using paint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = False,
        .Style = SKPaintStyle.Stroke,
        .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
        .Color = divider
    }
                Dim y As Single = PixelSnap.SnapHalf(rowRect.Bottom - (1.0F * dpi))
                canvas.DrawLine(
            rowRect.Left + (10.0F * dpi),
            y,
            rowRect.Right - (10.0F * dpi),
            y,
            paint)
            End Using
        End Sub

        Private Function ResolveTileRowHeight(dpi As Single) As Single
            ' Tile rows are at least 68 dip tall, or the Large mode's row token if that is taller,
            ' whatever the current IconSizeMode.
            Return Math.Max(68.0F * dpi, CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Large) * dpi)
        End Function

        Private Function ResolveLargeIconTileSize(dpi As Single) As SKSize
            ' A fixed 112 by 120 dip tile scaled by dpi, so at dpi 1.25 a tile is 140 by 150 px.
            Return New SKSize(
                Math.Max(112.0F * dpi, 112.0F * dpi),
                Math.Max(120.0F * dpi, 120.0F * dpi))
        End Function

        Private Function ResolveLargeIconColumnCount(tileWidthPx As Single) As Integer
            ' Counts the whole tiles that fit in the last drawn rows viewport, never fewer than 1;
            ' a 500 px viewport with 112 px tiles gives floor(4.46) = 4. Before the first Render
            ' the viewport is empty and the count is 1, so keyboard strides and scroll targets
            ' computed then assume one column.
            If _lastRowsViewportPx.Width <= 1.0F Then Return 1
            If tileWidthPx <= 1.0F Then Return 1

            Dim columns = CInt(Math.Floor(_lastRowsViewportPx.Width / tileWidthPx))
            If columns < 1 Then columns = 1
            Return columns
        End Function

        Private Sub DrawTileItems(canvas As SKCanvas,
                                  ctx As ThemeContext,
                                  dpi As Single)
            If _scroll Is Nothing OrElse _items.Count <= 0 Then Return
            If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then Return

            ' ---------------------------------------------------------------------
            ' Visible range
            ' ---------------------------------------------------------------------

            Dim rowHeightPx As Single = ResolveTileRowHeight(dpi)
            ' Tiles use a uniform row height for the visible range, and y starts at the range's
            ' StartY, so each tile in the range is placed at a fixed stride.
            Dim range = _scroll.GetVisibleRange(rowHeightPx, _items.Count)
            If range Is Nothing OrElse range.FirstIndex < 0 OrElse range.LastIndex < range.FirstIndex Then Return

            Dim restore = canvas.Save()
            Try
                ' Tiles and LargeIcon clip with a plain, non-antialiased rectangle, unlike the
                ' rounded antialiased clip used by List.
                canvas.ClipRect(_lastRowsViewportPx, SKClipOperation.Intersect, False)

                Dim y As Single = range.StartY

                For i As Integer = range.FirstIndex To range.LastIndex
                    Dim item = _items(i)
                    ' A Nothing entry still occupies its slot, so later tiles stay aligned with
                    ' their indices.
                    If item Is Nothing Then
                        y += rowHeightPx
                        Continue For
                    End If

                    Dim state = ResolveRowState(i)
                    Dim rowMetrics = ListRowLayout.BuildRowMetrics(
                _rowContract,
                _lastRowsViewportPx,
                y,
                rowHeightPx, dpi, i, _items.Count)

                    DrawDetailsRowBackground(canvas, ctx, dpi, rowMetrics, state)
                    DrawTileItemContent(canvas, ctx, dpi, rowMetrics.BodyRect, item, state)

                    y += rowHeightPx
                Next
            Finally
                canvas.RestoreToCount(restore)
            End Try
        End Sub

        Private Sub DrawTileItemContent(canvas As SKCanvas,
                                        ctx As ThemeContext,
                                        dpi As Single,
                                        bodyRect As SKRect,
                                        item As DRAVOLIOListViewItem,
                                        state As JalriRex.General.InteractionState)
            If item Is Nothing Then Return
            If bodyRect.Width <= 1.0F OrElse bodyRect.Height <= 1.0F Then Return

            Dim appTheme = ctx.Theme
            If appTheme Is Nothing OrElse appTheme.List Is Nothing OrElse appTheme.List.RowText Is Nothing Then Return

            ' Tile layout: a 44 dip icon 12 dip from the left and vertically centered, and the
            ' title in the band 8 to 30 dip below the top. The subtitle, drawn smaller and at
            ' alpha 170, runs from 30 dip down to 6 dip above the bottom.
            Dim iconSize As Single = 44.0F * dpi
            Dim iconRect As New SKRect(
        bodyRect.Left + (12.0F * dpi),
        bodyRect.MidY - (iconSize * 0.5F),
        bodyRect.Left + (12.0F * dpi) + iconSize,
        bodyRect.MidY + (iconSize * 0.5F))

            DrawItemIcon(canvas, item, iconRect, dpi)

            Dim textColor = ResolveTextColor(appTheme.List.RowText, appTheme, state)

            Dim titleRect As New SKRect(
        iconRect.Right + (10.0F * dpi),
        bodyRect.Top + (8.0F * dpi),
        bodyRect.Right - (10.0F * dpi),
        bodyRect.Top + (30.0F * dpi))

            TypographyTextPrimitives.DrawSingleLineText(
        canvas,
        ctx,
        item.Text,
        titleRect,
        dpi,
        Typography.TextStyle.Body,
        textColor,
        TypographyTextPrimitives.TextAlign.Left,
        False,
        Nothing,
        0.6F,
        18,
        0,
        0.75F,
        Nothing,
        Nothing)

            Dim subText As String = String.Empty
            ' Only the first subitem is shown as the subtitle. A blank or whitespace subitem draws
            ' nothing.
            If item.SubItems IsNot Nothing AndAlso item.SubItems.Count > 0 Then
                subText = item.SubItems(0)
            End If

            If Not String.IsNullOrWhiteSpace(subText) Then
                Dim subtitleRect As New SKRect(
            iconRect.Right + (10.0F * dpi),
            bodyRect.Top + (30.0F * dpi),
            bodyRect.Right - (10.0F * dpi),
            bodyRect.Bottom - (6.0F * dpi))

                TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            subText,
            subtitleRect,
            dpi,
            Typography.TextStyle.Small,
            textColor.WithAlpha(170),
            TypographyTextPrimitives.TextAlign.Left,
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)
            End If
        End Sub

        Private Sub DrawLargeIconItems(canvas As SKCanvas,
                                       ctx As ThemeContext,
                                       dpi As Single)
            ' LargeIcon asks the scroll adapter for a range of grid rows rather than items,
            ' passing the row count and the tile height.
            If _scroll Is Nothing OrElse _items.Count <= 0 Then Return
            If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then Return

            Dim tileSize = ResolveLargeIconTileSize(dpi)
            Dim columns = ResolveLargeIconColumnCount(tileSize.Width)
            Dim rows = CInt(Math.Ceiling(_items.Count / CDbl(columns)))
            If rows <= 0 Then Return

            Dim range = _scroll.GetVisibleRange(tileSize.Height, rows)
            If range Is Nothing OrElse range.FirstIndex < 0 OrElse range.LastIndex < range.FirstIndex Then Return

            Dim restore = canvas.Save()
            Try
                canvas.ClipRect(_lastRowsViewportPx, SKClipOperation.Intersect, False)

                Dim y As Single = range.StartY

                ' Items are laid out row by row: with 4 columns, row 2 column 1 is item 9. The
                ' last row may be only partly filled, so indices past the end are skipped. Each
                ' tile is inset 4 dip on every side to leave gaps between neighbors.
                For row As Integer = range.FirstIndex To range.LastIndex
                    For col As Integer = 0 To columns - 1
                        Dim itemIndex = (row * columns) + col
                        If itemIndex < 0 OrElse itemIndex >= _items.Count Then Continue For

                        ' Columns start at the viewport's left edge with no centering, so leftover
                        ' width collects on the right; 500 px with four 112 px tiles leaves 52 px.
                        Dim x As Single = _lastRowsViewportPx.Left + (col * tileSize.Width)
                        Dim tileRect As New SKRect(
                    x + (4.0F * dpi),
                    y + (4.0F * dpi),
                    x + tileSize.Width - (4.0F * dpi),
                    y + tileSize.Height - (4.0F * dpi))

                        DrawLargeIconItem(canvas, ctx, dpi, tileRect, _items(itemIndex), itemIndex)
                    Next

                    y += tileSize.Height
                Next
            Finally
                canvas.RestoreToCount(restore)
            End Try
        End Sub

        Private Sub DrawLargeIconItem(canvas As SKCanvas,
                                      ctx As ThemeContext,
                                      dpi As Single,
                                      tileRect As SKRect,
                                      item As DRAVOLIOListViewItem,
                                      index As Integer)
            If item Is Nothing Then Return
            If tileRect.Width <= 1.0F OrElse tileRect.Height <= 1.0F Then Return

            ' State is resolved from the item's index, so tiles follow the same priority as rows.
            Dim state = ResolveRowState(index)
            DrawLargeIconItemBackground(canvas, ctx, dpi, tileRect, state)

            ' The 64 dip icon sits horizontally centered, 10 dip below the tile top. The label
            ' fills the space from 8 dip under the icon to 6 dip above the tile bottom, centered
            ' in Small text.
            Dim iconSize As Single = 64.0F * dpi
            Dim iconRect As New SKRect(
                tileRect.MidX - (iconSize * 0.5F),
                tileRect.Top + (10.0F * dpi),
                tileRect.MidX + (iconSize * 0.5F),
                tileRect.Top + (10.0F * dpi) + iconSize)

            DrawItemIcon(canvas, item, iconRect, dpi)

            Dim appTheme = ctx.Theme
            If appTheme Is Nothing OrElse appTheme.List Is Nothing OrElse appTheme.List.RowText Is Nothing Then Return

            Dim textColor = ResolveTextColor(appTheme.List.RowText, appTheme, state)

            Dim labelRect As New SKRect(
        tileRect.Left + (8.0F * dpi),
        iconRect.Bottom + (8.0F * dpi),
        tileRect.Right - (8.0F * dpi),
        tileRect.Bottom - (6.0F * dpi))

            TypographyTextPrimitives.DrawSingleLineText(
        canvas,
        ctx,
        item.Text,
        labelRect,
        dpi,
        Typography.TextStyle.Small,
        textColor,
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

        Private Sub DrawLargeIconItemBackground(canvas As SKCanvas,
                                                ctx As ThemeContext,
                                                dpi As Single,
                                                tileRect As SKRect,
                                                state As InteractionState)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return

            Dim appTheme = ctx.Theme
            If appTheme Is Nothing OrElse appTheme.List Is Nothing OrElse appTheme.List.RowSurface Is Nothing Then Return
            ' Normal tiles return before any painting, so only non-Normal states draw a tile
            ' background.
            If state = InteractionState.Normal Then Return

            Dim fill = ResolveRowFillColor(appTheme.List.RowSurface.Fill, appTheme, state)
            Dim border = ResolveRowBorderColor(appTheme.List.RowSurface.Border, appTheme, state)
            ' Tiles use a fixed 8 dip corner radius rather than the radius from the row metrics.
            Dim radius As Single = 8.0F * dpi

            If fill.Alpha > 0 Then
                Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = fill
        }
                    canvas.DrawRoundRect(tileRect, radius, radius, paint)
                End Using
            End If

            If border.Alpha > 0 Then
                Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 0.9F * dpi),
            .Color = border
        }
                    canvas.DrawRoundRect(tileRect, radius, radius, paint)
                End Using
            End If
        End Sub

        Private Function ResolveItemIconRect(cellRect As SKRect,
                                             dpi As Single) As SKRect
            ' Computes the icon rectangle inside a cell. In Details the last branch applies,
            ' placing the icon flush with the cell's left edge and vertically centered.
            If cellRect.Width <= 1.0F OrElse cellRect.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Dim dpiSafe As Single = PixelSnap.SafeDpi(dpi)
            Dim iconSize As Single = GetItemIconSizeDip() * dpiSafe

            Select Case _viewMode
                Case DRAVOLIOListViewMode.LargeIcon
                    Return New SKRect(
                        cellRect.MidX - (iconSize * 0.5F),
                        cellRect.Top + (8.0F * dpiSafe),
                        cellRect.MidX + (iconSize * 0.5F),
                        cellRect.Top + (8.0F * dpiSafe) + iconSize)

                Case DRAVOLIOListViewMode.Tiles
                    Return New SKRect(
                        cellRect.Left + (12.0F * dpiSafe),
                        cellRect.MidY - (iconSize * 0.5F),
                        cellRect.Left + (12.0F * dpiSafe) + iconSize,
                        cellRect.MidY + (iconSize * 0.5F))

                Case Else
                    Return New SKRect(
                        cellRect.Left,
                        cellRect.MidY - (iconSize * 0.5F),
                        cellRect.Left + iconSize,
                        cellRect.MidY + (iconSize * 0.5F))
            End Select
        End Function

        Private Function GetItemIconSizeDip() As Single
            ' LargeIcon and Tiles use fixed icon sizes matching their drawn layouts. Other modes
            ' use ItemIconSizeDip, clamped again for the current mode.
            Select Case _viewMode
                Case DRAVOLIOListViewMode.LargeIcon
                    Return 64.0F
                Case DRAVOLIOListViewMode.Tiles
                    Return 44.0F
                Case Else
                    Return CollectionTokens.ClampIconSizeDip(_itemIconSizeDip, _iconSizeMode)
            End Select
        End Function

        Private Sub DrawItemIcon(canvas As SKCanvas,
                                 item As DRAVOLIOListViewItem,
                                 rect As SKRect,
                                 dpi As Single)
            If canvas Is Nothing OrElse item Is Nothing Then Return
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            Dim result As DRAVOLIOIconResult = Nothing

            ' Failures of any kind in the resolver are swallowed and treated like a missing icon,
            ' so a throwing resolver falls back to the built-in glyph instead of aborting the
            ' frame.
            If _iconResolver IsNot Nothing Then
                Try
                    Dim request = DRAVOLIOIconRequestMapper.FromListItem(
                    item,
                    GetItemIconSizeDip(),
                    dpi)

                    result = _iconResolver.ResolveIcon(request)

                Catch
                    result = Nothing
                End Try
            End If

            If result Is Nothing OrElse Not result.HasIcon Then
                ' The fallback picks a folder or file glyph by item.IsFolder, so every item shows
                ' some icon even without a resolver.
                result = If(item.IsFolder,
                        DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Folder),
                        DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File))
            End If

            DRAVOLIOIconResultPainter.Draw(
                canvas,
                result,
                rect,
                dpi,
                ResolveIconOpacity(item))
        End Sub

        Private Shared Function ResolveIconOpacity(item As DRAVOLIOListViewItem) As Single
            ' Returns full opacity for every item; the item itself is not consulted.
            Return 1.0!
        End Function

        Private Shared Sub DrawSortArrow(canvas As SKCanvas,
                                 rect As SKRect,
                                 dpi As Single,
                                 color As SKColor,
                                 direction As DRAVOLIOListViewSortDirection)
            ' Ascending points up, Descending points down, and None draws nothing. Sizes have
            ' pixel floors: at dpi 1 the triangle is 6 by 5 px, and at dpi 0.5 it stays at 5 by 4.
            If canvas Is Nothing Then Return
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            If direction = DRAVOLIOListViewSortDirection.None Then Return

            Dim centerX As Single = rect.MidX
            Dim centerY As Single = rect.MidY
            Dim arrowWidth As Single = Math.Max(5.0F, 6.0F * dpi)
            Dim arrowHeight As Single = Math.Max(4.0F, 5.0F * dpi)

            Using fill As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill,
        .Color = color.WithAlpha(190)
    }
                Using path As New SKPath()
                    If direction = DRAVOLIOListViewSortDirection.Ascending Then
                        path.MoveTo(centerX, centerY - (arrowHeight * 0.5F))
                        path.LineTo(centerX - (arrowWidth * 0.5F), centerY + (arrowHeight * 0.5F))
                        path.LineTo(centerX + (arrowWidth * 0.5F), centerY + (arrowHeight * 0.5F))
                    Else
                        path.MoveTo(centerX - (arrowWidth * 0.5F), centerY - (arrowHeight * 0.5F))
                        path.LineTo(centerX + (arrowWidth * 0.5F), centerY - (arrowHeight * 0.5F))
                        path.LineTo(centerX, centerY + (arrowHeight * 0.5F))
                    End If

                    path.Close()
                    canvas.DrawPath(path, fill)
                End Using
            End Using
        End Sub
        Private Sub DrawColumnResizeCue(canvas As SKCanvas,
                                ctx As ThemeContext,
                                dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If _lastHeaderRectPx.Width <= 1.0F OrElse _lastHeaderRectPx.Height <= 1.0F Then Return

            ' While dragging, the cue follows the dragged column; otherwise it follows the hovered
            ' handle. It is drawn on that column's right edge.
            If _columnResize.HoverColumnIndex < 0 AndAlso Not _columnResize.IsDragging Then Return

            Dim actualColumnIndex As Integer = If(_columnResize.IsDragging,
                                  _columnResize.DragColumnIndex,
                                  _columnResize.HoverColumnIndex)

            If actualColumnIndex < 0 Then Return

            Dim visibleColumnIndex As Integer = GetVisibleColumnIndex(actualColumnIndex)
            ' Relies on the rectangles DrawHeader stored earlier in the same frame. A column with
            ' no rectangle there draws no cue.
            If visibleColumnIndex < 0 OrElse visibleColumnIndex >= _lastHeaderColumnRectsPx.Count Then Return

            Dim columnRect As SKRect = _lastHeaderColumnRectsPx(visibleColumnIndex)

            Using paint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = False,
        .Style = SKPaintStyle.Stroke,
        .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
        .Color = ctx.Theme.Brand.BrandPrimarySoft.WithAlpha(130)
    }
                canvas.DrawLine(
            PixelSnap.SnapHalf(columnRect.Right),
            _lastHeaderRectPx.Top + (4.0F * dpi),
            PixelSnap.SnapHalf(columnRect.Right),
            _lastHeaderRectPx.Bottom - (4.0F * dpi),
            paint)
            End Using
        End Sub

        Private Shared Function ResolveRowFillColor(baseFill As SKColor,
                                                    appTheme As IAppTheme,
                                                    rowState As InteractionState) As SKColor
            ' Only Hover, Selected and Pressed change the fill; every other state keeps the base
            ' row fill. The target is a 50/50 mix of a state tint and the overlay color. Its alpha
            ' is overlayAlpha × (0.3 + 0.5 × overlayAlpha / 255), so an overlay alpha of 128 gives
            ' 71 and 255 gives 204.
            If appTheme Is Nothing Then
                Return baseFill
            End If

            Dim overlay = BuildRowOverlaySpec(rowState, appTheme)
            If Not overlay.FillEnabled OrElse overlay.Fill.Alpha = 0 Then
                Return baseFill
            End If

            Dim overlayColor = overlay.Fill
            Dim strength As Single = PixelSnap.Clamp01(overlayColor.Alpha / 255.0F)

            If strength <= 0.0F Then
                Return baseFill
            End If

            Dim fillBase As SKColor

            Select Case rowState
                Case InteractionState.Hover
                    fillBase = ColorMath.Mix(
                    ColorMath.Mix(appTheme.Surface.SurfaceTop, appTheme.Brand.BrandPrimarySoft, 0.32F),
                    appTheme.Brand.BrandHighlight,
                    0.08F)

                Case InteractionState.Selected
                    fillBase = ColorMath.Mix(
                    ColorMath.Mix(appTheme.Surface.SurfaceMid, appTheme.Brand.BrandPrimarySoft, 0.42F),
                    appTheme.Brand.BrandHighlight,
                    0.14F)

                Case InteractionState.Pressed
                    fillBase = ColorMath.Mix(
                    ColorMath.Mix(appTheme.Surface.SurfaceMid, appTheme.Brand.BrandPrimarySoft, 0.26F),
                    appTheme.Brand.BrandPrimary,
                    0.12F)

                Case Else
                    Return baseFill
            End Select

            Dim blendedTarget = ColorMath.Mix(fillBase, overlayColor, 0.5F)
            Dim blendedAlpha As Integer = CInt(overlayColor.Alpha * (0.3F + 0.5F * strength))
            If blendedAlpha < 0 Then blendedAlpha = 0
            If blendedAlpha > 255 Then blendedAlpha = 255

            Return blendedTarget.WithAlpha(CByte(blendedAlpha))
        End Function


        Private Shared Function ResolveRowBorderColor(baseBorder As SKColor,
                                                      appTheme As IAppTheme,
                                                      rowState As InteractionState) As SKColor
            ' Blends toward the overlay ring color for any state whose overlay enables a ring,
            ' mixing 55 percent toward it. Alpha is overlayAlpha × (0.24 + 0.56 × overlayAlpha /
            ' 255), so 128 gives 67 and 255 gives 204.
            If appTheme Is Nothing Then
                Return baseBorder
            End If

            Dim overlay = BuildRowOverlaySpec(rowState, appTheme)
            If Not overlay.RingEnabled OrElse overlay.Ring.Alpha = 0 Then
                Return baseBorder
            End If

            Dim overlayColor = overlay.Ring
            Dim strength As Single = PixelSnap.Clamp01(overlayColor.Alpha / 255.0F)

            If strength <= 0.0F Then
                Return baseBorder
            End If

            Dim blendedTarget = ColorMath.Mix(baseBorder, overlayColor, 0.55F)
            Dim blendedAlpha As Integer = CInt(overlayColor.Alpha * (0.24F + 0.56F * strength))
            If blendedAlpha < 0 Then blendedAlpha = 0
            If blendedAlpha > 255 Then blendedAlpha = 255

            Return blendedTarget.WithAlpha(CByte(blendedAlpha))
        End Function

        Private Shared Function ResolveTextColor(rowText As ListRowTextTheme,
                                                 appTheme As IAppTheme,
                                                 rowState As InteractionState) As SKColor
            ' Text takes a small accent of the ring color: 18 percent times ring strength on
            ' hover, 28 on selection and 14 when pressed, so a fully opaque ring tints selected
            ' text by 28 percent. Disabled rows get the disabled color before any overlay is
            ' consulted, and a Nothing text theme falls back to black.
            If rowText Is Nothing Then
                Return SKColors.Black
            End If

            If appTheme Is Nothing Then
                Return rowText.Normal
            End If

            If rowState = InteractionState.Disabled Then
                Return rowText.Disabled
            End If

            Dim overlay = BuildRowOverlaySpec(rowState, appTheme)
            If Not overlay.RingEnabled OrElse overlay.Ring.Alpha = 0 Then
                Return rowText.Normal
            End If

            Dim overlayColor = overlay.Ring
            Dim overlayStrength As Single = PixelSnap.Clamp01(overlayColor.Alpha / 255.0F)

            If overlayStrength <= 0.0F Then
                Return rowText.Normal
            End If

            Dim textAccentStrength As Single
            Select Case rowState
                Case InteractionState.Hover
                    textAccentStrength = 0.18F * overlayStrength
                Case InteractionState.Selected
                    textAccentStrength = 0.28F * overlayStrength
                Case InteractionState.Pressed
                    textAccentStrength = 0.14F * overlayStrength
                Case Else
                    textAccentStrength = 0.0F
            End Select
            textAccentStrength = PixelSnap.Clamp01(textAccentStrength)

            If textAccentStrength <= 0.0F Then
                Return rowText.Normal
            End If

            Return ColorMath.Mix(rowText.Normal, overlayColor, textAccentStrength)
        End Function

        Private Function ResolveItemRowHeightPx(index As Integer, dpi As Single) As Single
            ' Group headers are always 30 dip tall, and ordinary rows never drop below 28 dip even
            ' if RowHeightDip is smaller; Tiles rows use the tile height. This function drives the
            ' Details layout loop and the content height, and is passed to the hit test service.
            Dim dpiSafe As Single = JalriRex.General.PixelSnap.SafeDpi(dpi)

            If index >= 0 AndAlso index < _items.Count AndAlso _items(index) IsNot Nothing AndAlso _items(index).IsGroupHeader Then
                Return Math.Max(28.0F * dpiSafe, 30.0F * dpiSafe)
            End If

            Select Case _viewMode
                Case DRAVOLIOListViewMode.Tiles
                    Return ResolveTileRowHeight(dpiSafe)
                Case Else
                    Return Math.Max(28.0F * dpiSafe, _rowHeightDip * dpiSafe)
            End Select
        End Function

        Private Shared Function BuildRowOverlaySpec(rowState As InteractionState,
                    appTheme As IAppTheme) As JalriRex.General.InteractionOverlaySpec

            ' Returns Nothing when there is no theme, and for every state that maps to Enabled,
            ' which includes Normal.
            If appTheme Is Nothing Then
                Return Nothing
            End If

            Dim dravolioState = ResolveRowMelneZaState(rowState)

            If dravolioState = MelneZaState.Enabled Then
                Return Nothing
            End If

            Return MelneZaResolver.Build(
                _rowContract,
                dravolioState,
                appTheme,
                JalriRex.General.InteractionIntent.Normal)

        End Function

        Private Shared Function ResolveRowMelneZaState(
        rowState As JalriRex.General.InteractionState) As MelneZaState

            ' Focused and Disabled get their own overlay states here, even though the fill blend
            ' keeps the base fill for them. Normal and any state not listed map to Enabled.
            Select Case rowState
                Case JalriRex.General.InteractionState.Hover
                    Return MelneZaState.Hovered

                Case JalriRex.General.InteractionState.Pressed
                    Return MelneZaState.Pressed

                Case JalriRex.General.InteractionState.Selected
                    Return MelneZaState.Selected

                Case JalriRex.General.InteractionState.Focused
                    Return MelneZaState.Focused

                Case JalriRex.General.InteractionState.Disabled
                    Return MelneZaState.Disabled

                Case Else
                    Return MelneZaState.Enabled
            End Select

        End Function

        ' ---------------------------------------------------------------------
        ' Selection
        ' ---------------------------------------------------------------------

        Public Property SelectedIndex As Integer
            Get
                ' The getter returns the selection state's primary index. The setter replaces the
                ' whole selection with one item and, when that changes anything, scrolls it into
                ' view, raises SelectedIndexChanged and repaints. Keyboard navigation goes through
                ' the setter, so arrow keys collapse a multi-selection.
                Return _selection.PrimaryIndex
            End Get
            Set(value As Integer)
                If _selection.SetSingle(value, _items.Count, AddressOf IsItemEnabled) Then
                    EnsureSelectedVisible()
                    RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public ReadOnly Property SelectedIndices As IReadOnlyList(Of Integer)
            Get
                ' Returns a new ascending copy on each read, so a caller can hold it while the
                ' selection keeps changing.
                Return _selection.SelectedIndices.OrderBy(Function(x) x).ToList()
            End Get
        End Property

        Public ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOListViewItem)
            Get
                Dim result As New List(Of DRAVOLIOListViewItem)()

                ' Indices outside the current item range are skipped, so the result never holds
                ' entries for vanished positions.
                For Each index In _selection.SelectedIndices.OrderBy(Function(x) x)
                    If index >= 0 AndAlso index < _items.Count Then
                        result.Add(_items(index))
                    End If
                Next

                Return result
            End Get
        End Property

        Public ReadOnly Property SelectedItem As DRAVOLIOListViewItem
            Get
                Dim index = SelectedIndex
                If index < 0 OrElse index >= _items.Count Then Return Nothing
                Return _items(index)
            End Get
        End Property

        Private Function IsItemEnabled(index As Integer) As Boolean
            ' The filter every selection operation uses: indices out of range, Nothing items and
            ' non-selectable items are rejected.
            If index < 0 OrElse index >= _items.Count Then Return False
            If _items(index) Is Nothing Then Return False
            Return _items(index).IsSelectable
        End Function

        Private Function SelectSingle(index As Integer) As Boolean
            ' These three forward to the selection state with the item count and IsItemEnabled.
            ' Their Boolean results decide in OnMouseDown whether SelectedIndexChanged is raised,
            ' and the anchor for a Shift range is kept inside the selection state.
            Return _selection.SetSingle(index, _items.Count, AddressOf IsItemEnabled)
        End Function

        Private Function ToggleSelection(index As Integer) As Boolean
            Return _selection.Toggle(index, _items.Count, AddressOf IsItemEnabled)
        End Function

        Private Function SelectRange(toIndex As Integer) As Boolean
            Return _selection.SelectRange(toIndex, _items.Count, AddressOf IsItemEnabled)
        End Function

        Private Sub EnsureSelectedVisible()
            ' Scrolls using estimated positions. LargeIcon uses the grid row: index 9 in 4 columns
            ' is row 2, which is 240 dip down with 120 dip tiles. Tiles use index × tile height,
            ' and other modes index × RowHeightDip with a uniform row height.
            If _scroll Is Nothing Then Return

            Dim index As Integer = SelectedIndex
            If index < 0 OrElse index >= _items.Count Then Return

            ' Dpi comes from the host context when one is available, otherwise 1, since this also
            ' runs from the SelectedIndex setter where no ThemeContext is passed in.
            Dim dpi As Single = 1.0F
            Dim host = Me.Host
            If host IsNot Nothing Then
                Try
                    If host.Context IsNot Nothing Then dpi = PixelSnap.SafeDpi(host.Context.Dpi)
                Catch
                    dpi = 1.0F
                End Try
            End If

            Dim itemPosY As Single = 0.0F
            Dim itemBottom As Single = 0.0F

            Select Case _viewMode
                Case DRAVOLIOListViewMode.LargeIcon
                    Dim tileSize = ResolveLargeIconTileSize(dpi)
                    Dim columns = ResolveLargeIconColumnCount(tileSize.Width)
                    Dim row As Integer = index \ columns

                    itemPosY = row * tileSize.Height
                    itemBottom = itemPosY + tileSize.Height

                Case DRAVOLIOListViewMode.Tiles
                    Dim tileRowHeightPx As Single = ResolveTileRowHeight(dpi)

                    itemPosY = index * tileRowHeightPx
                    itemBottom = itemPosY + tileRowHeightPx

                Case Else
                    Dim rowHeightPx As Single = Math.Max(1.0F, _rowHeightDip * dpi)

                    itemPosY = index * rowHeightPx
                    itemBottom = itemPosY + rowHeightPx
            End Select

            ' Positions are measured from the top of the content, with the first item at 0, not in
            ' screen pixels.
            _scroll.EnsureVisible(itemPosY, itemBottom)
        End Sub

        Private Function ResolveRowState(index As Integer) As InteractionState
            ' Priority is Disabled, then Pressed, then Selected, then Hover. A row that is both
            ' selected and hovered shows as Selected, and a pressed selected row shows as Pressed.
            If Not Enabled Then Return InteractionState.Disabled
            If index = _pressedIndex Then Return InteractionState.Pressed
            If _selection.IsSelected(index) Then Return InteractionState.Selected
            If index = _hoverIndex Then Return InteractionState.Hover

            Return InteractionState.Normal
        End Function

    End Class

End Namespace
