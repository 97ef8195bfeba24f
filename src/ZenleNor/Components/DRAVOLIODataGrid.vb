' Draws a data grid with Skia and keeps a DRAVOLIODataView as its only data source. Each Render
' records the pixel rectangles it drew (header, rows, row-selector gutter, footer, scroll rail and
' column layout), and later mouse input is hit-tested against those cached rectangles. Keyboard,
' pointer drag, row-selector and select-all input all set the selection through SetSelectedCell,
' which updates the current cell and its anchor, scrolls to it, repaints and raises
' SelectionChanged. Sort, filter, grouping and column-visibility changes run inside
' RunWithPreservedSelection and then NormalizeSelectionAfterDataChange, so indexes that no longer
' exist are clamped. Until the first Render has created the scroll adapter and column layout, hit
' tests return -1 and most mouse handlers return early. While a cell edit session is active, keys
' and text go to that session before grid navigation sees them.
Imports ZenleNor.Architecture
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Input
Imports ZenleNor.Layout
Imports ZenleNor.Performance
Imports ZenleNor.Scroll
Imports ZenleNor.SkiaScroll
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Virtualization
Imports SkiaSharp

Namespace ZenleNor.Components

''' <summary>
''' DRAVOLIO DataGrid component shell.
'''
''' DataGrid owns:
''' - data model integration
''' - selection state
''' - header sorting, filtering and grouping
''' - keyboard navigation
''' - scroll state
''' - delegates drawing to DRAVOLIODataGridRenderer
''' 
''' Clipboard operations use neither DRAVOLIO.IO nor DRAVOLIOClipboard.
''' </summary>
Public NotInheritable Class DRAVOLIODataGrid
    Inherits DRAVOLIOControlBase
    Implements IMASIntrinsicSizeContract
    Implements IMASScrollContentSizeContract
    Implements IMASLayoutParticipant
    Implements IMASControlRuntimeServicesConsumer

#Region "Fields"
    ''' <summary>
    ''' Resolved once for the type and shared by every grid instance; Render passes it to
    ''' DRAVOLIODataGridRenderer.DrawSurface on each frame.
    ''' </summary>
    Private Shared ReadOnly _dataGridContract As DRAVOLIOResolvedComponentContract =
        [DRAVOLIOArchitectureRuntime].ResolveContractOrThrow(GetType(DRAVOLIODataGrid))

    ''' <summary>
    ''' Converts between visible row indexes and vertical content offsets. It is used for the total
    ''' scroll extent, for the rows realized per frame, for scroll-to-row requests and for turning a
    ''' pointer Y into a row index.
    ''' </summary>
    Private ReadOnly _virtualization As New DRAVOLIODataGridVirtualizationCoordinator
    ''' <summary>
    ''' Holds the horizontal offset of the non-pinned columns. Render updates its content and
    ''' viewport widths each frame, and Shift+wheel and EnsureSelectedColumnVisible move it.
    ''' </summary>
    Private ReadOnly _horizontalViewport As New DRAVOLIODataGridHorizontalViewport
    ''' <summary>
    ''' Caches column widths and layouts across frames. It is invalidated whenever the data view,
    ''' its columns or a dragged column width change, so that the next Render recomputes totals from
    ''' the current widths.
    ''' </summary>
    Private ReadOnly _columnViewportCache As New DRAVOLIODataGridColumnViewportCache
    ''' <summary>
    ''' Tracks double-clicks per column index on a header resize edge; a double-click there
    ''' auto-fits the column instead of starting a drag.
    ''' </summary>
    Private ReadOnly _headerResizeDoubleClick As New DRAVOLIODoubleClickTracker(Of Integer)
    ''' <summary>
    ''' Tracks double-clicks per cell, keyed by the "row:column" string from
    ''' CreateCellDoubleClickKey, so only two clicks on the same cell begin an edit.
    ''' </summary>
    Private ReadOnly _cellEditDoubleClick As New DRAVOLIODoubleClickTracker(Of String)
    Private ReadOnly _columnResize As New DRAVOLIODragResizeController()

    ''' <summary>
    ''' Set by the host through BindControlRuntimeServices. The column menu needs it, because the
    ''' popup service is built from its float runtime.
    ''' </summary>
    Private _runtimeServices As DRAVOLIOControlRuntimeServices
    ''' <summary>
    ''' Created lazily by EnsureColumnContextMenuService and discarded when the runtime services are
    ''' rebound.
    ''' </summary>
    Private _columnContextMenuService As DropDownMenuPopupService
    ''' <summary>
    ''' Index of the column whose menu is open, or -1. It is passed to the header renderer and
    ''' cleared on close, on failure and by CloseColumnMenu.
    ''' </summary>
    Private _columnMenuColumnIndex As Integer = -1
    Private _view As DRAVOLIODataView
    Private _scroll As SkiaScrollAdapter
    ''' <summary>
    ''' The _last* rectangles are in pixels and are rewritten by every Render that gets past the
    ''' size checks. All pointer hit tests read them, so input is always matched against the most
    ''' recently drawn frame. They stay empty until the first such Render.
    ''' </summary>
    Private _lastRowsRect As SKRect = SKRect.Empty
    Private _lastHeaderRect As SKRect = SKRect.Empty
    Private _lastFooterRect As SKRect = SKRect.Empty
    Private _lastRowSelectorHeaderRect As SKRect = SKRect.Empty
    Private _lastRowSelectorRowsRect As SKRect = SKRect.Empty
    Private _lastRowSelectorFooterRect As SKRect = SKRect.Empty
    Private _lastScrollRailRect As SKRect = SKRect.Empty
    ''' <summary>
    ''' Column rectangles from the last resolved layout. Header hit tests, resize edges, menu
    ''' anchors and range-drag column fallbacks all read from it.
    ''' </summary>
    Private _lastColumnLayout As DRAVOLIODataGridColumnLayout
    Private _lastColumnContentWidthPx As Single

    ''' <summary>
    ''' The current cell and the anchor define the selected range as the min/max of the two in each
    ''' axis. -1 means no selection. In Row mode both column fields stay -1.
    ''' </summary>
    Private _selectedRowIndex As Integer = -1
    Private _selectedColumnIndex As Integer = -1
    Private _selectionAnchorRowIndex As Integer = -1
    Private _selectionAnchorColumnIndex As Integer = -1
    ''' <summary>
    ''' Hover indexes are only used to draw highlights. OnMouseMove keeps them in sync and
    ''' OnMouseLeave resets them to -1.
    ''' </summary>
    Private _hoverRowIndex As Integer = -1
    Private _hoverHeaderColumnIndex As Integer = -1
    Private _hoverResizeColumnIndex As Integer = -1
    Private _selectionMode As DRAVOLIODataGridSelectionMode = DRAVOLIODataGridSelectionMode.Cell

    ''' <summary>
    ''' Row and header heights are stored in DIPs and normalized by their property setters. Render
    ''' converts them to pixels through the layout plan.
    ''' </summary>
    Private _rowHeightDip As Single = 36.0F
    Private _headerHeightDip As Single = 36.0F
    ''' <summary>
    ''' The three edit fields are always set together in BeginCellEdit and cleared together on
    ''' commit or cancel. IsCellEditActive needs both the session and a valid address.
    ''' </summary>
    Private _editingAddress As DRAVOLIODataGridCellAddress = Nothing
    Private _editingOriginalValue As Object = Nothing
    Private _editSession As DRAVOLIODataGridCellEditSession = Nothing
    ''' <summary>
    ''' Non-null only while RunWithPreservedSelection is running its action. OnDataViewChanged reads
    ''' it so that a Changed event raised during that action can follow the selected row object to
    ''' its new index.
    ''' </summary>
    Private _preservedSelectionRow As DRAVOLIODataGridRow = Nothing
    Private _isOverScrollbar As Boolean
    ''' <summary>
    ''' Pointer drag modes: cell-range dragging from a cell, or row-range dragging from the
    ''' row-selector gutter. BeginPointerRangeSelection and BeginPointerRowRangeSelection always set
    ''' one and clear the other.
    ''' </summary>
    Private _isPointerRangeSelecting As Boolean
    Private _isPointerRowRangeSelecting As Boolean

    ''' <summary>
    ''' Row height in pixels from the last Render. The initial 36 is used by hit tests and page
    ''' steps only until the first frame is drawn.
    ''' </summary>
    Private _lastRowHeightPx As Single = 36.0F
    ''' <summary>
    ''' Index of the column being drag-resized, or -1. While it is 0 or more, mouse move only
    ''' updates the resize, and the header draws a resize cue for that column.
    ''' </summary>
    Private _resizingColumnIndex As Integer = -1
    ''' <summary>
    ''' DPI from the last layout plan. HitTestColumnResizeEdge uses it to convert the resize slop,
    ''' and RefreshLastColumnLayoutForCurrentViewport uses it between frames.
    ''' </summary>
    Private _lastDpi As Single = 1.0F
#End Region

#Region "Events"
    Public Event SelectionChanged As EventHandler
    Public Event CellValueChanged As EventHandler(Of DRAVOLIODataGridCellValueChangedEventArgs)
#End Region

#Region "Ctor"
    ''' <summary>
    ''' The grid starts with its own empty view. The handler is attached here so that later view
    ''' changes reset interactions and selection through OnDataViewChanged.
    ''' </summary>
    Public Sub New()
        _view = New DRAVOLIODataView()
        AddHandler _view.Changed, AddressOf OnDataViewChanged
        ' The summary snapshot is prepared before the first Render calls
        ' ReadVisibleSummarySnapshot. The same Prepare call follows every view swap and data
        ' change.
        _view.PrepareVisibleSummarySnapshot()
    End Sub

    Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
        ' Rebinding the same services is a no-op. For different services, the open menu is closed
        ' and the cached popup service is dropped, because that service was built from the old
        ' services' float runtime. The next menu request builds a new one.
        If ReferenceEquals(_runtimeServices, services) Then Return
        CloseColumnMenu()
        _runtimeServices = services
        _columnContextMenuService = Nothing
        InvalidateVisual()
    End Sub
#End Region

