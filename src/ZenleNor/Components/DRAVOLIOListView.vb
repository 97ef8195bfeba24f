' Declares the list view control: its model collections, painters, interaction controllers, cached
' layout rectangles and configuration properties. Items and columns live in private lists exposed
' only through read-only wrappers, so every change goes through the control's own methods, which
' maintain ownership and revisions. Property setters normalize the value and return early when
' nothing changes. Otherwise they bump the layout revision where geometry depends on the value,
' then request a repaint. The view mode setter ends any inline rename, because the editor's
' geometry depends on the mode.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Behaviors
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Icons
Imports ZenleNor.Layout
Imports ZenleNor.Values
Imports ZenleNor.Theming
Imports ZenleNor.Performance
Imports ZenleNor.Rendering
Imports ZenleNor.Scroll

Namespace ZenleNor.Components

''' <summary>
''' Skia-rendered list-view control with Details, List, Tiles and LargeIcon views.
''' </summary>
Public NotInheritable Partial Class DRAVOLIOListView
    Inherits DRAVOLIOControlBase
    Implements IMASIntrinsicSizeContract, IMASScrollContentSizeContract, IMASLayoutParticipant, IMASControlRuntimeServicesConsumer

#Region " Constructors "

    ''' <summary>
    ''' Shared contracts resolved once for all instances. The row contract feeds ListRowLayout when
    ''' rename geometry is computed.
    ''' </summary>
    Private Shared ReadOnly _rowContract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(ZenleNor.Components.ListRendering.DRAVOLIOListRowContract))
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOListView))

#Region " State "

    ''' <summary>
    ''' Owned models. Each item and column gets this control as its owner when it is added.
    ''' </summary>
    Private ReadOnly _items As New List(Of DRAVOLIOListViewItem)
    Private ReadOnly _columns As New List(Of DRAVOLIOListViewColumn)
    ''' <summary>
    ''' Read-only wrappers over the lists above, created once in the constructor. They reflect all
    ''' later changes to those lists.
    ''' </summary>
    Private ReadOnly _itemsView As IReadOnlyList(Of DRAVOLIOListViewItem)
    Private ReadOnly _columnsView As IReadOnlyList(Of DRAVOLIOListViewColumn)

    Private ReadOnly _surface As New DRAVOLIOSurfaceFramePainter
    Private ReadOnly _shadow As New DRAVOLIOShadowPainter
    ''' <summary>
    ''' Created by EnsureRuntime and rebuilt whenever the typography instance changes.
    ''' </summary>
    Private _rowPainter As ZenleNor.Components.ListPopup.ListRowPainter = Nothing
    ''' <summary>
    ''' Created on the first EnsureRuntime call. Until then the wheel and scrollbar paths have no
    ''' adapter to work with.
    ''' </summary>
    Private _scroll As ZenleNor.SkiaScroll.SkiaScrollAdapter = Nothing
    Private _lastTypography As DRAVOLIOTypography = Nothing

    ''' <summary>
    ''' Item indices, where -1 means none. They must be reset whenever the items are cleared.
    ''' </summary>
    Private _hoverIndex As Integer = -1
    Private _pressedIndex As Integer = -1
    ''' <summary>
    ''' Context-menu request captured on right mouse-down and raised on right mouse-up.
    ''' </summary>
    Private _pendingContextMenuIndex As Integer = -1
    Private _pendingContextMenuIsEmptySpace As Boolean = False
    Private _pendingContextMenuPointPx As SKPoint = New SKPoint(0, 0)
    Private _pendingContextMenuAnchorRectPx As SKRect = SKRect.Empty

    Private ReadOnly _scrollInteraction As New ZenleNor.SkiaScroll.DRAVOLIOScrollInteractionController
    Private ReadOnly _itemDoubleClick As New ZenleNor.Input.DRAVOLIODoubleClickTracker(Of Integer)
    Private ReadOnly _headerResizeDoubleClick As New ZenleNor.Input.DRAVOLIODoubleClickTracker(Of Integer)

    ''' <summary>
    ''' Pixel rectangles from the last layout. Hit testing, scrolling and rename geometry read them,
    ''' so before the first layout they are empty.
    ''' </summary>
    Private _lastHostRectPx As SKRect = SKRect.Empty
    Private _lastContentRectPx As SKRect = SKRect.Empty
    Private _lastRailRectPx As SKRect = SKRect.Empty
    Private _lastHeaderRectPx As SKRect = SKRect.Empty
    Private _lastRowsViewportPx As SKRect = SKRect.Empty

    Private _viewMode As DRAVOLIOListViewMode = DRAVOLIOListViewMode.List
    Private _headerHeightDip As Single = CollectionTokens.HeaderHeightDip

    Private ReadOnly _columnResize As New DRAVOLIOListViewColumnResizeController
    ''' <summary>
    ''' Per-column header rectangles used by the resize hit test. They are cleared whenever column
    ''' layout changes.
    ''' </summary>
    Private _lastHeaderColumnRectsPx As New List(Of SKRect)
    ''' <summary>
    ''' -1 together with None means no sort indicator; SetSortState keeps the two consistent.
    ''' </summary>
    Private _sortColumnIndex As Integer = -1
    Private _sortDirection As DRAVOLIOListViewSortDirection = DRAVOLIOListViewSortDirection.None

    ''' <summary>
    ''' True only when the resolver was handed over with ownership. It decides whether
    ''' DisposeOwnedIconResolver disposes the resolver.
    ''' </summary>
    Private _ownsIconResolver As Boolean = False
    Private _iconResolver As IMASIconResolver = Nothing
    Private _iconInvalidationSource As IMASIconInvalidationSource = Nothing
    Private _runtimeServices As DRAVOLIOControlRuntimeServices = Nothing
    Private _chromeMode As DRAVOLIOListViewChromeMode = DRAVOLIOListViewChromeMode.Standalone

    Private ReadOnly _selection As New DRAVOLIOListViewSelectionState
    ''' <summary>
    ''' Starts dirty so the first read builds real snapshots.
    ''' </summary>
    Private _selectionSnapshotDirty As Boolean = True
    Private _selectedIndicesSnapshot As IReadOnlyList(Of Integer) = New List(Of Integer)().AsReadOnly()
    Private _selectedItemsSnapshot As IReadOnlyList(Of DRAVOLIOListViewItem) = New List(Of DRAVOLIOListViewItem)().AsReadOnly()

    Private ReadOnly _virtualization As New DRAVOLIOListViewVirtualizationCoordinator
    ''' <summary>
    ''' Both revision counters wrap to 0 at Integer.MaxValue.
    ''' </summary>
    Private _itemCollectionRevision As Integer = 0
    Private _layoutRevision As Integer = 0
    Private _lastVirtualizationPlan As ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan = Nothing
    Private _lastLayoutPlan As DRAVOLIOListViewLayoutPlan = Nothing
    Private _iconSizeMode As ZenleNor.Values.DRAVOLIOListTreeIconSizeMode = ZenleNor.Values.DRAVOLIOListTreeIconSizeMode.Large
    ''' <summary>
    ''' Row height and icon size start from the Large band to match the initial icon size mode.
    ''' </summary>
    Private _rowHeightDip As Single = CollectionTokens.RowHeightDip(ZenleNor.Values.DRAVOLIOListTreeIconSizeMode.Large)
    Private _itemIconSizeDip As Single = CollectionTokens.IconSizeDip(ZenleNor.Values.DRAVOLIOListTreeIconSizeMode.Large)

#End Region

    ''' <summary>
    ''' Creates a list-view with empty columns and items.
    ''' </summary>
    Public Sub New()
        _itemsView = _items.AsReadOnly()
        _columnsView = _columns.AsReadOnly()
    End Sub