#Region "DataView"
    Public ReadOnly Property DataView As DRAVOLIODataView
        Get
            Return _view
        End Get
    End Property

    ''' <summary>
    ''' Replaces the grid's data view while preserving the DataGrid
    ''' component shell, appearance, and public presentation properties.
    ''' </summary>
    Public Function SetDataView(view As DRAVOLIODataView) As DRAVOLIODataGrid
        If view Is Nothing Then Throw New ArgumentNullException(NameOf(view))
        If ReferenceEquals(_view, view) Then Return Me

        ' The handler is detached from the outgoing view before the swap, so later changes to that
        ' view no longer reset this grid's state.
        RemoveHandler _view.Changed, AddressOf OnDataViewChanged
        _view = view
        AddHandler _view.Changed, AddressOf OnDataViewChanged
        ' Any drag and any edit refer to column and row indexes of the old view. They are
        ' cancelled without committing, so no value is written to the new view at an old address.
        CancelColumnResize()
        If IsCellEditActive() Then
            CancelCellEdit()
        End If
        ' The cached widths and the last column layout describe the old columns. Clearing
        ' _lastColumnLayout makes header hit tests and menu anchors return -1 or empty until the
        ' next Render.
        _columnViewportCache.Invalidate()
        _lastColumnLayout = Nothing
        _view.PrepareVisibleSummarySnapshot()
        ' No preserved row is passed here, so the old indexes are only clamped against the new
        ' view. A row that no longer fits falls back to row 0, and a hidden or missing column
        ' falls back to the first visible column.
        NormalizeSelectionAfterDataChange()
        InvalidateVisual()
        Return Me
    End Function

    ''' <summary>
    ''' Passes the current view and both DIP heights to the readiness gate; the grid's state is not
    ''' changed.
    ''' </summary>
    Friend Function CreateReadinessReport() As DRAVOLIODataGridReadinessReport
        Return DRAVOLIODataGridReadinessGate.Evaluate(_view, _rowHeightDip, _headerHeightDip)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' On disposal the grid closes its menu and unsubscribes from the view, so a view that
        ' outlives the grid no longer calls OnDataViewChanged. It then disposes the scroll adapter
        ' it created in EnsureScroll.
        If disposing Then
            CloseColumnMenu()
            If _view IsNot Nothing Then
                RemoveHandler _view.Changed, AddressOf OnDataViewChanged
            End If

            If _scroll IsNot Nothing Then
                _scroll.Dispose()
                _scroll = Nothing
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnDetached()
        ' A detached grid has no surface to anchor a popup to, so the column menu is closed before
        ' the base detach runs.
        CloseColumnMenu()
        MyBase.OnDetached()
    End Sub

    ''' <summary>
    ''' Raised by the current view. Rows and columns may have moved, so every in-progress pointer
    ''' drag, resize, menu and edit is dropped first. The hover indexes are reset because they refer
    ''' to the old order.
    ''' </summary>
    Private Sub OnDataViewChanged(sender As Object, e As EventArgs)
        CancelPointerRangeSelection()
        CancelColumnResize()
        CloseColumnMenu()
        If IsCellEditActive() Then
            CancelCellEdit()
        End If
        _hoverHeaderColumnIndex = -1
        _hoverResizeColumnIndex = -1
        _columnViewportCache.Invalidate()
        _view.PrepareVisibleSummarySnapshot()
        ' _preservedSelectionRow is non-null only when the change was raised from inside
        ' RunWithPreservedSelection. For example, a row selected at visible index 7 that lands at
        ' index 2 after a sort stays selected at index 2.
        NormalizeSelectionAfterDataChange(_preservedSelectionRow)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Returns 1 for a missing context and for a zero, negative, NaN or infinite DPI, so pixel
    ''' conversions never divide by or multiply with an invalid scale.
    ''' </summary>
    Private Shared Function SafeDpi(ctx As JalriRexContext) As Single
        If ctx Is Nothing Then Return 1.0F
        Dim dpi = ctx.Dpi
        If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then Return 1.0F
        Return dpi
    End Function
#End Region

#Region "Bounds"
    Friend Function WithBounds(bounds As SKRect) As DRAVOLIODataGrid
        Return WithBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
    End Function

    ''' <summary>
    ''' A NaN or infinite coordinate becomes 0, and a negative or invalid extent becomes 0. For
    ''' example, WithBounds(10, NaN, -5, 20) sets the rectangle (10, 0, 10, 20).
    ''' </summary>
    Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIODataGrid
        Dim left = NormalizeCoordinate(x)
        Dim top = NormalizeCoordinate(y)
        Dim normalizedWidth = NormalizeExtent(width)
        Dim normalizedHeight = NormalizeExtent(height)

        SetLocalLayoutBoundsInternal(New SKRect(left, top, left + normalizedWidth, top + normalizedHeight))
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIODataGrid
        SetSize(sizeIntent)
        Return Me
    End Function

    Private Shared Function NormalizeCoordinate(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        Return value
    End Function

    Private Shared Function NormalizeExtent(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        Return Math.Max(0.0F, value)
    End Function
#End Region

#Region "Columns"
    Public ReadOnly Property Columns As IReadOnlyList(Of DRAVOLIODataGridColumn)
        Get
            Return _view.Columns
        End Get
    End Property

    Public Function AddColumn(key As String, headerText As String) As DRAVOLIODataGridColumn
        Return _view.AddColumn(key, headerText)
    End Function

    Public Function AddColumn(column As DRAVOLIODataGridColumn) As DRAVOLIODataGridColumn
        Return _view.AddColumn(column)
    End Function

    ''' <summary>
    ''' An out-of-range index is ignored and the grid is still returned for chaining. The width is
    ''' written to the column as given.
    ''' </summary>
    Public Function SetColumnWidth(columnIndex As Integer, widthDip As Single) As DRAVOLIODataGrid
        If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then Return Me

        _view.Columns(columnIndex).WidthDip = widthDip
        InvalidateVisual()
        Return Me
    End Function
#End Region

#Region "Column Menu Bridge"

    ''' <summary>
    ''' Optional component context menu bridge.
    '''
    ''' Header right click shows the column menu.
    ''' Shift+F10 / context key shows the selected column menu.
    '''
    ''' The bridge keeps the DataGrid event model unchanged; selection-changed and
    ''' cell-value events still follow the focused cell/row interaction rules.
    ''' </summary>
    Private Function ShowColumnMenuFromPointer(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
        ' Only a right-click inside the last drawn header strip opens a menu. Clicks on rows, the
        ' gutter or the rail return False, so the caller can let the event go elsewhere.
        If ctx Is Nothing Then Return False
        If _lastHeaderRect.IsEmpty OrElse Not _lastHeaderRect.Contains(ptPx.X, ptPx.Y) Then Return False

        Dim columnIndex = HitTestColumn(ptPx)
        If columnIndex < 0 Then Return False

        Return ShowColumnMenu(ctx, columnIndex)
    End Function

    Private Function ShowColumnMenuFromKeyboard(ctx As JalriRexContext) As Boolean
        If ctx Is Nothing Then Return False
        ' The keyboard menu is available only in Cell mode, because Row mode keeps no selected
        ' column. Without a valid selected column, the first visible column is used.
        If _selectionMode <> DRAVOLIODataGridSelectionMode.Cell Then Return False

        Dim columnIndex = NormalizeColumnIndex(_selectedColumnIndex)
        If columnIndex < 0 Then columnIndex = GetFirstVisibleColumnIndex()
        If columnIndex < 0 Then Return False

        ' If the selected column is scrolled out, EnsureSelectedColumnVisible moves the horizontal
        ' viewport and refreshes the cached layout. This lets ResolveColumnMenuAnchorRectPx below
        ' see the column on screen instead of returning an empty anchor.
        If EnsureSelectedColumnVisible() Then InvalidateVisual()
        Return ShowColumnMenu(ctx, columnIndex)
    End Function

    Private Function ShowColumnMenu(ctx As JalriRexContext, columnIndex As Integer) As Boolean
        If ctx Is Nothing Then Return False
        If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then Return False

        Dim column = _view.Columns(columnIndex)
        If column Is Nothing OrElse Not column.IsVisible Then Return False

        Dim anchorRect = ResolveColumnMenuAnchorRectPx(columnIndex)
        ' An anchor 1 px wide or narrower means the column is clipped out of the header, so no
        ' menu is shown.
        If anchorRect.IsEmpty OrElse anchorRect.Width <= 1.0F OrElse anchorRect.Height <= 1.0F Then Return False

        Dim menuService = EnsureColumnContextMenuService()
        If menuService Is Nothing Then Return False

        ' The menu column index is set before Show, so the header draws the menu highlight at
        ' once. It is reset if Show throws, and by OnColumnMenuClosed when the menu closes.
        _columnMenuColumnIndex = columnIndex
        _hoverHeaderColumnIndex = columnIndex

        Try
            ' The builder lambda captures ctx and columnIndex. Items are therefore built for the
            ' column that was clicked, and auto-fit later measures with the same context.
            menuService.Show(anchorRect, Sub(menu) BuildColumnMenu(menu, ctx, columnIndex), Nothing, Nothing)
            InvalidateVisual()
            Return True
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIODataGrid.ContextMenu.Show", NameOf(ShowColumnMenu))
            _columnMenuColumnIndex = -1
            Return False
        End Try
    End Function

    Private Sub BuildColumnMenu(menu As DRAVOLIODropDownMenuBuilder, ctx As JalriRexContext, columnIndex As Integer)
        If menu Is Nothing Then Return
        If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then Return

        Dim column = _view.Columns(columnIndex)
        If column Is Nothing Then Return

        ' Each item's enabled state is computed once, when the menu is built. Items do not update
        ' while the menu stays open, even if the view changes.
        Dim canSort = column.CanSort
        ' Sort keys match case-insensitively, so "Clear sort" is enabled when the view sorts by
        ' "name" and this column's key is "Name".
        Dim sortingThisColumn = String.Equals(_view.SortColumnKey, column.Key, StringComparison.OrdinalIgnoreCase)
        Dim columnFilterActive = _view.HasActiveFilterForColumn(column.Key)
        Dim anyFilterActive = _view.IsFilterActive
        Dim columnGroupingActive = _view.HasActiveGroupingForColumn(column.Key)
        Dim selectedCellFilterText = ResolveSelectedCellFilterText(column)
        Dim hasSelectedCellFilter = selectedCellFilterText.Length > 0

        menu.AddAction("Sort ascending", "datagrid.sort.asc", Sub() ApplyColumnMenuSort(column.Key, DRAVOLIODataGridSortDirection.Ascending),
                       canSort, "Click header", DRAVOLIODropDownMenuItemIntent.Default)
        menu.AddAction("Sort descending", "datagrid.sort.desc", Sub() ApplyColumnMenuSort(column.Key, DRAVOLIODataGridSortDirection.Descending),
                       canSort, "", DRAVOLIODropDownMenuItemIntent.Default)
        menu.AddAction("Clear sort", "datagrid.sort.clear", Sub() ApplyColumnMenuClearSort(),
                       sortingThisColumn, "", DRAVOLIODropDownMenuItemIntent.Default)

        menu.AddSeparator()
        menu.AddAction("Filter by selected value", "datagrid.filter.equals",
                       Sub() ApplyColumnMenuSelectedValueFilter(column.Key, selectedCellFilterText),
                       hasSelectedCellFilter,
                       ResolveSelectedCellFilterShortcutText(selectedCellFilterText),
                       DRAVOLIODropDownMenuItemIntent.Default)
        menu.AddAction("Clear this column filter", "datagrid.filter.clearColumn", Sub() ApplyColumnMenuClearColumnFilter(column.Key),
                       columnFilterActive, "", DRAVOLIODropDownMenuItemIntent.Default)
        menu.AddAction("Clear all filters", "datagrid.filter.clearAll", Sub() ApplyColumnMenuClearAllFilters(),
                       anyFilterActive, "", DRAVOLIODropDownMenuItemIntent.Default)

        menu.AddSeparator()
        menu.AddAction("Group by this column", "datagrid.group.byColumn",
                       Sub() ApplyColumnMenuGrouping(column.Key),
                       Not columnGroupingActive,
                       "",
                       DRAVOLIODropDownMenuItemIntent.Default)
        menu.AddAction("Clear grouping", "datagrid.group.clear", Sub() ApplyColumnMenuClearGrouping(),
                       _view.IsGroupingActive, "", DRAVOLIODropDownMenuItemIntent.Default)

        menu.AddSeparator()
        menu.AddAction("Auto-fit column", "datagrid.column.autofit", Sub() ApplyColumnMenuAutoFitColumn(columnIndex, ctx),
                       column.CanResize, "", DRAVOLIODropDownMenuItemIntent.Default)
        menu.AddAction("Auto-fit visible columns", "datagrid.column.autofitAll", Sub() ApplyColumnMenuAutoFitAll(ctx),
                       HasAnyResizableVisibleColumn(), "", DRAVOLIODropDownMenuItemIntent.Default)

        menu.AddSeparator()
        menu.AddAction("Hide this column", "datagrid.column.hide", Sub() ApplyColumnMenuHideColumn(columnIndex),
                       CanHideColumn(columnIndex), "", DRAVOLIODropDownMenuItemIntent.Default)
        AddHiddenColumnRestoreActions(menu)
        menu.AddAction("Show all columns", "datagrid.column.showAll", Sub() ApplyColumnMenuShowAllColumns(),
                       HasAnyHiddenColumn(), "", DRAVOLIODropDownMenuItemIntent.Default)

        menu.AddSeparator()
        menu.AddAction("Copy visible rows as TSV", "datagrid.export.visibleTsv",
                       Sub() CopyVisibleRowsToClipboard(DRAVOLIODataGridClipboardProfile.FormattedTsvWithHeaders),
                       _view.VisibleRowCount > 0, "", DRAVOLIODropDownMenuItemIntent.Default)
        menu.AddAction("Copy visible rows as CSV", "datagrid.export.visibleCsv",
                       Sub() CopyVisibleRowsToClipboard(DRAVOLIODataGridClipboardProfile.FormattedCsvWithHeaders),
                       _view.VisibleRowCount > 0, "", DRAVOLIODropDownMenuItemIntent.Default)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no runtime services are bound or they offer no float runtime, and the
    ''' menu then silently does not open. Once created, the service is reused until
    ''' BindControlRuntimeServices replaces the services.
    ''' </summary>
    Private Function EnsureColumnContextMenuService() As DropDownMenuPopupService
        If _runtimeServices Is Nothing Then Return Nothing
        Dim floatRuntime = _runtimeServices.TryGetFloatRuntime()
        If floatRuntime Is Nothing Then Return Nothing

        If _columnContextMenuService Is Nothing Then
            _columnContextMenuService = New DropDownMenuPopupService(
                floatRuntime,
                Function() If(Host Is Nothing, Nothing, Host.TryGetContext()),
                Function() ResolveColumnMenuViewportBoundsPx(),
                "DRAVOLIO.DataGrid.ContextMenu",
                "DRAVOLIO.ContextMenu")
            AddHandler _columnContextMenuService.Closed, AddressOf OnColumnMenuClosed
        End If

        Return _columnContextMenuService
    End Function

    ''' <summary>
    ''' Prefers the full surface size from the runtime services. Otherwise it uses a rectangle from
    ''' the origin to the far edge of the header and rows. For example, a header ending at (400, 36)
    ''' and rows ending at (400, 300) give (0, 0, 400, 300).
    ''' </summary>
    Private Function ResolveColumnMenuViewportBoundsPx() As SKRect
        If _runtimeServices IsNot Nothing Then
            Dim size = _runtimeServices.TryGetSurfaceSizePx()
            If size.Width > 1 AndAlso size.Height > 1 Then
                Return New SKRect(0.0F, 0.0F, size.Width, size.Height)
            End If
        End If

        If Not _lastHeaderRect.IsEmpty OrElse Not _lastRowsRect.IsEmpty Then
            Dim right = Math.Max(_lastHeaderRect.Right, _lastRowsRect.Right)
            Dim bottom = Math.Max(_lastHeaderRect.Bottom, _lastRowsRect.Bottom)
            If right > 1.0F AndAlso bottom > 1.0F Then
                Return New SKRect(0.0F, 0.0F, right, bottom)
            End If
        End If

        Return SKRect.Empty
    End Function

    ''' <summary>
    ''' Takes the column rectangle, gives it the header's top and bottom, then clips it to the
    ''' header viewport. Pinned or partly scrolled columns therefore anchor the menu to the part
    ''' that is actually visible.
    ''' </summary>
    Private Function ResolveColumnMenuAnchorRectPx(columnIndex As Integer) As SKRect
        If _lastColumnLayout Is Nothing Then Return SKRect.Empty
        If columnIndex < 0 OrElse columnIndex >= _lastColumnLayout.ColumnRects.Count Then Return SKRect.Empty

        Dim rect = _lastColumnLayout.ColumnRects(columnIndex)
        rect.Top = _lastHeaderRect.Top
        rect.Bottom = _lastHeaderRect.Bottom
        Dim clipped = _lastColumnLayout.ResolveViewportClippedRect(columnIndex, rect, _lastHeaderRect)
        If clipped.Width <= 1.0F OrElse clipped.Height <= 1.0F Then Return SKRect.Empty
        Return clipped
    End Function

    ''' <summary>
    ''' Reads the selected row's value for this column and converts it with the current culture. If
    ''' conversion throws, the row's display text is used instead. A missing row or a null value
    ''' gives an empty string, which disables "Filter by selected value".
    ''' </summary>
    Private Function ResolveSelectedCellFilterText(column As DRAVOLIODataGridColumn) As String
        If column Is Nothing OrElse _selectedRowIndex < 0 Then Return String.Empty

        Dim row = _view.GetVisibleRow(_selectedRowIndex)
        If row Is Nothing Then Return String.Empty

        Dim rawValue = row.GetValue(column.Key)
        If rawValue Is Nothing Then Return String.Empty

        Dim text As String
        Try
            text = Convert.ToString(rawValue, System.Globalization.CultureInfo.CurrentCulture)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIODataGrid.ContextMenu.FilterValue", NameOf(ResolveSelectedCellFilterText))
            text = row.GetText(column)
        End Try

        Return If(text, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Trims the value and shortens it for the menu's shortcut column. For example, a 25-character
    ''' value becomes its first 18 characters followed by an ellipsis.
    ''' </summary>
    Private Shared Function ResolveSelectedCellFilterShortcutText(value As String) As String
        Dim text = If(value, String.Empty).Trim()
        If text.Length = 0 Then Return String.Empty
        If text.Length > 18 Then text = text.Substring(0, 18) & "…"
        Return text
    End Function

    ''' <summary>
    ''' Each menu action wraps the view change in RunWithPreservedSelection, so a Changed event
    ''' raised during the change can track the selected row. It then normalizes again, which here
    ''' only clamps indexes because the preserved row has already been cleared.
    ''' </summary>
    Private Sub ApplyColumnMenuSelectedValueFilter(columnKey As String, valueText As String)
        RunWithPreservedSelection(Sub() _view.SetColumnMenuFilter(columnKey, DRAVOLIODataViewFilterOperator.Equals, valueText))
        NormalizeSelectionAfterDataChange()
        InvalidateVisual()
    End Sub

    Private Sub ApplyColumnMenuClearColumnFilter(columnKey As String)
        RunWithPreservedSelection(Sub() _view.ClearColumnMenuFilter(columnKey))
        NormalizeSelectionAfterDataChange()
        InvalidateVisual()
    End Sub

    Private Sub ApplyColumnMenuClearAllFilters()
        RunWithPreservedSelection(Sub() _view.ClearAllMenuFilters())
        NormalizeSelectionAfterDataChange()
        InvalidateVisual()
    End Sub
    Private Sub ApplyColumnMenuGrouping(columnKey As String)
        RunWithPreservedSelection(Sub() _view.SetColumnMenuGrouping(columnKey))
        NormalizeSelectionAfterDataChange()
        InvalidateVisual()
    End Sub

    Private Sub ApplyColumnMenuClearGrouping()
        RunWithPreservedSelection(Sub() _view.ClearColumnMenuGrouping())
        NormalizeSelectionAfterDataChange()
        InvalidateVisual()
    End Sub

    Private Sub ApplyColumnMenuHideColumn(columnIndex As Integer)
        ' Checked again at run time, because the menu was built earlier. Hiding the last visible
        ' column is refused.
        If Not CanHideColumn(columnIndex) Then Return

        RunWithPreservedSelection(Sub() _view.Columns(columnIndex).IsVisible = False)
        NormalizeSelectionAfterDataChange()
        ' Hiding the selected column moves the selection to the first visible column during
        ' normalization. That column is then scrolled into view.
        EnsureSelectedColumnVisible()
        InvalidateVisual()
    End Sub

    Private Sub ApplyColumnMenuShowColumn(columnIndex As Integer)
        If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then Return

        Dim column = _view.Columns(columnIndex)
        ' Already-visible or missing columns are ignored. This keeps a restore item from a stale
        ' menu harmless.
        If column Is Nothing OrElse column.IsVisible Then Return

        RunWithPreservedSelection(Sub() column.IsVisible = True)
        NormalizeSelectionAfterDataChange()
        EnsureSelectedColumnVisible()
        InvalidateVisual()
    End Sub

    Private Sub ApplyColumnMenuShowAllColumns()
        If Not HasAnyHiddenColumn() Then Return

        RunWithPreservedSelection(Sub()
                                      For Each column In _view.Columns
                                          If column IsNot Nothing Then column.IsVisible = True
                                      Next
                                  End Sub)
        NormalizeSelectionAfterDataChange()
        EnsureSelectedColumnVisible()
        InvalidateVisual()
    End Sub

    Private Sub CopyVisibleRowsToClipboard(profile As DRAVOLIODataGridClipboardProfile)
        ' Copies every visible row and every column index from 0 to Count-1. Math.Max keeps both
        ' end indexes at 0 or more when the view has no rows or no columns. An empty result skips
        ' the clipboard.
        Dim text = DRAVOLIODataGridClipboardBuilder.BuildVisibleRange(_view, 0, Math.Max(0, _view.VisibleRowCount - 1),
                                                                 0, Math.Max(0, _view.Columns.Count - 1),
                                                                 True, profile)
        If text.Length = 0 Then Return

        ' Exceptions from Clipboard.SetText, such as the clipboard being held by another process,
        ' go to the silencer instead of escaping from the menu action.
        Try
            System.Windows.Forms.Clipboard.SetText(text)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIODataGrid.Export.CopyVisibleRows", NameOf(CopyVisibleRowsToClipboard))
        End Try
    End Sub

    Private Sub ApplyColumnMenuAutoFitColumn(columnIndex As Integer, ctx As JalriRexContext)
        If AutoFitColumn(columnIndex, ctx) Then
            InvalidateVisual()
        End If
    End Sub

    Private Sub ApplyColumnMenuAutoFitAll(ctx As JalriRexContext)
        If AutoFitAllResizableColumns(ctx) Then
            InvalidateVisual()
        End If
    End Sub

    Private Function HasAnyResizableVisibleColumn() As Boolean
        For Each column In _view.Columns
            If column IsNot Nothing AndAlso column.IsVisible AndAlso column.CanResize Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Requires a visible column and at least two visible columns in total, so the grid can never
    ''' hide its last visible column.
    ''' </summary>
    Private Function CanHideColumn(columnIndex As Integer) As Boolean
        If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then Return False

        Dim column = _view.Columns(columnIndex)
        If column Is Nothing OrElse Not column.IsVisible Then Return False

        Return ResolveVisibleColumnCount() > 1
    End Function

    Private Function ResolveVisibleColumnCount() As Integer
        Dim count As Integer = 0
        For Each column In _view.Columns
            If column IsNot Nothing AndAlso column.IsVisible Then count += 1
        Next
        Return count
    End Function

    Private Function HasAnyHiddenColumn() As Boolean
        For Each column In _view.Columns
            If column IsNot Nothing AndAlso Not column.IsVisible Then Return True
        Next
        Return False
    End Function

    Private Sub AddHiddenColumnRestoreActions(menu As DRAVOLIODropDownMenuBuilder)
        If menu Is Nothing Then Return

        Dim addedCount As Integer = 0
        Dim maxActions As Integer = DataGridTokens.ColumnChooserHiddenColumnMenuLimit
        ' Adds one "Show …" item per hidden column, in column order, up to
        ' ColumnChooserHiddenColumnMenuLimit items. Further hidden columns can still be restored
        ' with "Show all columns".
        For i As Integer = 0 To _view.Columns.Count - 1
            Dim column = _view.Columns(i)
            If column Is Nothing OrElse column.IsVisible Then Continue For

            ' Copied into a local inside the loop, so each lambda captures its own index instead
            ' of the shared loop variable.
            Dim columnIndex = i
            Dim title = ResolveShowColumnMenuTitle(column)
            menu.AddAction(title, "datagrid.column.show." & column.Key, Sub() ApplyColumnMenuShowColumn(columnIndex),
                           True, "", DRAVOLIODropDownMenuItemIntent.Default)
            addedCount += 1
            If addedCount >= maxActions Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Uses the trimmed header text, or the key when the header is blank, cut to 24 characters plus
    ''' an ellipsis. A header "Customer shipping address line" becomes "Show Customer shipping
    ''' address …".
    ''' </summary>
    Private Shared Function ResolveShowColumnMenuTitle(column As DRAVOLIODataGridColumn) As String
        If column Is Nothing Then Return "Show column"
        Dim label = If(column.HeaderText, String.Empty).Trim()
        If label.Length = 0 Then label = column.Key
        If label.Length > 24 Then label = label.Substring(0, 24) & "…"
        Return "Show " & label
    End Function


    Private Function IsColumnMenuOpen() As Boolean
        Return _columnContextMenuService IsNot Nothing AndAlso _columnContextMenuService.IsOpen
    End Function

    ''' <summary>
    ''' Close exceptions are silenced, and the menu column index is cleared in every case, so the
    ''' header highlight cannot stick.
    ''' </summary>
    Private Sub CloseColumnMenu()
        If _columnContextMenuService IsNot Nothing Then
            Try
                _columnContextMenuService.Close()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIODataGrid.ContextMenu.Close", NameOf(CloseColumnMenu))
            End Try
        End If

        _columnMenuColumnIndex = -1
    End Sub

    ''' <summary>
    ''' Covers menus closed by the popup itself, for example by an outside click, which do not pass
    ''' through CloseColumnMenu.
    ''' </summary>
    Private Sub OnColumnMenuClosed(sender As Object, e As EventArgs)
        _columnMenuColumnIndex = -1
        InvalidateVisual()
    End Sub

#End Region

#Region "Column Resize Interaction"
    ''' <summary>
    ''' An active drag takes priority over hover, so the cue stays on the dragged column even when
    ''' the pointer moves away from its edge.
    ''' </summary>
    Private Function ResolveHeaderResizeCueColumnIndex() As Integer
        If _resizingColumnIndex >= 0 Then Return _resizingColumnIndex
        Return _hoverResizeColumnIndex
    End Function

    ''' <summary>
    ''' Returns the right edge of the resizing column, clipped to the header (or to the layout
    ''' viewport when no header was drawn). Returns -1 when there is no drag, or when the column is
    ''' fully clipped, and then no guide is drawn.
    ''' </summary>
    Private Function ResolveColumnResizeGuideX() As Single
        If _resizingColumnIndex < 0 OrElse _lastColumnLayout Is Nothing OrElse _resizingColumnIndex >= _lastColumnLayout.ColumnRects.Count Then
            Return -1.0F
        End If

        Dim rect = _lastColumnLayout.ColumnRects(_resizingColumnIndex)
        Dim visibleRect = If(_lastHeaderRect.IsEmpty, _lastColumnLayout.ViewportRectPx, _lastHeaderRect)
        rect.Top = visibleRect.Top
        rect.Bottom = visibleRect.Bottom
        Dim clippedRect = _lastColumnLayout.ResolveViewportClippedRect(_resizingColumnIndex, rect, visibleRect)
        If clippedRect.Width <= 0.0F Then Return -1.0F
        Return clippedRect.Right
    End Function

    Private Function HitTestColumn(ptPx As SKPoint) As Integer
        If _lastColumnLayout Is Nothing Then Return -1
        Return NormalizeColumnIndex(_lastColumnLayout.HitTestColumn(ptPx.X))
    End Function

    ''' <summary>
    ''' Checks only columns realized in the last layout that are visible and resizable. A hit is a
    ''' pointer X within the resize slop of the clipped right edge; the slop is given in DIPs and
    ''' converted with _lastDpi. The first match in realized order wins.
    ''' </summary>
    Private Function HitTestColumnResizeEdge(xPx As Single) As Integer
        If _lastColumnLayout Is Nothing Then Return -1

        For Each columnIndex In _lastColumnLayout.RealizedColumnIndexes
            If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count OrElse columnIndex >= _lastColumnLayout.ColumnRects.Count Then Continue For

            Dim column = _view.Columns(columnIndex)
            If column Is Nothing OrElse Not column.IsVisible OrElse Not column.CanResize Then Continue For

            Dim rect = _lastColumnLayout.ColumnRects(columnIndex)
            Dim visibleRect = If(_lastHeaderRect.IsEmpty, _lastColumnLayout.ViewportRectPx, _lastHeaderRect)
            rect.Top = visibleRect.Top
            rect.Bottom = visibleRect.Bottom
            Dim clippedRect = _lastColumnLayout.ResolveViewportClippedRect(columnIndex, rect, visibleRect)
            If clippedRect.Width <= 0.0F Then Continue For
            If Math.Abs(xPx - clippedRect.Right) <= DataGridTokens.ToPx(DataGridTokens.ResizeHitSlopDip, _lastDpi) Then Return columnIndex
        Next

        Return -1
    End Function

    ''' <summary>
    ''' The minimum width falls back to 24 DIP and the current width to 140 DIP when the column's
    ''' values are unusable. Hover row highlighting is cleared so that only the resize cue shows
    ''' during the drag.
    ''' </summary>
    Private Sub BeginColumnResize(columnIndex As Integer, startXpx As Single)
        If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then Return

        Dim column = _view.Columns(columnIndex)
        If column Is Nothing OrElse Not column.IsVisible OrElse Not column.CanResize Then Return

        Dim minWidthDip = DRAVOLIOResizeInteractionPolicy.NormalizeMinimumDip(column.MinWidthDip, 24.0F)
        Dim widthDip = DRAVOLIOResizeInteractionPolicy.NormalizeWidthDip(column.WidthDip, minWidthDip, 140.0F)
        If _columnResize.Begin(columnIndex, startXpx, widthDip, minWidthDip, 32768.0F, 1.0F) Then
            _resizingColumnIndex = columnIndex
            _hoverResizeColumnIndex = columnIndex
            _hoverRowIndex = -1
            UpdateColumnResizeCursor()
        End If
    End Sub

    Private Sub UpdateColumnResize(ctx As JalriRexContext, ptPx As SKPoint)
        ' The column may have been removed, hidden or made non-resizable while the drag was
        ' running. In that case the drag is ended without a release point and the hover cue is
        ' cleared.
        If _resizingColumnIndex < 0 OrElse _resizingColumnIndex >= _view.Columns.Count Then
            EndColumnResize(Nothing)
            Return
        End If

        Dim column = _view.Columns(_resizingColumnIndex)
        If column Is Nothing OrElse Not column.IsVisible OrElse Not column.CanResize Then
            EndColumnResize(Nothing)
            Return
        End If

        ' Starts from the column's current width. The column is changed only when both the drag
        ' controller and SetWidthDipFromResize report a change. The cache is then invalidated
        ' because the new width feeds the total and pinned widths.
        Dim widthDip = column.WidthDip
        If _columnResize.Update(ptPx.X, SafeDpi(ctx), widthDip) AndAlso column.SetWidthDipFromResize(widthDip) Then
            _columnViewportCache.Invalidate()
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' When a release point is given, the hover cue is recomputed there, so the resize cursor stays
    ''' if the pointer still rests on an edge. Returns False when no drag was active.
    ''' </summary>
    Private Function EndColumnResize(ptPx As SKPoint?) As Boolean
        If _resizingColumnIndex < 0 AndAlso Not _columnResize.IsDragging Then Return False

        _columnResize.EndDrag()
        _resizingColumnIndex = -1
        _hoverResizeColumnIndex = If(ptPx.HasValue, HitTestColumnResizeEdge(ptPx.Value.X), -1)
        UpdateColumnResizeCursor()
        Return True
    End Function

    ''' <summary>
    ''' Used on Escape, pointer cancel, focus loss and data changes. Unlike ending a drag, it always
    ''' clears the hover cue and resets the cursor.
    ''' </summary>
    Private Function CancelColumnResize() As Boolean
        If _resizingColumnIndex < 0 AndAlso Not _columnResize.IsDragging Then Return False

        _columnResize.Cancel()
        _resizingColumnIndex = -1
        _hoverResizeColumnIndex = -1
        UpdateColumnResizeCursor()
        Return True
    End Function

    Private Sub UpdateColumnResizeCursor()
        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(_resizingColumnIndex >= 0 OrElse _hoverResizeColumnIndex >= 0)
    End Sub

    Private Sub ResetColumnResizeCursor()
        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(False)
    End Sub

    ''' <summary>
    ''' Measures the header in Button style and the first AutoFitSampleRowLimit visible rows in Body
    ''' style, then adds 34 DIP. The result is clamped between MinWidthDip and
    ''' AutoFitMaximumWidthDip. For example, a 60 DIP header and a widest cell of 120 DIP give 154
    ''' DIP. Returns False when the width would change by less than 0.0001.
    ''' </summary>
    Private Function AutoFitColumn(columnIndex As Integer, ctx As JalriRexContext) As Boolean
        If ctx Is Nothing Then Return False
        If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then Return False

        Dim column = _view.Columns(columnIndex)
        If column Is Nothing OrElse Not column.IsVisible OrElse Not column.CanResize Then Return False

        Dim desiredWidthDip = MeasureColumnTextWidthDip(ctx, column.HeaderText, DRAVOLIOTypography.DRAVOLIOTextStyle.Button)
        For rowIndex As Integer = 0 To Math.Min(_view.VisibleRowCount, DataGridTokens.AutoFitSampleRowLimit) - 1
            Dim row = _view.GetVisibleRow(rowIndex)
            If row Is Nothing Then Continue For
            desiredWidthDip = Math.Max(desiredWidthDip,
                                       MeasureColumnTextWidthDip(ctx, row.GetText(column), DRAVOLIOTypography.DRAVOLIOTextStyle.Body))
        Next

        desiredWidthDip += 34.0F
        desiredWidthDip = Math.Max(column.MinWidthDip, Math.Min(DataGridTokens.AutoFitMaximumWidthDip, desiredWidthDip))
        If Math.Abs(column.WidthDip - desiredWidthDip) < 0.0001F Then Return False

        column.WidthDip = desiredWidthDip
        Return True
    End Function

    ''' <summary>
    ''' Tries every column, because AutoFitColumn itself skips hidden and non-resizable ones.
    ''' Returns True if any width changed.
    ''' </summary>
    Private Function AutoFitAllResizableColumns(ctx As JalriRexContext) As Boolean
        If ctx Is Nothing Then Return False

        Dim changed = False
        For columnIndex As Integer = 0 To _view.Columns.Count - 1
            If AutoFitColumn(columnIndex, ctx) Then changed = True
        Next
        Return changed
    End Function

    ''' <summary>
    ''' Measures single-line text with unbounded width through the default measurer. A null
    ''' measurement gives 0, and a null text is measured as empty.
    ''' </summary>
    Private Shared Function MeasureColumnTextWidthDip(ctx As JalriRexContext,
                                                      text As String,
                                                      style As DRAVOLIOTypography.DRAVOLIOTextStyle) As Single
        Dim measurement = DRAVOLIOLayoutTextMeasureGateway.DefaultTextMeasurer.MeasureText(
            New DRAVOLIOTextMeasureRequest(If(text, String.Empty),
                                      style,
                                      Single.PositiveInfinity,
                                      False,
                                      ctx))
        If measurement Is Nothing Then Return 0.0F
        Return Math.Max(0.0F, measurement.Size.Width)
    End Function
#End Region

#Region "Rows"
    Public ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIODataGridRow)
        Get
            Return _view.Rows
        End Get
    End Property

    Public ReadOnly Property VisibleRowCount As Integer
        Get
            Return _view.VisibleRowCount
        End Get
    End Property

    Public Function AddRow(ParamArray values() As Object) As DRAVOLIODataGridRow
        Return _view.AddRow(values)
    End Function

    Public Function AddRow(row As DRAVOLIODataGridRow) As DRAVOLIODataGridRow
        Return _view.AddRow(row)
    End Function

    Public Function SetFilterText(filterText As String) As DRAVOLIODataGrid
        RunWithPreservedSelection(Sub() _view.SetFilterText(filterText))
        NormalizeSelectionAfterDataChange()
        Return Me
    End Function

    ''' <summary>
    ''' Checked in order: no columns at all, then rows that exist but are all filtered out by filter
    ''' text, then an empty data set.
    ''' </summary>
    Private Function ResolveEmptyStateText() As String
        If _view.Columns.Count = 0 Then Return "Add columns to begin"
        If _view.Rows.Count > 0 AndAlso _view.FilterText.Length > 0 Then Return "No matching rows"
        Return "No rows"
    End Function

    Private Function HitTestRow(ptPx As SKPoint) As Integer
        If Not IsPointInRowsViewport(ptPx) Then Return -1
        Return ResolveRowIndexFromViewportY(ptPx.Y)
    End Function

    Private Function HitTestRowSelector(ptPx As SKPoint) As Integer
        If Not IsPointInRowSelectorRows(ptPx) Then Return -1
        Return ResolveRowIndexFromViewportY(ptPx.Y)
    End Function

    Private Function HitTestRowFromAnyRowSurface(ptPx As SKPoint) As Integer
        If IsPointInRowsViewport(ptPx) OrElse IsPointInRowSelectorRows(ptPx) Then
            Return ResolveRowIndexFromViewportY(ptPx.Y)
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Clamps Y into the rows rectangle, so points on its edges still map to the first or last row
    ''' in view. It then adds the scroll offset to get a content offset. For example, rows top 50,
    ''' scroll offset 100 and Y 80 give a content Y of 130, which the virtualization coordinator
    ''' turns into a row index.
    ''' </summary>
    Private Function ResolveRowIndexFromViewportY(yPx As Single) As Integer
        If _scroll Is Nothing OrElse _lastRowsRect.IsEmpty Then Return -1

        Dim rowHeightPx = Math.Max(1.0F, _lastRowHeightPx)
        Dim clampedY = Math.Max(_lastRowsRect.Top, Math.Min(_lastRowsRect.Bottom - 1.0F, yPx))
        Dim contentY = clampedY - _lastRowsRect.Top + _scroll.Offset
        Dim index = _virtualization.ResolveRowIndexAtOffset(_view.VisibleRowCount, rowHeightPx, contentY)
        Return NormalizeRowIndex(index)
    End Function

    ''' <summary>
    ''' Both row surfaces need the scroll adapter. Before the first Render they report no hit.
    ''' </summary>
    Private Function IsPointInRowsViewport(ptPx As SKPoint) As Boolean
        If _scroll Is Nothing OrElse _lastRowsRect.IsEmpty Then Return False
        Return _lastRowsRect.Contains(ptPx.X, ptPx.Y)
    End Function

    Private Function IsPointInRowSelectorRows(ptPx As SKPoint) As Boolean
        If _scroll Is Nothing OrElse _lastRowSelectorRowsRect.IsEmpty Then Return False
        Return _lastRowSelectorRowsRect.Contains(ptPx.X, ptPx.Y)
    End Function

    Private Function IsPointInRowSelectorHeader(ptPx As SKPoint) As Boolean
        If _lastRowSelectorHeaderRect.IsEmpty Then Return False
        Return _lastRowSelectorHeaderRect.Contains(ptPx.X, ptPx.Y)
    End Function
#End Region

#Region "Selection"
    ''' <summary>
    ''' Switching to None clears the selection and raises SelectionChanged. Switching between Cell
    ''' and Row only renormalizes the fields, without raising an event, so a column index is dropped
    ''' or restored silently.
    ''' </summary>
    Public Property SelectionMode As DRAVOLIODataGridSelectionMode
        Get
            Return _selectionMode
        End Get
        Set(value As DRAVOLIODataGridSelectionMode)
            If _selectionMode = value Then Return

            _selectionMode = value
            If _selectionMode = DRAVOLIODataGridSelectionMode.None Then
                SetSelectedCell(-1, -1, shouldRaiseSelectionEvent:=True)
            Else
                NormalizeSelectionAfterDataChange()
            End If
            InvalidateVisual()
        End Set
    End Property

    Public Property SelectedRowIndex As Integer
        Get
            Return _selectedRowIndex
        End Get
        Set(value As Integer)
            ' Keeps the current column, or column 0 when none is selected. An out-of-range row
            ' becomes -1, which also clears the column inside SetSelectedCell.
            SetSelectedCell(NormalizeRowIndex(value), If(_selectedColumnIndex >= 0, _selectedColumnIndex, 0), shouldRaiseSelectionEvent:=True)
        End Set
    End Property

    Public Property SelectedColumnIndex As Integer
        Get
            Return _selectedColumnIndex
        End Get
        Set(value As Integer)
            SetSelectedCell(If(_selectedRowIndex >= 0, _selectedRowIndex, 0), NormalizeColumnIndex(value), shouldRaiseSelectionEvent:=True)
        End Set
    End Property

    ''' <summary>
    ''' Copies the current selection range as formatted TSV without headers, using the same range
    ''' logic as Ctrl+C.
    ''' </summary>
    Public Function CopySelectionText() As String
        Return CreateClipboardText(DRAVOLIODataGridClipboardProfile.FormattedTsv)
    End Function

    ''' <summary>
    ''' The selected row object is captured before the action runs and is cleared in Finally, even
    ''' if the action throws. This keeps a stale row from steering a later, unrelated Changed event.
    ''' </summary>
    Private Sub RunWithPreservedSelection(action As Action)
        If action Is Nothing Then Return
        _preservedSelectionRow = ResolveSelectedRowReference()
        Try
            action()
        Finally
            _preservedSelectionRow = Nothing
        End Try
    End Sub

    Private Function ResolveSelectedRowReference() As DRAVOLIODataGridRow
        If _selectedRowIndex < 0 Then Return Nothing
        Return _view.GetVisibleRow(_selectedRowIndex)
    End Function

    ''' <summary>
    ''' The row is clamped, not rejected, so Ctrl+Up, which passes -VisibleRowCount, lands on row 0.
    ''' The column moves over visible columns only, and only in Cell mode.
    ''' </summary>
    Private Sub MoveSelection(rowDelta As Integer, columnDelta As Integer, extendRange As Boolean)
        Dim currentRow = ResolveActiveRowIndex()
        Dim currentColumn = ResolveActiveColumnIndex()
        Dim nextRow = ClampRowIndex(currentRow + rowDelta)
        Dim nextColumn = If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell, StepVisibleColumnIndex(currentColumn, columnDelta), -1)
        SetSelectedCell(nextRow, nextColumn, shouldRaiseSelectionEvent:=True, extendRange:=extendRange)
    End Sub

    ''' <summary>
    ''' The single place where the selection fields change. Row mode forces the column to -1, and an
    ''' invalid row clears the column too. The anchor moves with the current cell unless extendRange
    ''' is set and the existing anchor is still valid.
    ''' </summary>
    Private Sub SetSelectedCell(rowIndex As Integer, columnIndex As Integer, shouldRaiseSelectionEvent As Boolean,
                                Optional extendRange As Boolean = False,
                                Optional ensureVisible As Boolean = True)
        Dim normalizedRow = NormalizeRowIndex(rowIndex)
        Dim normalizedColumn = If(_selectionMode = DRAVOLIODataGridSelectionMode.Row, -1, NormalizeColumnIndex(columnIndex))

        If normalizedRow < 0 Then normalizedColumn = -1

        Dim nextAnchorRow = _selectionAnchorRowIndex
        Dim nextAnchorColumn = _selectionAnchorColumnIndex

        If normalizedRow < 0 OrElse Not extendRange OrElse Not HasValidSelectionAnchor() Then
            nextAnchorRow = normalizedRow
            nextAnchorColumn = normalizedColumn
        End If

        ' Nothing changed, so there is no scroll, no repaint and no SelectionChanged. Repeated
        ' moves against an edge stay silent.
        If _selectedRowIndex = normalizedRow AndAlso
           _selectedColumnIndex = normalizedColumn AndAlso
           _selectionAnchorRowIndex = nextAnchorRow AndAlso
           _selectionAnchorColumnIndex = nextAnchorColumn Then
            Return
        End If

        _selectedRowIndex = normalizedRow
        _selectedColumnIndex = normalizedColumn
        _selectionAnchorRowIndex = nextAnchorRow
        _selectionAnchorColumnIndex = nextAnchorColumn
        If ensureVisible Then EnsureSelectedVisible()
        InvalidateVisual()

        If shouldRaiseSelectionEvent Then
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' In Row mode this is a plain row selection. In Cell mode the anchor is placed directly on the
    ''' first visible column and the current cell on the last visible column, so the whole row width
    ''' is selected. ensureVisible is False, so neither the rows nor the horizontal viewport scroll
    ''' to chase the last column.
    ''' </summary>
    Private Sub SetSelectedRowRange(rowIndex As Integer, shouldRaiseSelectionEvent As Boolean, Optional extendRows As Boolean = False)
        Dim normalizedRow = NormalizeRowIndex(rowIndex)
        If normalizedRow < 0 Then Return

        If _selectionMode = DRAVOLIODataGridSelectionMode.Row Then
            SetSelectedCell(normalizedRow, -1, shouldRaiseSelectionEvent, extendRange:=extendRows)
            Return
        End If

        If _selectionMode <> DRAVOLIODataGridSelectionMode.Cell Then Return

        Dim firstColumn = GetFirstVisibleColumnIndex()
        Dim lastColumn = GetLastVisibleColumnIndex()
        If firstColumn < 0 OrElse lastColumn < 0 Then Return

        ' When rows are extended from a valid anchor row, that row is kept. For example, anchor
        ' row 3 and a drag to row 8 select rows 3 to 8 across all visible columns.
        Dim anchorRow = If(extendRows AndAlso NormalizeRowIndex(_selectionAnchorRowIndex) >= 0, _selectionAnchorRowIndex, normalizedRow)
        _selectionAnchorRowIndex = anchorRow
        _selectionAnchorColumnIndex = firstColumn
        SetSelectedCell(normalizedRow, lastColumn, shouldRaiseSelectionEvent, extendRange:=True, ensureVisible:=False)
    End Sub

    ''' <summary>
    ''' Writes the fields directly, so no SelectionChanged is raised and nothing is scrolled. A
    ''' preserved row that is still visible moves the selection to its new index and collapses the
    ''' anchor onto it. Otherwise indexes are clamped, and an invalid row falls back to row 0 when
    ''' any rows exist.
    ''' </summary>
    Private Sub NormalizeSelectionAfterDataChange(Optional preservedSelectionRow As DRAVOLIODataGridRow = Nothing)
        If _selectionMode = DRAVOLIODataGridSelectionMode.None Then
            _selectedRowIndex = -1
            _selectedColumnIndex = -1
            _selectionAnchorRowIndex = -1
            _selectionAnchorColumnIndex = -1
            Return
        End If

        If preservedSelectionRow IsNot Nothing Then
            Dim visibleIndex = _view.GetVisibleIndexOfRow(preservedSelectionRow)
            If visibleIndex >= 0 Then
                _selectedRowIndex = visibleIndex
            End If
        End If

        _selectedRowIndex = NormalizeRowIndex(_selectedRowIndex)
        If _selectedRowIndex = -1 AndAlso _view.VisibleRowCount > 0 Then
            _selectedRowIndex = 0
        End If

        If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
            _selectedColumnIndex = NormalizeColumnIndex(_selectedColumnIndex)
            ' A hidden or removed selected column falls back to the first visible column, which is
            ' -1 when none are visible.
            If _selectedColumnIndex = -1 Then _selectedColumnIndex = GetFirstVisibleColumnIndex()
        Else
            _selectedColumnIndex = -1
        End If

        If preservedSelectionRow IsNot Nothing Then
            _selectionAnchorRowIndex = _selectedRowIndex
            _selectionAnchorColumnIndex = If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell, _selectedColumnIndex, -1)
        Else
            _selectionAnchorRowIndex = NormalizeRowIndex(_selectionAnchorRowIndex)
            If _selectionAnchorRowIndex = -1 Then _selectionAnchorRowIndex = _selectedRowIndex

            If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                _selectionAnchorColumnIndex = NormalizeColumnIndex(_selectionAnchorColumnIndex)
                If _selectionAnchorColumnIndex = -1 Then _selectionAnchorColumnIndex = _selectedColumnIndex
            Else
                _selectionAnchorColumnIndex = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' NormalizeRowIndex rejects out-of-range values, while ClampRowIndex pins them. With 10
    ''' visible rows, Normalize(12) returns -1 and Clamp(12) returns 9. Both return -1 when there
    ''' are no rows.
    ''' </summary>
    Private Function NormalizeRowIndex(value As Integer) As Integer
        If value < 0 OrElse value >= _view.VisibleRowCount Then Return -1
        Return value
    End Function

    ''' <summary>
    ''' A column index counts as valid only if it is in range and that column is visible. Every
    ''' selection and column step path goes through this check.
    ''' </summary>
    Private Function NormalizeColumnIndex(value As Integer) As Integer
        If value < 0 OrElse value >= _view.Columns.Count Then Return -1

        Dim column = _view.Columns(value)
        If column Is Nothing OrElse Not column.IsVisible Then Return -1

        Return value
    End Function

    Private Function ClampRowIndex(value As Integer) As Integer
        If _view.VisibleRowCount <= 0 Then Return -1
        If value < 0 Then Return 0
        If value >= _view.VisibleRowCount Then Return _view.VisibleRowCount - 1
        Return value
    End Function

    ''' <summary>
    ''' Keyboard moves start from row 0 when nothing is selected.
    ''' </summary>
    Private Function ResolveActiveRowIndex() As Integer
        If _selectedRowIndex >= 0 Then Return _selectedRowIndex
        Return ClampRowIndex(0)
    End Function

    Private Function ResolveActiveColumnIndex() As Integer
        If _selectionMode <> DRAVOLIODataGridSelectionMode.Cell Then Return -1

        Dim value = NormalizeColumnIndex(_selectedColumnIndex)
        If value >= 0 Then Return value

        Return GetFirstVisibleColumnIndex()
    End Function

    Private Function GetFirstVisibleColumnIndex() As Integer
        For i As Integer = 0 To _view.Columns.Count - 1
            Dim column = _view.Columns(i)
            If column IsNot Nothing AndAlso column.IsVisible Then Return i
        Next
        Return -1
    End Function

    Private Function GetLastVisibleColumnIndex() As Integer
        For i As Integer = _view.Columns.Count - 1 To 0 Step -1
            Dim column = _view.Columns(i)
            If column IsNot Nothing AndAlso column.IsVisible Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Steps over hidden columns one visible column at a time. An invalid start begins at the last
    ''' visible column for negative moves and at the first for positive ones. Running past either
    ''' end stops at the first or last visible column. For example, with columns 0 to 4 and column 2
    ''' hidden, moving +1 from 1 gives 3, and +10 gives 4.
    ''' </summary>
    Private Function StepVisibleColumnIndex(currentColumnIndex As Integer, delta As Integer) As Integer
        If _selectionMode <> DRAVOLIODataGridSelectionMode.Cell Then Return -1
        If delta = 0 Then Return NormalizeColumnIndex(currentColumnIndex)

        Dim current = NormalizeColumnIndex(currentColumnIndex)
        If current < 0 Then current = If(delta < 0, GetLastVisibleColumnIndex(), GetFirstVisibleColumnIndex())
        If current < 0 Then Return -1

        Dim [step] = If(delta < 0, -1, 1)
        Dim remaining = Math.Abs(delta)
        Dim index = current

        Do While remaining > 0
            Dim nextRaw = index
            Do
                nextRaw += [step]

                If nextRaw < 0 Then Return GetFirstVisibleColumnIndex()
                If nextRaw >= _view.Columns.Count Then Return GetLastVisibleColumnIndex()
            Loop While NormalizeColumnIndex(nextRaw) < 0

            index = nextRaw
            remaining -= 1
        Loop

        Return NormalizeColumnIndex(index)
    End Function

    ''' <summary>
    ''' An anchor is only usable if its row is still visible and, outside Row mode, its column is
    ''' visible too. Otherwise SetSelectedCell and ResolveSelectionRange fall back to the current
    ''' cell.
    ''' </summary>
    Private Function HasValidSelectionAnchor() As Boolean
        If NormalizeRowIndex(_selectionAnchorRowIndex) < 0 Then Return False
        If _selectionMode = DRAVOLIODataGridSelectionMode.Row Then Return True
        Return NormalizeColumnIndex(_selectionAnchorColumnIndex) >= 0
    End Function

    ''' <summary>
    ''' One page is the number of whole rows that fit in view, minus one, with at least 1. For
    ''' example, a 300 px rows area with 36 px rows gives floor(8.33) - 1 = 7. Before a rows area
    ''' has been drawn, the fallback token is used.
    ''' </summary>
    Private Function ResolveKeyboardPageRowStep() As Integer
        If _lastRowsRect.IsEmpty OrElse _lastRowHeightPx <= 0.0F Then Return DataGridTokens.KeyboardPageFallbackRowStep
        Return Math.Max(1, CInt(Math.Floor(_lastRowsRect.Height / _lastRowHeightPx)) - 1)
    End Function

    ''' <summary>
    ''' Places the anchor at row 0 and the first visible column, and the current cell at the last
    ''' row and last visible column. Cell mode with no visible column does nothing.
    ''' </summary>
    Private Sub SelectAllVisible()
        If _view.VisibleRowCount <= 0 Then Return

        Dim anchorColumn = If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell, GetFirstVisibleColumnIndex(), -1)
        Dim lastColumn = If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell, GetLastVisibleColumnIndex(), -1)
        If _selectionMode = DRAVOLIODataGridSelectionMode.Cell AndAlso (anchorColumn < 0 OrElse lastColumn < 0) Then Return

        _selectionAnchorRowIndex = 0
        _selectionAnchorColumnIndex = anchorColumn
        SetSelectedCell(_view.VisibleRowCount - 1, lastColumn, shouldRaiseSelectionEvent:=True, extendRange:=True)
    End Sub

    ''' <summary>
    ''' Builds an ordered rectangle from the anchor and the current cell. For example, anchor (5, 3)
    ''' and current (2, 1) give rows 2 to 5 and columns 1 to 3. A negative end on either axis makes
    ''' that axis -1 to -1.
    ''' </summary>
    Private Sub ResolveSelectionRange(ByRef rowStart As Integer,
                                      ByRef rowEnd As Integer,
                                      ByRef columnStart As Integer,
                                      ByRef columnEnd As Integer)
        Dim anchorRow = If(HasValidSelectionAnchor(), _selectionAnchorRowIndex, _selectedRowIndex)
        Dim anchorColumn = If(HasValidSelectionAnchor(), _selectionAnchorColumnIndex, _selectedColumnIndex)
        Dim currentRow = _selectedRowIndex
        Dim currentColumn = _selectedColumnIndex

        rowStart = Math.Min(anchorRow, currentRow)
        rowEnd = Math.Max(anchorRow, currentRow)
        If rowStart < 0 OrElse rowEnd < 0 Then
            rowStart = -1
            rowEnd = -1
        End If

        If _selectionMode = DRAVOLIODataGridSelectionMode.Row Then
            columnStart = -1
            columnEnd = -1
            Return
        End If

        anchorColumn = NormalizeColumnIndex(anchorColumn)
        currentColumn = NormalizeColumnIndex(currentColumn)
        If anchorColumn < 0 OrElse currentColumn < 0 Then
            columnStart = -1
            columnEnd = -1
        Else
            columnStart = Math.Min(anchorColumn, currentColumn)
            columnEnd = Math.Max(anchorColumn, currentColumn)
        End If
    End Sub

    ''' <summary>
    ''' Returns empty with no selection or no rows. Otherwise it builds text for the resolved range,
    ''' passing whether the grid is in Row mode.
    ''' </summary>
    Private Function CreateClipboardText(profile As DRAVOLIODataGridClipboardProfile) As String
        If _selectedRowIndex < 0 OrElse _view.VisibleRowCount <= 0 Then Return String.Empty

        Dim rowStart As Integer
        Dim rowEnd As Integer
        Dim columnStart As Integer
        Dim columnEnd As Integer
        ResolveSelectionRange(rowStart, rowEnd, columnStart, columnEnd)
        If rowStart < 0 OrElse rowEnd < rowStart Then Return String.Empty

        Return DRAVOLIODataGridClipboardBuilder.BuildVisibleRange(_view, rowStart, rowEnd, columnStart, columnEnd,
                                                             _selectionMode = DRAVOLIODataGridSelectionMode.Row, profile)
    End Function
#End Region

#Region "Edit"
    ''' <summary>
    ''' rowIndex is a visible-row index. Read-only, hidden or missing columns refuse to edit. Asking
    ''' for the cell already being edited succeeds without restarting. Another active edit must
    ''' commit first, and if that commit fails, that edit stays active and False is returned.
    ''' </summary>
    Public Function BeginCellEdit(rowIndex As Integer, columnIndex As Integer) As Boolean
        Dim row = _view.GetVisibleRow(rowIndex)
        If row Is Nothing Then Return False

        If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then Return False
        Dim column = _view.Columns(columnIndex)
        If column Is Nothing OrElse column.IsReadOnly OrElse Not column.IsVisible Then Return False

        If IsCellEditActive(rowIndex, columnIndex) Then Return True
        If IsCellEditActive() AndAlso Not CommitActiveCellEdit() Then Return False

        Dim address As New DRAVOLIODataGridCellAddress(rowIndex, columnIndex)
        Dim originalValue = row.GetValue(column.Key)
        ' The session receives the original value for the column. If it declines to start, no edit
        ' state is stored.
        Dim editSession = DRAVOLIODataGridCellEditSession.Begin(address, column, originalValue)
        If editSession Is Nothing Then Return False

        _editingAddress = address
        _editingOriginalValue = originalValue
        _editSession = editSession
        ' Selects the edited cell, which also scrolls it into view and raises SelectionChanged.
        SetSelectedCell(rowIndex, columnIndex, shouldRaiseSelectionEvent:=True)
        InvalidateVisual()
        Return True
    End Function

    Public Function CommitCellEdit(value As Object) As Boolean
        If _editingAddress Is Nothing OrElse Not _editingAddress.IsValid Then Return False

        Dim address = _editingAddress
        Dim originalValue = _editingOriginalValue
        ' If the view rejects the value, the edit stays active with a validation message, so the
        ' user can correct the text instead of losing it.
        If Not _view.TrySetCellValue(address.RowIndex, address.ColumnIndex, value) Then
            If _editSession IsNot Nothing Then _editSession.SetValidationFailure("The cell cannot accept this value.")
            InvalidateVisual()
            Return False
        End If

        ' The edit state is cleared before CellValueChanged is raised, so handlers see no active
        ' edit. The event carries the value captured when the edit began as the old value.
        _editingAddress = Nothing
        _editingOriginalValue = Nothing
        _editSession = Nothing
        InvalidateVisual()

        RaiseEvent CellValueChanged(Me, New DRAVOLIODataGridCellValueChangedEventArgs(address, originalValue, value))
        Return True
    End Function

    ''' <summary>
    ''' Discards the session without writing anything to the view. Safe to call when no edit is
    ''' active.
    ''' </summary>
    Public Sub CancelCellEdit()
        _editingAddress = Nothing
        _editingOriginalValue = Nothing
        _editSession = Nothing
        InvalidateVisual()
    End Sub

    Private Function IsCellEditActive() As Boolean
        Return _editSession IsNot Nothing AndAlso _editingAddress IsNot Nothing AndAlso _editingAddress.IsValid
    End Function

    Private Function IsCellEditActive(rowIndex As Integer, columnIndex As Integer) As Boolean
        If Not IsCellEditActive() Then Return False
        Return _editingAddress.RowIndex = rowIndex AndAlso _editingAddress.ColumnIndex = columnIndex
    End Function

    ''' <summary>
    ''' Returns True when nothing needs committing, so callers can chain it before starting other
    ''' actions. The session turns its text into a value first, and either a conversion or a view
    ''' rejection keeps the edit open and returns False.
    ''' </summary>
    Private Function CommitActiveCellEdit() As Boolean
        If Not IsCellEditActive() Then Return True

        Dim value As Object = Nothing
        Dim validation As DRAVOLIODataGridCellEditValidationResult = Nothing
        If Not _editSession.TryResolveCommitValue(value, validation) Then
            InvalidateVisual()
            Return False
        End If

        If Not CommitCellEdit(value) Then
            InvalidateVisual()
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Keyboard ownership is intentionally reversed during cell edit: printable
    ''' input, IME composition, caret movement, selection and clipboard editing
    ''' are consumed by DRAVOLIODataGridCellEditSession before grid navigation. This
    ''' prevents Enter, Tab, F2, arrows or Escape from ever bypassing text input.
    ''' </summary>
    Private Function HandleActiveEditKeyDown(keyCode As Keys, controlPressed As Boolean, shiftPressed As Boolean) As Boolean
        If Not IsCellEditActive() Then Return False

        ' Enter and Escape are always consumed. Tab moves to the next or previous visible column
        ' only after a successful commit, and a failed commit keeps focus in the edit.
        Select Case keyCode
            Case Keys.Enter
                CommitActiveCellEdit()
                Return True
            Case Keys.Escape
                CancelCellEdit()
                Return True
            Case Keys.Tab
                If Not CommitActiveCellEdit() Then Return True
                MoveSelection(0, If(shiftPressed, -1, 1), extendRange:=False)
                Return True
            ' Ctrl+V is consumed even when the clipboard holds no text. A V without Control falls
            ' through to the session as ordinary input.
            Case Keys.V
                If controlPressed Then
                    If System.Windows.Forms.Clipboard.ContainsText() Then
                        _editSession.PasteText(System.Windows.Forms.Clipboard.GetText())
                        InvalidateVisual()
                    End If
                    Return True
                End If
            Case Keys.C
                ' Copies the selected edit text, or the whole edit text when nothing is selected,
                ' and never the grid selection.
                If controlPressed Then
                    Dim text = If(_editSession.HasSelection, _editSession.SelectedText, _editSession.Text)
                    If text.Length > 0 Then System.Windows.Forms.Clipboard.SetText(text)
                    Return True
                End If
        End Select

        ' All remaining keys, including arrows and Home/End, go to the session. Returning False
        ' leaves the key unhandled by the grid's navigation as well.
        If _editSession.HandleKeyDown(keyCode, controlPressed, shiftPressed) Then
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Copies the session's text, caret, selection and validation state into a value the renderer
    ''' can draw. Returns Nothing when no edit is active.
    ''' </summary>
    Private Function CreateEditPresentation() As DRAVOLIODataGridCellEditPresentation
        If Not IsCellEditActive() Then Return Nothing
        Return New DRAVOLIODataGridCellEditPresentation(_editingAddress.RowIndex,
                                                   _editingAddress.ColumnIndex,
                                                   _editSession.Text,
                                                   _editSession.CaretIndex,
                                                   _editSession.SelectionStart,
                                                   _editSession.SelectionLength,
                                                   _editSession.IsDirty,
                                                   _editSession.HasValidationError,
                                                   _editSession.ValidationMessage)
    End Function

    ''' <summary>
    ''' Formats the key with the invariant culture, for example "3:2", so it always matches for the
    ''' same cell.
    ''' </summary>
    Private Shared Function CreateCellDoubleClickKey(rowIndex As Integer, columnIndex As Integer) As String
        Return rowIndex.ToString(Globalization.CultureInfo.InvariantCulture) & ":" & columnIndex.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
#End Region

#Region "Geometry"
    Public Property RowHeightDip As Single
        Get
            Return _rowHeightDip
        End Get
        Set(value As Single)
            ' The value is normalized before comparison, and a change under 0.0001 DIP neither
            ' stores nor repaints.
            Dim normalized = DRAVOLIOIntrinsicControlSizeMetrics.NormalizeDataGridExtent(value, isHeader:=False)
            If Math.Abs(_rowHeightDip - normalized) < 0.0001F Then Return
            _rowHeightDip = normalized
            InvalidateVisual()
        End Set
    End Property

    Public Property HeaderHeightDip As Single
        Get
            Return _headerHeightDip
        End Get
        Set(value As Single)
            Dim normalized = DRAVOLIOIntrinsicControlSizeMetrics.NormalizeDataGridExtent(value, isHeader:=True)
            If Math.Abs(_headerHeightDip - normalized) < 0.0001F Then Return
            _headerHeightDip = normalized
            InvalidateVisual()
        End Set
    End Property
#End Region

#Region "Render"
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        ' The scroll adapter is created on the first frame. Until then mouse handlers return early
        ' because they need it.
        EnsureScroll(ctx)

        Dim layoutPlan = DRAVOLIODataGridLayoutPlan.Create(ctx, pixelBounds, SizeIntent,
                                                     _headerHeightDip, _rowHeightDip)
        ' The DPI and row height from the layout plan are cached, so hit tests and keyboard paging
        ' between frames use the same metrics as the drawing.
        Dim dpi = layoutPlan.MetricDpi
        _lastDpi = dpi

        Dim headerHeightPx = layoutPlan.HeaderHeightPx
        Dim rowHeightPx = layoutPlan.RowHeightPx
        _lastRowHeightPx = rowHeightPx

        Dim surfaceRect = pixelBounds
        ' The surface inset is applied first, for the surface background, and the content inset
        ' second. If less than 4 px of content remains in either direction, only the surface is
        ' drawn.
        surfaceRect.Inflate(-layoutPlan.SurfaceInsetPx, -layoutPlan.SurfaceInsetPx)

        DRAVOLIODataGridRenderer.DrawSurface(canvas, ctx, surfaceRect, _dataGridContract)

        Dim contentRect = surfaceRect
        contentRect.Inflate(-layoutPlan.ContentInsetPx, -layoutPlan.ContentInsetPx)
        If contentRect.Width <= 4.0F OrElse contentRect.Height <= 4.0F Then Return

        Dim rowSelectorGutterWidthPx = If(layoutPlan.ShowRowSelector,
                                          ResolveRowSelectorGutterWidthPx(contentRect, dpi),
                                          0.0F)
        ' Header and rows start to the right of the row-selector gutter, which is 0 px when the
        ' layout plan hides it.
        Dim gridContentLeftPx = contentRect.Left + rowSelectorGutterWidthPx
        Dim headerBottomPx = Math.Min(contentRect.Bottom, contentRect.Top + headerHeightPx)
        ' The area below the header and right of the gutter. It is split into the rows scroll
        ' host, holding the rows and the rail, and the summary footer below it.
        Dim headerOwner As New SKRect(gridContentLeftPx, headerBottomPx, contentRect.Right, contentRect.Bottom)
        Dim summarySnapshot = _view.ReadVisibleSummarySnapshot()
        Dim summaryRow = If(layoutPlan.ShowSummaryFooter, summarySnapshot.Row, Nothing)
        Dim footerHeightPx = ResolveSummaryFooterHeightPx(summaryRow, headerOwner, rowHeightPx, dpi)
        Dim rowsScrollHostRect = ResolveRowsScrollHostRect(headerOwner, footerHeightPx)
        ' The rail is carved out of the scroll host. Rows, header and footer all use the remaining
        ' content width, so columns line up above and below and never run under the rail.
        Dim scrollRailMetrics = ScrollRailPolicy.Build(rowsScrollHostRect, dpi)
        _lastScrollRailRect = scrollRailMetrics.RailRect
        Dim rowsRect = scrollRailMetrics.ContentRect

        _lastRowsRect = rowsRect
        _lastFooterRect = ResolveSummaryFooterRect(rowsRect, headerOwner, footerHeightPx)
        _lastHeaderRect = New SKRect(rowsRect.Left, contentRect.Top, rowsRect.Right, headerBottomPx)
        _lastRowSelectorHeaderRect = ResolveRowSelectorHeaderRect(contentRect, gridContentLeftPx, headerBottomPx)
        _lastRowSelectorRowsRect = ResolveRowSelectorRowsRect(contentRect, gridContentLeftPx, _lastRowsRect)
        _lastRowSelectorFooterRect = ResolveRowSelectorFooterRect(contentRect, gridContentLeftPx, _lastFooterRect)

        Dim columnContentRect = New SKRect(_lastRowsRect.Left,
                                           contentRect.Top,
                                           _lastRowsRect.Right,
                                           contentRect.Bottom)

        ' The total column width and the pinned leading columns decide how much is horizontally
        ' scrollable. Only the width beyond the pinned columns scrolls, inside the viewport width
        ' left after them.
        _lastColumnContentWidthPx = _columnViewportCache.ResolveTotalWidthPx(_view.Columns, dpi)

        Dim pinnedLeadingColumnCount =
            _columnViewportCache.ResolvePinnedLeadingColumnCount(_view.Columns,
                                                                 _lastColumnContentWidthPx,
                                                                 columnContentRect.Width,
                                                                 dpi)
        Dim pinnedColumnsWidth = _columnViewportCache.ResolvePinnedWidthPx(_view.Columns,
                                                                       pinnedLeadingColumnCount,
                                                                       dpi)
        Dim scrollableColumnsContentWidth = Math.Max(0.0F, _lastColumnContentWidthPx - pinnedColumnsWidth)
        Dim scrollableColumnsViewportWidth = Math.Max(0.0F, columnContentRect.Width - pinnedColumnsWidth)

        ' A content or viewport change may move the horizontal offset, for example after columns
        ' shrink. Another frame is then requested so that everything is drawn at the new offset.
        If _horizontalViewport.Update(scrollableColumnsContentWidth, scrollableColumnsViewportWidth) Then
            InvalidateVisual()
        End If

        _lastColumnLayout = _columnViewportCache.ResolveLayout(_view.Columns,
                                                               columnContentRect,
                                                               dpi,
                                                               _horizontalViewport.OffsetPx,
                                                               pinnedLeadingColumnCount)
        ' If keeping the selected column visible moves the offset, the layout is resolved again,
        ' so this frame draws the header and rows at the new offset.
        If EnsureSelectedColumnVisible() Then
            _lastColumnLayout = _columnViewportCache.ResolveLayout(_view.Columns,
                                                                   columnContentRect,
                                                                   dpi,
                                                                   _horizontalViewport.OffsetPx,
                                                                   pinnedLeadingColumnCount)
        End If

        If layoutPlan.ShowHeader Then
            DRAVOLIODataGridRenderer.DrawRowSelectorHeader(canvas,
                                                      ctx,
                                                      _lastRowSelectorHeaderRect)
            DRAVOLIODataGridRenderer.DrawHeader(canvas, ctx, _view, _lastColumnLayout, _lastHeaderRect,
                                           _view.SortColumnKey, _view.SortDirection,
                                           _hoverHeaderColumnIndex, _columnMenuColumnIndex,
                                           ResolveHeaderResizeCueColumnIndex(),
                                           _selectedColumnIndex,
                                           _selectionAnchorColumnIndex,
                                           _selectionMode,
                                           HasHorizontalOverflowBefore(), HasHorizontalOverflowAfter())
        End If

        ' The vertical extent comes from the visible row count. The adapter is updated with the
        ' whole host rectangle, rail included.
        Dim totalContentHeightPx = _virtualization.ResolveTotalExtent(_view.VisibleRowCount, rowHeightPx)
        _scroll.Update(rowsScrollHostRect, dpi, totalContentHeightPx)

        ' With no rows, the gutter is drawn with an empty range and the empty-state text replaces
        ' the rows. The scrollbar is still drawn.
        If _view.VisibleRowCount = 0 Then
            DRAVOLIODataGridRenderer.DrawRowSelectorRows(canvas,
                                                    ctx,
                                                    _lastRowSelectorRowsRect,
                                                    -1,
                                                    -1,
                                                    0.0F,
                                                    rowHeightPx,
                                                    _selectedRowIndex,
                                                    _selectionAnchorRowIndex,
                                                    _hoverRowIndex,
                                                    _selectionMode)
            DRAVOLIODataGridRenderer.DrawEmptyState(canvas, ctx, _lastRowsRect, ResolveEmptyStateText())
            _scroll.Draw(canvas, _isOverScrollbar)
            Return
        End If

        ' Virtualization and row rendering use the viewport-local row owner, not
        ' the scrollbar rail.
        Dim realization = _virtualization.Update(_view.VisibleRowCount, rowHeightPx, _scroll.Offset, _lastRowsRect.Height)

        ' firstRowY puts the first realized row at its content offset minus the scroll offset. For
        ' example, rows top 50, row offset 108 and scroll offset 120 give 38, starting 12 px above
        ' the rows' top edge.
        If Not realization.Range.IsEmpty AndAlso realization.Requests.Count > 0 Then
            Dim firstRequest = realization.Requests(0)
            Dim lastRequest = realization.Requests(realization.Requests.Count - 1)
            Dim firstRowY = _lastRowsRect.Top + firstRequest.OffsetPx - _scroll.Offset

            DRAVOLIODataGridRenderer.DrawRows(canvas, ctx, _view, _lastColumnLayout, _lastRowsRect,
                                         firstRequest.Index, lastRequest.Index,
                                         firstRowY, rowHeightPx,
                                         _selectedRowIndex, _selectedColumnIndex,
                                         _selectionAnchorRowIndex, _selectionAnchorColumnIndex,
                                         _hoverRowIndex, _selectionMode, HasKeyboardFocus,
                                         CreateEditPresentation(), HasHorizontalOverflowBefore(), HasHorizontalOverflowAfter())
            DRAVOLIODataGridRenderer.DrawRowSelectorRows(canvas,
                                                    ctx,
                                                    _lastRowSelectorRowsRect,
                                                    firstRequest.Index,
                                                    lastRequest.Index,
                                                    firstRowY,
                                                    rowHeightPx,
                                                    _selectedRowIndex,
                                                    _selectionAnchorRowIndex,
                                                    _hoverRowIndex,
                                                    _selectionMode)
        End If

        DRAVOLIODataGridRenderer.DrawSummaryFooter(canvas, ctx, _view, _lastColumnLayout, summaryRow, _lastFooterRect,
                                              HasHorizontalOverflowBefore(), HasHorizontalOverflowAfter())
        DRAVOLIODataGridRenderer.DrawRowSelectorFooter(canvas,
                                                  ctx,
                                                  _lastRowSelectorFooterRect,
                                                  summaryRow IsNot Nothing AndAlso summaryRow.HasContent)

        ' The guide spans from the header top to the footer bottom, or to the rows bottom when
        ' there is no footer.
        Dim resizeGuideX = ResolveColumnResizeGuideX()
        If resizeGuideX >= 0.0F Then
            DRAVOLIODataGridRenderer.DrawColumnResizeGuide(canvas,
                                                      ctx,
                                                      New SKRect(_lastHeaderRect.Left,
                                                                 _lastHeaderRect.Top,
                                                                 _lastRowsRect.Right,
                                                                 If(_lastFooterRect.IsEmpty, _lastRowsRect.Bottom, _lastFooterRect.Bottom)),
                                                      resizeGuideX)
        End If

        ' The scrollbar is drawn last, so it sits on top of the rows and footer.
        _scroll.Draw(canvas, _isOverScrollbar)
    End Sub

    ''' <summary>
    ''' The gutter is dropped on content 96 px wide or narrower, and it never takes more than 12% of
    ''' the content width. For example, 400 px of content allows at most 48 px, even if the token
    ''' asks for more.
    ''' </summary>
    Private Shared Function ResolveRowSelectorGutterWidthPx(contentRect As SKRect, dpi As Single) As Single
        If contentRect.Width <= 96.0F OrElse contentRect.Height <= 4.0F Then Return 0.0F
        Dim preferred = Math.Max(0.0F, DataGridTokens.ToPx(DataGridTokens.RowSelectorGutterWidthDip, dpi))
        Dim maximum = Math.Max(0.0F, contentRect.Width * 0.12F)
        Return Math.Min(preferred, maximum)
    End Function

    Private Shared Function ResolveRowSelectorHeaderRect(contentRect As SKRect,
                                                         gridContentLeftPx As Single,
                                                         headerBottomPx As Single) As SKRect
        ' The three selector rectangles are empty when there is no gutter, so selector hit tests
        ' and drawing skip them.
        If gridContentLeftPx <= contentRect.Left OrElse headerBottomPx <= contentRect.Top Then Return SKRect.Empty
        Return New SKRect(contentRect.Left, contentRect.Top, gridContentLeftPx, headerBottomPx)
    End Function

    Private Shared Function ResolveRowSelectorRowsRect(contentRect As SKRect,
                                                       gridContentLeftPx As Single,
                                                       rowsRect As SKRect) As SKRect
        If gridContentLeftPx <= contentRect.Left OrElse rowsRect.IsEmpty OrElse rowsRect.Height <= 0.0F Then
            Return SKRect.Empty
        End If
        Return New SKRect(contentRect.Left, rowsRect.Top, gridContentLeftPx, rowsRect.Bottom)
    End Function

    Private Shared Function ResolveRowSelectorFooterRect(contentRect As SKRect,
                                                         gridContentLeftPx As Single,
                                                         footerRect As SKRect) As SKRect
        If gridContentLeftPx <= contentRect.Left OrElse footerRect.IsEmpty OrElse footerRect.Height <= 0.0F Then
            Return SKRect.Empty
        End If
        Return New SKRect(contentRect.Left, footerRect.Top, gridContentLeftPx, footerRect.Bottom)
    End Function

    ''' <summary>
    ''' The footer prefers one row height, but at least the token minimum, and is capped at
    ''' SummaryFooterMaxViewportRatio of the host height. It is dropped when that cap falls below
    ''' the minimum, or when it would leave less than one row of space for the rows.
    ''' </summary>
    Private Shared Function ResolveSummaryFooterHeightPx(summaryRow As DRAVOLIODataGridSummaryRow,
                                                         scrollHostRect As SKRect,
                                                         rowHeightPx As Single,
                                                         dpi As Single) As Single
        If summaryRow Is Nothing OrElse Not summaryRow.HasContent Then Return 0.0F
        If scrollHostRect.Width <= 1.0F OrElse scrollHostRect.Height <= 1.0F Then Return 0.0F

        Dim metricDpi = Math.Max(0.0001F, dpi)
        Dim minimum = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.SummaryFooterMinHeightDip, metricDpi))
        Dim preferred = Math.Max(minimum, rowHeightPx)
        Dim maximum = Math.Max(0.0F, scrollHostRect.Height * DataGridTokens.SummaryFooterMaxViewportRatio)
        Dim candidate = Math.Min(preferred, maximum)
        If candidate < minimum Then Return 0.0F
        If scrollHostRect.Height - candidate < Math.Max(1.0F, rowHeightPx) Then Return 0.0F
        Return candidate
    End Function

    ''' <summary>
    ''' Shortens the host from the bottom by the footer height, while always leaving at least 1 px
    ''' of rows.
    ''' </summary>
    Private Shared Function ResolveRowsScrollHostRect(scrollHostRect As SKRect,
                                                      footerHeightPx As Single) As SKRect
        If scrollHostRect.Width <= 0.0F OrElse scrollHostRect.Height <= 0.0F Then Return SKRect.Empty
        If footerHeightPx <= 0.0F Then Return scrollHostRect
        Dim normalizedFooterHeight = Math.Min(Math.Max(0.0F, footerHeightPx), Math.Max(0.0F, scrollHostRect.Height - 1.0F))
        Return New SKRect(scrollHostRect.Left, scrollHostRect.Top, scrollHostRect.Right,
                          Math.Max(scrollHostRect.Top, scrollHostRect.Bottom - normalizedFooterHeight))
    End Function

    ''' <summary>
    ''' The footer sits directly below the rows area and takes the rows' width, so its cells align
    ''' with the columns and not with the rail.
    ''' </summary>
    Private Shared Function ResolveSummaryFooterRect(rowsContentRect As SKRect,
                                                     scrollHostRect As SKRect,
                                                     footerHeightPx As Single) As SKRect
        If footerHeightPx <= 0.0F Then Return SKRect.Empty
        If rowsContentRect.Width <= 0.0F OrElse scrollHostRect.Height <= 0.0F Then Return SKRect.Empty

        Dim top = Math.Max(rowsContentRect.Bottom, scrollHostRect.Bottom - footerHeightPx)
        Dim bottom = scrollHostRect.Bottom
        If bottom <= top Then Return SKRect.Empty

        Return New SKRect(rowsContentRect.Left, top, rowsContentRect.Right, bottom)
    End Function


    ''' <summary>
    ''' Rectangles 1 px or smaller count as absent, so a collapsed rail or header never catches
    ''' input.
    ''' </summary>
    Private Function IsPointInScrollRail(ptPx As SKPoint) As Boolean
        If _lastScrollRailRect.IsEmpty Then Return False
        If _lastScrollRailRect.Width <= 1.0F OrElse _lastScrollRailRect.Height <= 1.0F Then Return False
        Return _lastScrollRailRect.Contains(ptPx.X, ptPx.Y)
    End Function

    Private Function IsPointInHeader(ptPx As SKPoint) As Boolean
        If _lastHeaderRect.IsEmpty Then Return False
        If _lastHeaderRect.Width <= 1.0F OrElse _lastHeaderRect.Height <= 1.0F Then Return False
        Return _lastHeaderRect.Contains(ptPx.X, ptPx.Y)
    End Function

    ''' <summary>
    ''' Later frames only refresh the adapter's theme context. The adapter is created once and
    ''' disposed with the grid.
    ''' </summary>
    Private Sub EnsureScroll(ctx As JalriRexContext)
        If _scroll Is Nothing Then
            _scroll = ScrollFactory.Create(ctx, AddressOf InvalidateVisual, 10.0F, 36.0F)
            Return
        End If

        _scroll.UpdateThemeContext(ctx)
    End Sub

    ''' <summary>
    ''' Scrolls by the smallest amount that brings the selected row into view, using the last drawn
    ''' viewport height and row height. Before any rows area exists, the viewport height is 0. The
    ''' selected column is then brought into view as well.
    ''' </summary>
    Private Sub EnsureSelectedVisible()
        If _scroll Is Nothing OrElse _selectedRowIndex < 0 Then Return

        Dim viewportHeightPx = If(_lastRowsRect.IsEmpty, 0.0F, _lastRowsRect.Height)
        Dim request = _virtualization.CreateScrollToRowRequest(_selectedRowIndex,
                                                               _view.VisibleRowCount,
                                                               _lastRowHeightPx,
                                                               _scroll.Offset,
                                                               viewportHeightPx,
                                                               DRAVOLIOVirtualizationAlignment.Nearest)
        _scroll.ScrollToOffset(request.TargetOffsetPx)
        If EnsureSelectedColumnVisible() Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Pinned columns are always on screen, so they never move the viewport. For scrollable columns
    ''' it passes their logical bounds to the horizontal viewport. Returns True only when the offset
    ''' changed, after refreshing the cached layout.
    ''' </summary>
    Private Function EnsureSelectedColumnVisible() As Boolean
        If _selectionMode <> DRAVOLIODataGridSelectionMode.Cell Then Return False
        If _selectedColumnIndex < 0 Then Return False
        If _lastColumnLayout Is Nothing Then Return False
        If _selectedColumnIndex >= _lastColumnLayout.ColumnRects.Count Then Return False
        If _lastRowsRect.IsEmpty Then Return False
        If _lastColumnLayout.IsPinnedColumn(_selectedColumnIndex) Then Return False

        Dim logicalLeftPx As Single
        Dim logicalRightPx As Single
        If Not _lastColumnLayout.TryGetScrollableLogicalBounds(_selectedColumnIndex, logicalLeftPx, logicalRightPx) Then Return False

        Dim changed = _horizontalViewport.EnsureVisible(logicalLeftPx, logicalRightPx)
        If changed Then
            RefreshLastColumnLayoutForCurrentViewport()
        End If
        Return changed
    End Function

    ''' <summary>
    ''' Re-resolves the layout with the previous viewport, DPI and pinned count but the new offset,
    ''' so hit tests match the scrolled position before the next Render.
    ''' </summary>
    Private Sub RefreshLastColumnLayoutForCurrentViewport()
        If _lastColumnLayout Is Nothing Then Return
        If _lastColumnLayout.ViewportRectPx.IsEmpty Then Return

        _lastColumnLayout = _columnViewportCache.ResolveLayout(_view.Columns,
                                                               _lastColumnLayout.ViewportRectPx,
                                                               _lastDpi,
                                                               _horizontalViewport.OffsetPx,
                                                               _lastColumnLayout.PinnedLeadingColumnCount)
    End Sub

    ''' <summary>
    ''' A 0.5 px tolerance keeps sub-pixel offsets at either end from showing overflow cues.
    ''' </summary>
    Private Function HasHorizontalOverflowBefore() As Boolean
        Return _horizontalViewport IsNot Nothing AndAlso _horizontalViewport.OffsetPx > 0.5F
    End Function

    Private Function HasHorizontalOverflowAfter() As Boolean
        Return _horizontalViewport IsNot Nothing AndAlso _horizontalViewport.OffsetPx < _horizontalViewport.MaxOffsetPx - 0.5F
    End Function
#End Region

#Region "Measure"
    ''' <summary>
    ''' Starts from 40 DIP and adds the larger of the minimum and current width for each visible
    ''' column. For example, columns of 100 DIP and of width 60 with minimum 80 give 40 + 100 + 80 =
    ''' 220 DIP before the metrics adjust it.
    ''' </summary>
    Private Function ResolveDesiredWidthDip() As Single
        Dim intrinsicWidth As Single = 40.0F

        For Each c In _view.Columns
            If c Is Nothing Then Continue For
            If Not c.IsVisible Then Continue For

            intrinsicWidth += Math.Max(c.MinWidthDip, c.WidthDip)
        Next

        Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveDataGridDesiredWidth(intrinsicWidth)
    End Function

    ''' <summary>
    ''' Without a measure context, the size is measured against unbounded space with default density
    ''' and a scale of 1.
    ''' </summary>
    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                      DRAVOLIOControlDensity.Default, 1.0F, Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    ''' <summary>
    ''' Internal bridge target for the resolver-owned DataGrid contract.
    ''' Public callers consume the size result through the owning layout
    ''' parent or composition host.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' The desired size uses the visible row count, so filtering changes it. The minimum depends
    ''' only on the header and row heights.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim desired = DRAVOLIOIntrinsicControlSizeMetrics.ResolveDataGridDesiredSize(
            ResolveDesiredWidthDip(), _headerHeightDip, _rowHeightDip, _view.VisibleRowCount)
        Dim minimum = DRAVOLIOIntrinsicControlSizeMetrics.ResolveDataGridMinimumSize(
            _headerHeightDip, _rowHeightDip)
        Return DRAVOLIOSizeResolver.FromMeasured(desired, minimum, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                            intent, sizeContext, True, True,
                                            DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
    End Function

    ''' <summary>
    ''' Intrinsic content size for grids hosted inside scroll viewports. It is
    ''' deliberately not the intrinsic control size: the control may retain a
    ''' stable default layout size while its row/header/width content is scrolled
    ''' inside that control.
    ''' </summary>
    Friend Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext,
                                                ByVal viewportSize As SKSize) As SKSize Implements IMASScrollContentSizeContract.GetDesiredScrollContentSize
        Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveDataGridScrollContentSize(
            ResolveDesiredWidthDip(), _headerHeightDip, _rowHeightDip, _view.VisibleRowCount)
    End Function