#End Region

#Region " Events "

    Public Event ColumnHeaderClicked As EventHandler(Of DRAVOLIOListViewColumnClickEventArgs)

    Public Event SelectedIndexChanged As EventHandler

    Public Event ItemActivated As EventHandler

    Public Event ItemContextMenuRequested As EventHandler(Of DRAVOLIOListViewItemContextMenuRequestedEventArgs)

    Public Event EmptySpaceContextMenuRequested As EventHandler(Of DRAVOLIOListViewEmptySpaceContextMenuRequestedEventArgs)

#End Region

#Region " Icon and Sort Configuration "

    ''' <summary>
    ''' Assigns the list-view icon resolver.
    ''' When ownsResolver is True, DRAVOLIOListView disposes it during management
    ''' or control disposal.
    ''' </summary>
    Public Sub SetIconResolver(resolver As IMASIconResolver, ownsResolver As Boolean)
        ' The same instance is kept as is; ownership is only added, never dropped.
        If resolver Is _iconResolver Then
            _ownsIconResolver = _ownsIconResolver OrElse ownsResolver
            Return
        End If

        ' Dispose previous resolver if we owned it.
        DisposeOwnedIconResolver()

        ' The previous resolver is released before this assignment. If it was owned, it is
        ' disposed here.
        _iconResolver = resolver
        _ownsIconResolver = ownsResolver
        ' Subscribes to change notifications of the new resolver, if it offers them.
        AttachIconResolverEvents()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Current chrome mode: standalone card, embedded or transparent.
    ''' </summary>
    Public Property ChromeMode As DRAVOLIOListViewChromeMode
        Get
            Return _chromeMode
        End Get
        Set(value As DRAVOLIOListViewChromeMode)
            If _chromeMode = value Then
                Return
            End If

            _chromeMode = value
            InvalidateVisual()
        End Set
    End Property