#End Region

#Region "Sort"
    ''' <summary>
    ''' The selection is normalized afterwards, but unlike the menu sort there is no explicit
    ''' repaint here.
    ''' </summary>
    Public Function SortByColumn(columnKey As String, direction As DRAVOLIODataGridSortDirection) As DRAVOLIODataGrid
        RunWithPreservedSelection(Sub() _view.SortByColumn(columnKey, direction))
        NormalizeSelectionAfterDataChange()
        Return Me
    End Function

    Public Function ClearSort() As DRAVOLIODataGrid
        RunWithPreservedSelection(Sub() _view.ClearSort())
        InvalidateVisual()
        Return Me
    End Function

    Private Sub ApplyColumnMenuSort(columnKey As String, direction As DRAVOLIODataGridSortDirection)
        RunWithPreservedSelection(Sub() _view.SortByColumn(columnKey, direction))
        NormalizeSelectionAfterDataChange()
        InvalidateVisual()
    End Sub

    Private Sub ApplyColumnMenuClearSort()
        RunWithPreservedSelection(Sub() _view.ClearSort())
        NormalizeSelectionAfterDataChange()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Clicking the sorted column cycles Ascending, then Descending, then no sort. Clicking any
    ''' other sortable column starts it Ascending. Non-sortable columns ignore header clicks.
    ''' </summary>
    Private Sub ToggleColumnSort(columnIndex As Integer)
        If columnIndex < 0 OrElse columnIndex >= _view.Columns.Count Then Return

        Dim column = _view.Columns(columnIndex)
        If column Is Nothing OrElse Not column.CanSort Then Return

        Dim direction = DRAVOLIODataGridSortDirection.Ascending
        If String.Equals(_view.SortColumnKey, column.Key, StringComparison.OrdinalIgnoreCase) Then
            If _view.SortDirection = DRAVOLIODataGridSortDirection.Ascending Then
                direction = DRAVOLIODataGridSortDirection.Descending
            ElseIf _view.SortDirection = DRAVOLIODataGridSortDirection.Descending Then
                ClearSort()
                Return
            End If
        End If

        SortByColumn(column.Key, direction)
    End Sub
#End Region

#Region "Input"
    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Precedence is: an active resize drag, then an active range drag, then the scrollbar, then
    ''' the header, then the row surfaces. Each hover field is compared before writing, so the grid
    ''' repaints at most once per move and only when something changed.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.DataGrid, "DRAVOLIODataGrid.OnMouseMove")
        If _scroll Is Nothing Then Return

        If _resizingColumnIndex >= 0 Then
            UpdateColumnResize(ctx, ptPx)
            Return
        End If

        If _isPointerRangeSelecting OrElse _isPointerRowRangeSelecting Then
            UpdatePointerRangeSelectionFromPoint(ptPx)
            Return
        End If

        Dim changed = False
        Dim pointInScrollRail = IsPointInScrollRail(ptPx)

        ' Over the scrollbar, every row, header and resize hover is cleared, so no highlight shows
        ' underneath it.
        If _scroll.MouseMove(ptPx) OrElse pointInScrollRail Then
            If Not _isOverScrollbar Then
                _isOverScrollbar = True
                changed = True
            End If

            If _hoverRowIndex <> -1 Then
                _hoverRowIndex = -1
                changed = True
            End If

            If _hoverHeaderColumnIndex <> -1 Then
                _hoverHeaderColumnIndex = -1
                changed = True
            End If

            If _hoverResizeColumnIndex <> -1 Then
                _hoverResizeColumnIndex = -1
                UpdateColumnResizeCursor()
                changed = True
            End If
        Else
            If _isOverScrollbar Then
                _isOverScrollbar = False
                changed = True
            End If

            If IsPointInHeader(ptPx) Then
                Dim hoverHeaderColumnIndex = HitTestColumn(ptPx)
                Dim hoverResizeColumnIndex = HitTestColumnResizeEdge(ptPx.X)
                If _hoverHeaderColumnIndex <> hoverHeaderColumnIndex Then
                    _hoverHeaderColumnIndex = hoverHeaderColumnIndex
                    changed = True
                End If

                If _hoverResizeColumnIndex <> hoverResizeColumnIndex Then
                    _hoverResizeColumnIndex = hoverResizeColumnIndex
                    UpdateColumnResizeCursor()
                    changed = True
                End If

                If _hoverRowIndex <> -1 Then
                    _hoverRowIndex = -1
                    changed = True
                End If
            Else
                If _hoverHeaderColumnIndex <> -1 Then
                    _hoverHeaderColumnIndex = -1
                    changed = True
                End If

                If _hoverResizeColumnIndex <> -1 Then
                    _hoverResizeColumnIndex = -1
                    UpdateColumnResizeCursor()
                    changed = True
                End If

                Dim hoverRowIndex = HitTestRowFromAnyRowSurface(ptPx)
                If _hoverRowIndex <> hoverRowIndex Then
                    _hoverRowIndex = hoverRowIndex
                    changed = True
                End If
            End If
        End If

        If changed Then
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.DataGrid, "DRAVOLIODataGrid.OnMouseDown")
        If Not Enabled Then Return False
        If _scroll Is Nothing Then Return False

        ' A right-click focuses the grid and opens the column menu only over a header column.
        ' Otherwise it returns False and does not change the selection.
        If button = CInt(MouseButtons.Right) Then
            RequestFocus()
            If ShowColumnMenuFromPointer(ctx, ptPx) Then
                Return True
            End If
            Return False
        End If

        If button <> CInt(MouseButtons.Left) Then Return False

        RequestFocus()

        Dim rowIndex = HitTestRow(ptPx)
        Dim columnIndex = HitTestColumn(ptPx)

        ' Clicking anywhere other than the edited cell commits the edit first. If the commit
        ' fails, the click is consumed and the edit stays open.
        If IsCellEditActive() AndAlso Not IsCellEditActive(rowIndex, columnIndex) Then
            If Not CommitActiveCellEdit() Then Return True
        End If

        ' In the header, a resize edge takes priority over sorting. A double-click on an edge
        ' auto-fits that column, or every resizable column with Control held, instead of starting
        ' a drag.
        If Not _lastHeaderRect.IsEmpty AndAlso _lastHeaderRect.Contains(ptPx.X, ptPx.Y) Then
            Dim resizeColumnIndex = HitTestColumnResizeEdge(ptPx.X)
            If resizeColumnIndex >= 0 Then
                If _headerResizeDoubleClick.IsDoubleClick(resizeColumnIndex, ptPx) Then
                    If HasControlModifier() Then
                        If AutoFitAllResizableColumns(ctx) Then InvalidateVisual()
                    ElseIf AutoFitColumn(resizeColumnIndex, ctx) Then
                        InvalidateVisual()
                    End If
                    Return True
                End If

                BeginColumnResize(resizeColumnIndex, ptPx.X)
                InvalidateVisual()
                Return True
            End If

            Dim headerColumnIndex = HitTestColumn(ptPx)
            If headerColumnIndex >= 0 Then
                ToggleColumnSort(headerColumnIndex)
                Return True
            End If
        End If

        ' The rail gets the click only if the scroll adapter accepts it. Otherwise the click
        ' continues to the row-selector and cell checks.
        If IsPointInScrollRail(ptPx) AndAlso _scroll.MouseDown(ptPx, ResolveRenderedRowHeightPx(ctx), 0.88F) Then
            _isOverScrollbar = True
            InvalidateVisual()
            Return True
        End If

        If IsPointInRowSelectorHeader(ptPx) Then
            SelectAllVisible()
            Return True
        End If

        ' A gutter click selects a whole row, extended from the anchor when Shift is held, and
        ' starts a row-range drag.
        Dim selectorRowIndex = HitTestRowSelector(ptPx)
        If selectorRowIndex >= 0 Then
            SetSelectedRowRange(selectorRowIndex, shouldRaiseSelectionEvent:=True, extendRows:=HasShiftModifier())
            BeginPointerRowRangeSelection(selectorRowIndex)
            Return True
        End If

        Dim selectionRowIndex = rowIndex
        Dim selectionColumnIndex = columnIndex

        If selectionRowIndex >= 0 Then
            If _selectionMode = DRAVOLIODataGridSelectionMode.Row Then
                selectionColumnIndex = -1
            End If

            ' Shift extends from the existing anchor. The drag started next lets mouse moves grow
            ' the range until mouse-up.
            Dim extendRange = HasShiftModifier()
            SetSelectedCell(selectionRowIndex, selectionColumnIndex, shouldRaiseSelectionEvent:=True, extendRange:=extendRange)
            BeginPointerRangeSelection(selectionRowIndex, selectionColumnIndex)

            ' A second click on the same cell within the tracker's double-click window begins
            ' editing that cell.
            If _selectionMode = DRAVOLIODataGridSelectionMode.Cell AndAlso selectionColumnIndex >= 0 Then
                Dim doubleClickKey = CreateCellDoubleClickKey(selectionRowIndex, selectionColumnIndex)
                If _cellEditDoubleClick.IsDoubleClick(doubleClickKey, ptPx) Then
                    BeginCellEdit(selectionRowIndex, selectionColumnIndex)
                End If
            End If

            Return True
        End If

        Return False
    End Function

    Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then Return False

        ' Release ends, in order, a resize drag, then a range drag, and only then passes the
        ' release to the scroll adapter.
        If _resizingColumnIndex >= 0 AndAlso EndColumnResize(ptPx) Then
            InvalidateVisual()
            Return True
        End If

        If EndPointerRangeSelection() Then Return True

        If _scroll Is Nothing Then Return False

        Dim changed = _scroll.MouseUp()
        If changed Then InvalidateVisual()
        Return changed
    End Function

    ''' <summary>
    ''' The grid asks for wheel input whenever the scroll adapter exists. The horizontal overflow
    ''' check only applies before the first Render.
    ''' </summary>
    Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
        If Not Enabled Then Return False
        If ctx Is Nothing Then Return False
        If _scroll IsNot Nothing Then Return True
        Return _horizontalViewport IsNot Nothing AndAlso _horizontalViewport.HasOverflow
    End Function

    Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
        If Not WantsPointerWheel(ctx, ptPx) Then Return False
        If delta = 0 Then Return False
        If HasShiftModifier() AndAlso _horizontalViewport IsNot Nothing AndAlso _horizontalViewport.HasOverflow Then
            ' Wheel up (positive delta) scrolls columns left and wheel down scrolls right, by
            ' HorizontalWheelStepDip converted with the current DPI.
            Dim horizontalWheelDirection = If(delta > 0, -1.0F, 1.0F)
            Dim horizontalWheelDeltaPx = horizontalWheelDirection * DataGridTokens.ToPx(DataGridTokens.HorizontalWheelStepDip, SafeDpi(ctx))
            Return _horizontalViewport.CanScrollBy(horizontalWheelDeltaPx)
        End If
        If _scroll Is Nothing Then Return False
        Return _scroll.CanMouseWheel(delta, ResolveRenderedRowHeightPx(ctx))
    End Function

    Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.DataGrid, "DRAVOLIODataGrid.OnMouseWheel")
        If _scroll Is Nothing Then Return

        ' Shift+wheel is reserved locally for horizontal column scrolling.
        If HasShiftModifier() AndAlso _horizontalViewport IsNot Nothing AndAlso _horizontalViewport.HasOverflow Then
            Dim horizontalDirection = If(delta > 0, -1.0F, 1.0F)
            If _horizontalViewport.ScrollBy(horizontalDirection * DataGridTokens.ToPx(DataGridTokens.HorizontalWheelStepDip, SafeDpi(ctx))) Then
                InvalidateVisual()
            End If
            Return
        End If

        ' Plain wheel input scrolls rows, using the last drawn row height as the step basis.
        If _scroll.MouseWheel(delta, ResolveRenderedRowHeightPx(ctx)) Then
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
        If _scroll IsNot Nothing Then
            _scroll.MouseLeave()
        End If

        Dim changed = False

        If _resizingColumnIndex >= 0 Then
            ' Leave during an active drag is usually pointer capture. The drag
            ' remains owned by the grid until mouse-up/cancel/host-focus loss.
            UpdateColumnResizeCursor()
            Return
        End If

        ' All hover state and the resize cursor are reset together, and the grid repaints only if
        ' anything was set.
        If _hoverRowIndex <> -1 OrElse _hoverHeaderColumnIndex <> -1 OrElse _hoverResizeColumnIndex <> -1 OrElse _isOverScrollbar Then
            _hoverRowIndex = -1
            _hoverHeaderColumnIndex = -1
            _hoverResizeColumnIndex = -1
            _isOverScrollbar = False
            ResetColumnResizeCursor()
            changed = True
        End If

        If changed Then InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
        ' Cancelling a resize also stops any range drag. Otherwise the range drag is stopped and a
        ' pending scrollbar drag is released, so no pointer state survives the cancel.
        If CancelColumnResize() Then
            CancelPointerRangeSelection()
            InvalidateVisual()
            Return
        End If

        CancelPointerRangeSelection()

        If _scroll IsNot Nothing Then
            _scroll.MouseUp()
        End If

        _isOverScrollbar = False
        ResetColumnResizeCursor()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Losing host focus ends any drag, so a mouse-up delivered elsewhere cannot leave the grid
    ''' resizing or selecting.
    ''' </summary>
    Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
        If CancelColumnResize() Then
            CancelPointerRangeSelection()
            InvalidateVisual()
            Return
        End If

        CancelPointerRangeSelection()
        ResetColumnResizeCursor()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
        ' Escape during a resize cancels the drag before an edit or the menu can see the key.
        If keyCode = Keys.Escape AndAlso _resizingColumnIndex >= 0 Then
            If CancelColumnResize() Then
                InvalidateVisual()
                Return True
            End If
        End If

        Dim extendSelection = HasShiftModifier()
        Dim controlPressed = HasControlModifier()
        ' While editing, every key is routed to the edit handler, and its result is returned even
        ' when the key was not used.
        If IsCellEditActive() Then Return HandleActiveEditKeyDown(keyCode, controlPressed, extendSelection)
        If keyCode = Keys.Escape AndAlso IsColumnMenuOpen() Then
            CloseColumnMenu()
            Return True
        End If

        ' The context-menu key and Shift+F10 open the selected column's menu before navigation. If
        ' the menu cannot open, the key continues to the navigation cases below.
        If keyCode = Keys.Apps OrElse (keyCode = Keys.F10 AndAlso extendSelection) Then
            If ShowColumnMenuFromKeyboard(ctx) Then Return True
        End If

        If _selectionMode = DRAVOLIODataGridSelectionMode.None Then Return False
        If _view.VisibleRowCount = 0 Then Return False

        Select Case keyCode
            Case Keys.Up
                ' Control makes the vertical arrows jump by the full row count and the horizontal
                ' arrows by the column count. Clamping and visible-column stepping turn these into
                ' jumps to the first or last row or column.
                MoveSelection(If(controlPressed, -_view.VisibleRowCount, -1), 0, extendSelection)
                Return True

            Case Keys.Down
                MoveSelection(If(controlPressed, _view.VisibleRowCount, 1), 0, extendSelection)
                Return True

            Case Keys.Left
                If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                    MoveSelection(0, If(controlPressed, -_view.Columns.Count, -1), extendSelection)
                End If
                Return True

            Case Keys.Right
                If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                    MoveSelection(0, If(controlPressed, _view.Columns.Count, 1), extendSelection)
                End If
                Return True

            Case Keys.PageUp
                MoveSelection(-ResolveKeyboardPageRowStep(), 0, extendSelection)
                Return True

            Case Keys.PageDown
                MoveSelection(ResolveKeyboardPageRowStep(), 0, extendSelection)
                Return True

            ' Ctrl+Home goes to the first row and first visible column. Home alone stays on the
            ' current row in Cell mode, or goes to row 0 in Row mode. Shift extends from the
            ' anchor in each case.
            Case Keys.Home
                If controlPressed Then
                    SetSelectedCell(0, If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell, GetFirstVisibleColumnIndex(), -1),
                                    shouldRaiseSelectionEvent:=True, extendRange:=extendSelection)
                ElseIf _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                    SetSelectedCell(ResolveActiveRowIndex(), GetFirstVisibleColumnIndex(),
                                    shouldRaiseSelectionEvent:=True, extendRange:=extendSelection)
                Else
                    SetSelectedCell(0, -1, shouldRaiseSelectionEvent:=True, extendRange:=extendSelection)
                End If
                Return True

            Case Keys.End
                If controlPressed Then
                    SetSelectedCell(_view.VisibleRowCount - 1, If(_selectionMode = DRAVOLIODataGridSelectionMode.Cell, GetLastVisibleColumnIndex(), -1),
                                    shouldRaiseSelectionEvent:=True, extendRange:=extendSelection)
                ElseIf _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                    SetSelectedCell(ResolveActiveRowIndex(), GetLastVisibleColumnIndex(),
                                    shouldRaiseSelectionEvent:=True, extendRange:=extendSelection)
                Else
                    SetSelectedCell(_view.VisibleRowCount - 1, -1, shouldRaiseSelectionEvent:=True, extendRange:=extendSelection)
                End If
                Return True

            Case Keys.A
                If controlPressed Then
                    SelectAllVisible()
                    Return True
                End If

            Case Keys.Enter
                If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                    Return BeginCellEdit(_selectedRowIndex, _selectedColumnIndex)
                End If

            Case Keys.F2
                If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                    Return BeginCellEdit(_selectedRowIndex, _selectedColumnIndex)
                End If

            Case Keys.Apps
                If ShowColumnMenuFromKeyboard(ctx) Then Return True

            Case Keys.F10
                If extendSelection AndAlso ShowColumnMenuFromKeyboard(ctx) Then Return True

            Case Keys.Escape
                If IsColumnMenuOpen() Then
                    CloseColumnMenu()
                    Return True
                End If
                CancelCellEdit()
                Return True

            Case Keys.C
                If controlPressed Then
                    ' Ctrl+Shift+C includes headers and Ctrl+C copies values only. Clipboard
                    ' failures are silenced, and the key is consumed either way.
                    Dim profile = If(extendSelection, DRAVOLIODataGridClipboardProfile.FormattedTsvWithHeaders, DRAVOLIODataGridClipboardProfile.FormattedTsv)
                    Dim text = CreateClipboardText(profile)
                    Try
                        If text.Length > 0 Then System.Windows.Forms.Clipboard.SetText(text)
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIODataGrid.Copy.Selection", NameOf(OnKeyDown))
                    End Try
                    Return True
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' While an edit is active, text input is always consumed, even when the session rejects it, so
    ''' typed characters never reach the host.
    ''' </summary>
    Protected Overrides Function OnTextInput(ctx As JalriRexContext, text As String) As Boolean
        If Not IsCellEditActive() Then Return False
        If _editSession.InsertText(text) Then
            InvalidateVisual()
            Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' A cell drag needs a valid row and, in Cell mode, a valid visible column. Otherwise no drag
    ''' starts and later moves only update hover.
    ''' </summary>
    Private Sub BeginPointerRangeSelection(rowIndex As Integer, columnIndex As Integer)
        If _selectionMode = DRAVOLIODataGridSelectionMode.None Then Return
        If NormalizeRowIndex(rowIndex) < 0 Then Return
        If _selectionMode = DRAVOLIODataGridSelectionMode.Cell AndAlso NormalizeColumnIndex(columnIndex) < 0 Then Return

        _isPointerRangeSelecting = True
        _isPointerRowRangeSelecting = False
    End Sub

    Private Sub BeginPointerRowRangeSelection(rowIndex As Integer)
        If _selectionMode = DRAVOLIODataGridSelectionMode.None Then Return
        If NormalizeRowIndex(rowIndex) < 0 Then Return

        _isPointerRangeSelecting = False
        _isPointerRowRangeSelecting = True
    End Sub

    Private Function EndPointerRangeSelection() As Boolean
        If Not _isPointerRangeSelecting AndAlso Not _isPointerRowRangeSelecting Then Return False
        _isPointerRangeSelecting = False
        _isPointerRowRangeSelecting = False
        Return True
    End Function

    Private Sub CancelPointerRangeSelection()
        _isPointerRangeSelecting = False
        _isPointerRowRangeSelecting = False
    End Sub

    ''' <summary>
    ''' Each move recomputes the current end of the range. Row drags keep full-width rows, while
    ''' cell drags extend from the anchor set on mouse-down and scroll the new end into view.
    ''' </summary>
    Private Sub UpdatePointerRangeSelectionFromPoint(ptPx As SKPoint)
        If _selectionMode = DRAVOLIODataGridSelectionMode.None Then
            CancelPointerRangeSelection()
            Return
        End If

        Dim rowIndex = ResolvePointerRangeRowIndex(ptPx)
        If rowIndex < 0 Then Return

        If _isPointerRowRangeSelecting Then
            SetSelectedRowRange(rowIndex, shouldRaiseSelectionEvent:=True, extendRows:=True)
            Return
        End If

        Dim columnIndex As Integer = -1
        If _selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
            columnIndex = ResolvePointerRangeColumnIndex(ptPx)
            If columnIndex < 0 Then Return
        End If

        SetSelectedCell(rowIndex, columnIndex, shouldRaiseSelectionEvent:=True, extendRange:=True, ensureVisible:=True)
    End Sub

    ''' <summary>
    ''' A pointer above or below the rows area, but still horizontally over the rows or gutter,
    ''' scrolls by one row on each move and uses the nearest edge row. For example, dragging below a
    ''' 36 px row area adds 36 px to the offset on each move event.
    ''' </summary>
    Private Function ResolvePointerRangeRowIndex(ptPx As SKPoint) As Integer
        Dim rowIndex = HitTestRowFromAnyRowSurface(ptPx)
        If rowIndex >= 0 Then Return rowIndex
        If _scroll Is Nothing OrElse _lastRowsRect.IsEmpty OrElse _view.VisibleRowCount <= 0 Then Return -1
        If Not IsPointerWithinRangeSelectionHorizontalSurface(ptPx.X) Then Return -1

        Dim rowHeightPx = Math.Max(1.0F, _lastRowHeightPx)
        If ptPx.Y < _lastRowsRect.Top Then
            _scroll.ScrollToOffset(Math.Max(0.0F, _scroll.Offset - rowHeightPx))
        ElseIf ptPx.Y > _lastRowsRect.Bottom Then
            _scroll.ScrollToOffset(_scroll.Offset + rowHeightPx)
        End If

        Dim contentY = Math.Max(_lastRowsRect.Top,
                                Math.Min(_lastRowsRect.Bottom - 1.0F, ptPx.Y)) - _lastRowsRect.Top + _scroll.Offset
        Dim index = _virtualization.ResolveRowIndexAtOffset(_view.VisibleRowCount, rowHeightPx, contentY)
        Return NormalizeRowIndex(index)
    End Function

    Private Function IsPointerWithinRangeSelectionHorizontalSurface(xPx As Single) As Boolean
        If Not _lastRowsRect.IsEmpty AndAlso xPx >= _lastRowsRect.Left AndAlso xPx <= _lastRowsRect.Right Then Return True
        If Not _lastRowSelectorRowsRect.IsEmpty AndAlso
           xPx >= _lastRowSelectorRowsRect.Left AndAlso
           xPx <= _lastRowSelectorRowsRect.Right Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' When the pointer leaves the columns, the drag uses the visible column at the left or right
    ''' edge, depending on which side the pointer is. If none is found, it keeps the current
    ''' selected column.
    ''' </summary>
    Private Function ResolvePointerRangeColumnIndex(ptPx As SKPoint) As Integer
        Dim columnIndex = HitTestColumn(ptPx)
        If columnIndex >= 0 Then Return columnIndex
        If _lastColumnLayout Is Nothing OrElse _lastRowsRect.IsEmpty Then Return -1

        Dim fallback = ResolveVisibleEdgeColumn(useLeadingEdge:=ptPx.X <= _lastRowsRect.Left)
        If fallback >= 0 Then Return fallback
        Return NormalizeColumnIndex(_selectedColumnIndex)
    End Function

    ''' <summary>
    ''' Among realized, visible columns, picks the one whose clipped rectangle reaches furthest left
    ''' (leading) or furthest right (trailing) within the rows viewport.
    ''' </summary>
    Private Function ResolveVisibleEdgeColumn(useLeadingEdge As Boolean) As Integer
        If _lastColumnLayout Is Nothing Then Return -1

        Dim edgeColumnIndex = -1
        Dim selectedEdge = If(useLeadingEdge, Single.MaxValue, Single.MinValue)
        Dim visibleRect = If(_lastRowsRect.IsEmpty, _lastColumnLayout.ViewportRectPx, _lastRowsRect)

        For Each columnIndex In _lastColumnLayout.RealizedColumnIndexes
            If NormalizeColumnIndex(columnIndex) < 0 OrElse columnIndex >= _lastColumnLayout.ColumnRects.Count Then Continue For
            Dim rect = _lastColumnLayout.ColumnRects(columnIndex)
            rect.Top = visibleRect.Top
            rect.Bottom = visibleRect.Bottom
            Dim clipped = _lastColumnLayout.ResolveViewportClippedRect(columnIndex, rect, visibleRect)
            If clipped.Width <= 0.0F Then Continue For

            If useLeadingEdge Then
                If clipped.Left < selectedEdge Then
                    selectedEdge = clipped.Left
                    edgeColumnIndex = columnIndex
                End If
            ElseIf clipped.Right > selectedEdge Then
                selectedEdge = clipped.Right
                edgeColumnIndex = columnIndex
            End If
        Next

        Return NormalizeColumnIndex(edgeColumnIndex)
    End Function

    ''' <summary>
    ''' Before the first Render, the row height is estimated from the DIP height and context DPI.
    ''' For example, 36 DIP at 1.5 gives 54 px. It is never below 1 px.
    ''' </summary>
    Private Function ResolveRenderedRowHeightPx(ctx As JalriRexContext) As Single
        If _lastRowHeightPx > 0.0F Then Return Math.Max(1.0F, _lastRowHeightPx)
        Return Math.Max(1.0F, _rowHeightDip * SafeDpi(ctx))
    End Function

    ''' <summary>
    ''' Both modifier checks read the global Windows Forms keyboard state at call time, not state
    ''' carried by the input event.
    ''' </summary>
    Private Shared Function HasShiftModifier() As Boolean
        Return (System.Windows.Forms.Control.ModifierKeys And Keys.Shift) = Keys.Shift
    End Function

    Private Shared Function HasControlModifier() As Boolean
        Return (System.Windows.Forms.Control.ModifierKeys And Keys.Control) = Keys.Control
    End Function
#End Region

End Class
End Namespace