#End Region

#Region " Column, Sort, View and Item Configuration "

    ''' <summary>
    ''' Current sort column index. Negative value means no sort indicator.
    ''' </summary>
    Public ReadOnly Property SortColumnIndex As Integer
        Get
            Return _sortColumnIndex
        End Get
    End Property

    ''' <summary>
    ''' Current sort direction displayed in the header.
    ''' </summary>
    Public ReadOnly Property SortDirection As DRAVOLIOListViewSortDirection
        Get
            Return _sortDirection
        End Get
    End Property

    ''' <summary>
    ''' Applies header sort-state. Column sorting itself is host-owned.
    ''' </summary>
    Public Sub SetSortState(columnIndex As Integer, direction As DRAVOLIOListViewSortDirection)
        ' Indices below -1 collapse to -1, and direction None always clears the column, so (3,
        ' None) is stored as (-1, None).
        If columnIndex < -1 Then
            columnIndex = -1
        End If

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

    ''' <summary>
    ''' Clears sort indicator without implementing sorting logic.
    ''' </summary>
    Public Sub ClearSortState()
        SetSortState(-1, DRAVOLIOListViewSortDirection.None)
    End Sub

    Public ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOListViewItem)
        Get
            Return _itemsView
        End Get
    End Property

    Public ReadOnly Property Columns As IReadOnlyList(Of DRAVOLIOListViewColumn)
        Get
            Return _columnsView
        End Get
    End Property

    Public Property ViewMode As DRAVOLIOListViewMode
        Get
            Return _viewMode
        End Get
        Set(value As DRAVOLIOListViewMode)
            If _viewMode = value Then
                Return
            End If

            ' Rename geometry depends on the mode, so an open editor is closed without committing.
            CancelInlineRename(False)
            _viewMode = value
            MarkListViewLayoutChanged()
            ' Resize hover and drag refer to header edges that only exist in Details view.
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
            Dim clean As Single = value
            ' Non-finite values, or values below the minimum header height, fall back to the
            ' default header height rather than to the minimum.
            If Single.IsNaN(clean) OrElse Single.IsInfinity(clean) OrElse clean < CollectionTokens.ListViewHeaderMinHeightDip Then
                clean = CollectionTokens.HeaderHeightDip
            End If

            ' Compares with a small tolerance so that setting the same value again does not
            ' repaint.
            If Math.Abs(_headerHeightDip - clean) < 0.0001F Then
                Return
            End If

            _headerHeightDip = clean
            ' A header height change only repaints; it does not bump the layout revision.
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Details/List/Tiles icon size band.
    ''' </summary>
    Public Property IconSizeMode As ZenleNor.Values.DRAVOLIOListTreeIconSizeMode
        Get
            Return _iconSizeMode
        End Get
        Set(value As ZenleNor.Values.DRAVOLIOListTreeIconSizeMode)
            ' Changing the band resets the row height and icon size to that band's defaults,
            ' replacing any custom values.
            Dim clean As ZenleNor.Values.DRAVOLIOListTreeIconSizeMode = CollectionTokens.NormalizeMode(value)
            If _iconSizeMode = clean Then
                Return
            End If

            _iconSizeMode = clean
            _rowHeightDip = CollectionTokens.RowHeightDip(clean)
            _itemIconSizeDip = CollectionTokens.IconSizeDip(clean)
            MarkListViewLayoutChanged()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Details/List/Tiles row height inside the selected icon-size band.
    ''' </summary>
    Public Property RowHeightDip As Single
        Get
            Return _rowHeightDip
        End Get
        Set(value As Single)
            ' The row height is clamped within the current icon-size band and never goes below the
            ' row minimum.
            Dim clean As Single = CollectionTokens.ClampRowHeightDip(value, _iconSizeMode, CollectionTokens.RowMinHeightDip)
            If Math.Abs(_rowHeightDip - clean) < 0.0001F Then
                Return
            End If

            _rowHeightDip = clean
            MarkListViewLayoutChanged()
            InvalidateVisual()
        End Set
    End Property

    Public Property ItemIconSizeDip As Single
        Get
            Return _itemIconSizeDip
        End Get
        Set(value As Single)
            ' The icon size is clamped within the current band, so switching bands later resets
            ' it.
            Dim clean As Single = CollectionTokens.ClampIconSizeDip(value, _iconSizeMode)
            If Math.Abs(_itemIconSizeDip - clean) < 0.0001F Then
                Return
            End If

            _itemIconSizeDip = clean
            MarkListViewLayoutChanged()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Fluent-compatible property retained for integration convenience.
    ''' It does not transfer ownership.
    ''' </summary>
    Public Property IconResolver As IMASIconResolver
        Get
            Return _iconResolver
        End Get
        Set(value As IMASIconResolver)
            ' Setting the same instance that is already assigned keeps any existing ownership.
            SetIconResolver(value, False)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Creates a new DRAVOLIOListView.
    ''' </summary>
    Public Shared Function Create() As DRAVOLIOListView
        Return New DRAVOLIOListView()
    End Function

    ''' <summary>
    ''' Applies List view, standalone chrome and Large icons through the setters. These match a new
    ''' instance's field defaults, so each setter returns early.
    ''' </summary>
    Friend Shared Function [Default]() As DRAVOLIOListView
        Return Create().
            WithViewMode(DRAVOLIOListViewMode.List).
            WithChrome(DRAVOLIOListViewChromeMode.Standalone).
            WithIconSizeMode(ZenleNor.Values.DRAVOLIOListTreeIconSizeMode.Large)
    End Function

    Friend Function SetBounds(bounds As SKRect) As DRAVOLIOListView
        SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    Friend Function WithBounds(bounds As SKRect) As DRAVOLIOListView
        Return SetBounds(bounds)
    End Function

    Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOListView
        ' Negative widths and heights collapse to zero so the rectangle never inverts.
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
        Return Me
    End Function

End Class

End Namespace
