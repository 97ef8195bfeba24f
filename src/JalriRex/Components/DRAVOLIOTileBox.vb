' Shows a scrollable grid of tiles, each with a title, a subtitle and an optional bitmap, and
' tracks one selected tile plus the hovered and pressed tiles. Render either copies a cached
' bitmap of the whole control or rebuilds it through RebuildFrameCache, which calls RenderCore to
' lay out the grid with IconGridLayout_Size80_EqualSpace and paint the visible rows. RenderCore
' stores the layout in the _last* and *Px fields, and hit testing, scroll-into-view and row
' stepping read those fields later, so mouse input only maps to tiles after at least one full
' render. A tile is selected by its IconId when that is non-empty and otherwise by object
' reference, and the two modes are kept exclusive. A press and release on the same tile toggles
' its selection and then raises ItemClicked.
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Scroll
Imports JalriRex.SkiaScroll
Imports JalriRex.Theming

Namespace JalriRex.Components
    Public NotInheritable Class DRAVOLIOTileBox
        Inherits ControlsBase

        ''' <summary>
        ''' Resolved once for the type. RenderCore asserts both contracts at the start of every full
        ''' redraw, and _tileContract is also handed to the tile painter for each tile.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTileBox))

        Private Shared ReadOnly _tileContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTileItemContract))

#Region "Factory"

        ''' <summary>
        ''' Create and Default both return a new, unconfigured instance; any setup is done through
        ''' the fluent methods below.
        ''' </summary>
        Public Shared Function Create() As DRAVOLIOTileBox
            Return New DRAVOLIOTileBox()
        End Function

        Public Shared Function [Default]() As DRAVOLIOTileBox
            Return New DRAVOLIOTileBox()
        End Function

#End Region

        ' ============================================================
        ' Data
        ' ============================================================

        Public NotInheritable Class TileItem
            Implements IDisposable

            ''' <summary>
            ''' The constructors turn a null title or subtitle into an empty string, and ToString
            ''' returns Title.
            ''' </summary>
            Public Property Title As String = ""
            Public Property Subtitle As String = ""
            Public Property Tag As Object = Nothing

            ''' <summary>
            ''' Decides the selection mode: a non-empty IconId is selected by id, while an empty one
            ''' is selected by object reference.
            ''' </summary>
            Public Property IconId As System.Guid = System.Guid.Empty

            ''' <summary>
            ''' Either supplied directly, or filled on first successful provider call and then
            ''' reused; Dispose releases it in both cases.
            ''' </summary>
            Private _bitmap As SkiaSharp.SKBitmap = Nothing
            Private _bitmapProvider As Func(Of SkiaSharp.SKBitmap) = Nothing
            Private _disposed As Boolean

            Public Sub New()
            End Sub

            ''' <summary>
            ''' The item takes the bitmap as its own, because Dispose later disposes it, so the
            ''' caller should not dispose it separately.
            ''' </summary>
            Public Sub New(title As String, subtitle As String, bmp As SkiaSharp.SKBitmap)
                Me.Title = If(title, "")
                Me.Subtitle = If(subtitle, "")
                Me.IconId = Guid.Empty
                _bitmap = bmp
                _bitmapProvider = Nothing
            End Sub

            ''' <summary>
            ''' The provider is not called here; GetBitmap calls it lazily, the first time a tile is
            ''' painted.
            ''' </summary>
            Public Sub New(title As String, subtitle As String, iconId As Guid, provider As Func(Of SkiaSharp.SKBitmap))
                Me.Title = If(title, "")
                Me.Subtitle = If(subtitle, "")
                Me.IconId = iconId
                _bitmapProvider = provider
                _bitmap = Nothing
            End Sub

            ''' <summary>
            ''' Returns the held bitmap, or asks the provider for one. A provider that throws or
            ''' returns Nothing leaves _bitmap empty, so it is asked again on the next call, which
            ''' happens on each repaint of a visible tile. After Dispose this returns Nothing.
            ''' </summary>
            Public Function GetBitmap() As SkiaSharp.SKBitmap
                If _disposed Then Return Nothing
                If _bitmap IsNot Nothing Then Return _bitmap

                If _bitmapProvider Is Nothing Then Return Nothing

                Dim bmp As SkiaSharp.SKBitmap = Nothing
                Try
                    bmp = _bitmapProvider()
                Catch
                    bmp = Nothing
                End Try

                If bmp IsNot Nothing Then
                    _bitmap = bmp
                End If
                Return _bitmap
            End Function

            Public Overrides Function ToString() As String
                Return Title
            End Function

            ''' <summary>
            ''' Disposing twice is a no-op. Disposing the bitmap and dropping the provider and Tag
            ''' makes later GetBitmap calls return Nothing; the box disposes every item in
            ''' ClearItems and in its own Dispose.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                If _disposed Then Return
                _disposed = True

                Try
                    _bitmap?.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                _bitmap = Nothing
                _bitmapProvider = Nothing
                Tag = Nothing
            End Sub
        End Class

        ' ============================================================
        ' Events
        ' ============================================================

        Public Event SelectionChanged As EventHandler
        ''' <summary>
        ''' Raised from OnMouseUp after the selection has already been updated, so handlers see the
        ''' new selection; Index is the tile that was pressed and released.
        ''' </summary>
        Public Event ItemClicked As EventHandler(Of TileClickedEventArgs)

        Public NotInheritable Class TileClickedEventArgs
            Inherits EventArgs

            Public ReadOnly Property Index As Integer
            Public Sub New(i As Integer)
                Index = i
            End Sub
        End Class

        ' ============================================================
        ' State
        ' ============================================================

        Private ReadOnly _primitives As New SurfacePrimitivesPainter()
        Private ReadOnly _shadow As New SurfaceShadowPainter()
        ''' <summary>
        ''' The frame cache compares only the item count, so AddItem, AddItems and ClearItems, which
        ''' mark the cache dirty, are the paths that redraw for each change; editing Items in place
        ''' with the same count does not by itself trigger one.
        ''' </summary>
        Private ReadOnly _items As New List(Of TileItem)()
        ''' <summary>
        ''' -1 means no tile; both are cleared when the pointer leaves, and they are reset when they
        ''' point past the end of the list during rendering.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' At most one of these is set: a non-empty _selectedId for id mode, or _selectedRef for
        ''' items whose IconId is empty.
        ''' </summary>
        Private _selectedId As System.Guid = System.Guid.Empty
        Private _selectedRef As TileItem = Nothing
        ''' <summary>
        ''' Layout values from the last successful RenderCore pass; the initial values match
        ''' ResetLayoutCache. _rowStepPx of 0 means no layout yet, and hit testing and
        ''' EnsureSelectionVisible then do nothing.
        ''' </summary>
        Private _lastWork As SKRect
        Private _lastCols As Integer = 1
        Private _lastRows As Integer = 0
        Private _lastTileSize As Single = 80.0F
        Private _lastShadowPad As Single = 3.0F
        Private _lastFoot As Single = 86.0F
        Private _lastGapX As Single = 12.0F
        Private _lastGapY As Single = 12.0F
        Private _lastContentH As Single = 0.0F
        Private _rowStepPx As Single = 0.0F

        ''' <summary>
        ''' Offsets from the work rect's top-left corner to the first tile (gap plus shadow pad),
        ''' shared by ComputeTileRect, HitTestIndex and EnsureSelectionVisible so drawing and hit
        ''' testing agree.
        ''' </summary>
        Private _contentTopPadPx As Single = 0F
        Private _contentLeftPadPx As Single = 0F
        Private _workTopPx As Single = 0F
        Private _workLeftPx As Single = 0F

        Private _tilePainter As DRAVOLIOTileVisualPainter
        ''' <summary>
        ''' Created lazily by EnsureScroll and replaced whenever the theme it was built for changes.
        ''' </summary>
        Private _scroll As SkiaScrollAdapter
        Private _isOverScrollbar As Boolean
        Private _lastHost As SKRect = SKRect.Empty
        ''' <summary>
        ''' Its right edge splits the control for mouse routing: points at or beyond it belong to
        ''' the scrollbar rail.
        ''' </summary>
        Private _lastContent As SKRect = SKRect.Empty
        Private _scrollHost As SKRect = SKRect.Empty

        ''' <summary>
        ''' Theme identity the current scroll adapter was created for; the MinValue and Nothing
        ''' initial values force a first build.
        ''' </summary>
        Private _scrollThemeRef As IAppTheme = Nothing
        Private _scrollThemeId As String = Nothing
        Private _scrollThemeVersion As Integer = Integer.MinValue
        Private _scrollThemeStamp As Integer = Integer.MinValue

        ''' <summary>
        ''' Cache keys for the rendered frame. The -1 and -2 sentinels cannot equal live state
        ''' (hover and pressed use -1 for none), so a fresh or disposed cache never matches.
        ''' </summary>
        Private _cacheBitmap As SkiaSharp.SKBitmap = Nothing
        Private _cacheDirty As Boolean = True
        Private _cacheBoundsPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
        Private _cacheDpi As Single = -1.0F
        Private _cacheItemCount As Integer = -1
        Private _cacheHoverIndex As Integer = -2
        Private _cachePressedIndex As Integer = -2
        Private _cacheSelectedIndex As Integer = -2
        Private _cacheScrollOffset100 As Integer = -1
        Private _cacheIsOverScrollbar As Boolean = False
        Private _cacheThemeRef As IAppTheme = Nothing
        Private _cacheThemeId As String = Nothing
        Private _cacheThemeVersion As Integer = Integer.MinValue
        Private _cacheThemeStamp As Integer = Integer.MinValue

        ''' <summary>
        ''' Returns the live list, not a copy.
        ''' </summary>
        Public ReadOnly Property Items As IList(Of TileItem)
            Get
                Return _items
            End Get
        End Property

        Public Property SelectedId As System.Guid
            Get
                Return _selectedId
            End Get
            Set(value As System.Guid)
                ' Returns early only when nothing would change. Assigning Guid.Empty while a
                ' reference selection exists still continues, so WithSelectedId(Guid.Empty) clears
                ' a reference selection. An id that matches no item is stored as is, and
                ' SelectedIndex then reports -1.
                If value = _selectedId AndAlso (value <> System.Guid.Empty OrElse _selectedRef Is Nothing) Then Return
                _selectedId = value
                ' Any id assignment drops a reference selection, so the two modes never coexist.
                If value <> System.Guid.Empty OrElse _selectedRef IsNot Nothing Then
                    _selectedRef = Nothing
                End If
                EnsureSelectionVisible()
                MarkFrameCacheDirty()
                InvalidateVisual()
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                ' In id mode the index comes from a linear scan for the first item with that
                ' IconId; in reference mode it comes from IndexOf, which is -1 once the item is no
                ' longer in the list.
                If _selectedId <> System.Guid.Empty Then
                    Return FindIndexById(_selectedId)
                End If

                If _selectedRef Is Nothing Then Return -1
                Return _items.IndexOf(_selectedRef)
            End Get
            Set(value As Integer)
                ' Any out-of-range value, including -1, clears the selection; an event is raised
                ' only if something was selected.
                If value < 0 OrElse value >= _items.Count Then
                    SetSelectionInternal(System.Guid.Empty, Nothing)
                    Return
                End If

                Dim item = _items(value)
                If item Is Nothing Then
                    SetSelectionInternal(System.Guid.Empty, Nothing)
                    Return
                End If

                ' Items with an id are selected by id, so a selection survives re-creating an item
                ' with the same IconId; items without one are selected by instance.
                If item.IconId <> System.Guid.Empty Then
                    SetSelectionInternal(item.IconId, Nothing)
                Else
                    SetSelectionInternal(System.Guid.Empty, item)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Nothing when no item with the selected id is in the list, even though SelectedId still
        ''' holds that id.
        ''' </summary>
        Public ReadOnly Property SelectedItem As TileItem
            Get
                If _selectedId <> System.Guid.Empty Then
                    Dim i = FindIndexById(_selectedId)
                    If i >= 0 AndAlso i < _items.Count Then Return _items(i)
                    Return Nothing
                End If

                Return _selectedRef
            End Get
        End Property

        ' ============================================================
        ' Fluent API
        ' ============================================================

        Public Function SetBounds(bounds As SkiaSharp.SKRect) As DRAVOLIOTileBox
            ' No cache marking is needed here: Render compares the pixel bounds it gets against
            ' the cached ones and rebuilds when they differ.
            Me.BoundsLogical = bounds
            Return Me
        End Function

        Public Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTileBox
            ' Converts width and height to right and bottom edges, e.g. (10, 20, 100, 50) gives
            ' the rect 10,20 to 110,70.
            Me.BoundsLogical = New SkiaSharp.SKRect(x, y, x + width, y + height)
            Return Me
        End Function

        Public Function WithBounds(bounds As SkiaSharp.SKRect) As DRAVOLIOTileBox
            Return SetBounds(bounds)
        End Function

        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTileBox
            Return SetBounds(x, y, width, height)
        End Function

        ''' <summary>
        ''' The box takes ownership of the item: ClearItems and Dispose dispose it.
        ''' </summary>
        Public Function AddItem(item As TileItem) As DRAVOLIOTileBox
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            _items.Add(item)
            MarkFrameCacheDirty()
            InvalidateVisual()
            Return Me
        End Function

        Public Function AddItem(title As String, subtitle As String, bitmap As SkiaSharp.SKBitmap) As DRAVOLIOTileBox
            Return AddItem(New TileItem(title, subtitle, bitmap))
        End Function

        ''' <summary>
        ''' Unlike the TileItem constructor, this overload rejects a missing provider.
        ''' </summary>
        Public Function AddItem(title As String, subtitle As String, iconId As Guid, provider As Func(Of SkiaSharp.SKBitmap)) As DRAVOLIOTileBox
            If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
            Return AddItem(New TileItem(title, subtitle, iconId, provider))
        End Function

        ''' <summary>
        ''' Null entries are skipped; the cache is marked dirty and a repaint is requested once for
        ''' the whole batch.
        ''' </summary>
        Public Function AddItems(items As IEnumerable(Of TileItem)) As DRAVOLIOTileBox
            If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
            For Each it In items
                If it Is Nothing Then Continue For
                _items.Add(it)
            Next
            MarkFrameCacheDirty()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Items and their bitmaps are unusable after this call. Selection is then cleared, which
        ''' raises SelectionChanged if something was selected, and the layout is reset so no stale
        ''' geometry is hit-tested before the next render.
        ''' </summary>
        Public Function ClearItems() As DRAVOLIOTileBox
            ' Because TileItem implements IDisposable, dispose them before clearing.
            Try
                For Each it In _items
                    Try
                        it?.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.Swallow(ex)
                    End Try
                Next
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            _items.Clear()
            SetSelectionInternal(System.Guid.Empty, Nothing)
            _hoverIndex = -1
            _pressedIndex = -1
            ResetLayoutCache()
            MarkFrameCacheDirty()
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOTileBox
            SelectedIndex = index
            Return Me
        End Function

        Public Function WithSelectedId(id As System.Guid) As DRAVOLIOTileBox
            SelectedId = id
            Return Me
        End Function

        ''' <summary>
        ''' Goes through the SelectedIndex setter, so both selection modes are cleared together.
        ''' </summary>
        Public Function ClearSelection() As DRAVOLIOTileBox
            SelectedIndex = -1
            Return Me
        End Function

        Public Function Show() As DRAVOLIOTileBox
            Me.Visible = True
            Return Me
        End Function

        Public Function Hide() As DRAVOLIOTileBox
            Me.Visible = False
            Return Me
        End Function

        Public Function Enable() As DRAVOLIOTileBox
            Me.Enabled = True
            Return Me
        End Function

        Public Function Disable() As DRAVOLIOTileBox
            Me.Enabled = False
            Return Me
        End Function

        Public Function WithVisible(value As Boolean) As DRAVOLIOTileBox
            Me.Visible = value
            Return Me
        End Function

        Public Function WithEnabled(value As Boolean) As DRAVOLIOTileBox
            Me.Enabled = value
            Return Me
        End Function

        Public Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOTileBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.SelectionChanged, handler
            Return Me
        End Function

        ''' <summary>
        ''' The Action is wrapped in a new lambda, so passing the same Action to RemoveHandler later
        ''' will not detach it.
        ''' </summary>
        Public Function OnSelectionChanged(handler As Action(Of DRAVOLIOTileBox)) As DRAVOLIOTileBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.SelectionChanged, Sub(sender, e) handler(Me)
            Return Me
        End Function

        Public Function OnItemClicked(handler As EventHandler(Of TileClickedEventArgs)) As DRAVOLIOTileBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.ItemClicked, handler
            Return Me
        End Function

        ''' <summary>
        ''' The wrapper unpacks the event args and forwards only the clicked index.
        ''' </summary>
        Public Function OnItemClicked(handler As Action(Of Integer)) As DRAVOLIOTileBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.ItemClicked, Sub(sender, e)
                                           If e Is Nothing Then Return
                                           handler(e.Index)
                                       End Sub
            Return Me
        End Function

        ''' <summary>
        ''' Raises at most one SelectionChanged even when both the id and the reference change. The
        ''' order matters: the new state is stored and scrolled into view before the repaint request
        ''' and the event, so handlers read consistent values.
        ''' </summary>
        Private Sub SetSelectionInternal(id As System.Guid, refItem As TileItem)
            Dim changed As Boolean = False

            If id <> _selectedId Then
                _selectedId = id
                changed = True
            End If

            If Not System.Object.ReferenceEquals(refItem, _selectedRef) Then
                _selectedRef = refItem
                changed = True
            End If

            If changed Then
                EnsureSelectionVisible()
                MarkFrameCacheDirty()
                InvalidateVisual()
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' A tile matches only in its own mode: an id-bearing tile matches the stored id, and an
        ''' id-less tile matches the stored reference. So an id selection never highlights id-less
        ''' tiles, even when _selectedRef is Nothing.
        ''' </summary>
        Private Function IsTileSelected(item As TileItem) As Boolean
            If item Is Nothing Then Return False

            If item.IconId <> System.Guid.Empty AndAlso _selectedId <> System.Guid.Empty Then
                Return item.IconId = _selectedId
            End If

            If item.IconId = System.Guid.Empty AndAlso _selectedRef IsNot Nothing Then
                Return System.Object.ReferenceEquals(item, _selectedRef)
            End If

            Return False
        End Function

        ''' <summary>
        ''' Returns the first match, so with duplicate IconIds the earliest tile wins; an empty id
        ''' always gives -1.
        ''' </summary>
        Private Function FindIndexById(id As System.Guid) As Integer
            If id = System.Guid.Empty Then Return -1
            For i As Integer = 0 To _items.Count - 1
                Dim it = _items(i)
                If it Is Nothing Then Continue For
                If it.IconId = id Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Uses the layout from the last render, so before the first render or after
        ''' ResetLayoutCache it does nothing. The row span is in scroll-content coordinates, without
        ''' the work rect's top. Example: index 7 with 3 columns is row 2, so the span is topPad +
        ''' 2*rowStep to topPad + 3*rowStep.
        ''' </summary>
        Private Sub EnsureSelectionVisible()
            If _scroll Is Nothing Then Return
            If _lastCols <= 0 Then Return
            If _rowStepPx <= 0F Then Return

            Dim idx As Integer = -1

            If _selectedId <> System.Guid.Empty Then
                idx = FindIndexById(_selectedId)
            ElseIf _selectedRef IsNot Nothing Then
                idx = _items.IndexOf(_selectedRef)
            End If

            If idx < 0 Then Return

            Dim cols As Integer = Math.Max(1, _lastCols)
            Dim r = idx \ cols

            Dim topPx = _contentTopPadPx + (r * _rowStepPx)
            Dim botPx = topPx + _rowStepPx

            _scroll.EnsureVisible(topPx, botPx)
        End Sub

        ''' <summary>
        ''' Rebuilds the adapter when the theme reference, id, version or ThemeStamp differs from
        ''' the one it was built with. The old adapter is disposed first, and the new one is given
        ''' SafeInvalidate as its repaint callback.
        ''' </summary>
        Private Sub EnsureScroll(ctx As ThemeContext)
            If ctx Is Nothing Then Return

            Dim requestedTheme As IAppTheme = ctx.Theme
            Dim requestedId As String = Nothing
            Dim requestedVersion As Integer = Integer.MinValue
            Dim requestedStamp = ctx.ThemeStamp

            If requestedTheme IsNot Nothing Then
                requestedId = If(requestedTheme.Id, String.Empty)
                requestedVersion = requestedTheme.Version
            End If

            Dim needRebind =
                _scroll Is Nothing OrElse
                (_scrollThemeRef Is Nothing AndAlso requestedTheme IsNot Nothing) OrElse
                (Not Object.ReferenceEquals(_scrollThemeRef, requestedTheme)) OrElse
                (Not String.Equals(_scrollThemeId, requestedId, StringComparison.Ordinal)) OrElse
                _scrollThemeVersion <> requestedVersion OrElse
                _scrollThemeStamp <> requestedStamp

            If Not needRebind Then Return

            If _scroll IsNot Nothing Then
                Try : _scroll.Dispose() : Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
                _scroll = Nothing
            End If
            ' A new adapter starts from its own initial state, so a theme change does not carry
            ' over the previous adapter's offset.
            _scroll = ScrollFactory.Create(ctx, AddressOf SafeInvalidate, 10.0F, 36.0F)

            _scrollThemeRef = requestedTheme
            _scrollThemeId = requestedId
            _scrollThemeVersion = requestedVersion
            _scrollThemeStamp = requestedStamp
            MarkFrameCacheDirty()
        End Sub

        ''' <summary>
        ''' Columns advance by footprint plus horizontal gap, but the returned rect is only TileSize
        ''' square. Example with footprint 86, gap 12 and 4 columns: index 9 is row 2, column 1, so
        ''' left = workLeft + leftPad + 98 and top = workTop + topPad + 2*rowStep - offsetY.
        ''' </summary>
        Private Function ComputeTileRect(index As Integer, offsetY As Single) As SKRect
            If index < 0 OrElse index >= _items.Count Then Return SKRect.Empty
            If _lastCols <= 0 OrElse _rowStepPx <= 0F OrElse _lastTileSize <= 1.0F Then Return SKRect.Empty
            If _lastWork.IsEmpty Then Return SKRect.Empty

            Dim cols As Integer = Math.Max(1, _lastCols)
            Dim r As Integer = index \ cols
            Dim c As Integer = index Mod cols

            Dim left As Single = _workLeftPx + _contentLeftPadPx + (c * (_lastFoot + _lastGapX))
            Dim top As Single = _workTopPx + _contentTopPadPx + (r * _rowStepPx) - offsetY

            Return New SKRect(left, top, left + _lastTileSize, top + _lastTileSize)
        End Function

        ''' <summary>
        ''' Reverses ComputeTileRect: finds the cell under the point, then requires the point to lie
        ''' inside that tile's rect, so gaps and the margin between tile and footprint return -1.
        ''' Example with step 98 and tile 80: localX 110 is column 1 and inside, while localX 185 is
        ''' also column 1 but 87 px in, which is past 80, so it misses.
        ''' </summary>
        Private Function HitTestIndex(ptPx As SKPoint) As Integer
            Dim count As Integer = _items.Count
            If count <= 0 Then Return -1
            If _lastWork.IsEmpty Then Return -1
            If _lastCols <= 0 OrElse _rowStepPx <= 0F Then Return -1

            Dim offsetY As Single = If(_scroll Is Nothing, 0.0F, _scroll.Offset)
            ' Sanitized the same way as in RenderCore so hit testing uses the offset the frame was
            ' drawn with.
            If Single.IsNaN(offsetY) OrElse Single.IsInfinity(offsetY) OrElse offsetY < 0F Then offsetY = 0F

            ' Points outside the work rect, including the scrollbar rail and the padding around
            ' the grid, never hit a tile.
            If Not _lastWork.Contains(ptPx.X, ptPx.Y) Then Return -1

            Dim localX As Single = ptPx.X - (_workLeftPx + _contentLeftPadPx)
            Dim localY As Single = (ptPx.Y - (_workTopPx + _contentTopPadPx)) + offsetY

            If localX < 0F OrElse localY < 0F Then Return -1

            Dim stepX As Single = _lastFoot + _lastGapX
            Dim stepY As Single = _rowStepPx
            If stepX <= 0F OrElse stepY <= 0F Then Return -1

            Dim c As Integer = CInt(Math.Floor(localX / stepX))
            Dim r As Integer = CInt(Math.Floor(localY / stepY))

            If c < 0 OrElse c >= _lastCols Then Return -1
            ' There is no upper row check because idx is bounded by count below.
            If r < 0 Then Return -1

            Dim idx As Integer = (r * _lastCols) + c
            If idx < 0 OrElse idx >= count Then Return -1

            Dim tr = ComputeTileRect(idx, offsetY)
            If tr.IsEmpty Then Return -1

            If Not tr.Contains(ptPx.X, ptPx.Y) Then Return -1
            Return idx
        End Function

        ''' <summary>
        ''' Gives the wheel and rail-click step. Before any layout it falls back to footprint plus
        ''' gap (86 + 12 = 98 with the initial values), and it never returns less than 24 px per dpi
        ''' unit, e.g. 48 px at dpi 2.
        ''' </summary>
        Private Function ComputeRowStepPx(ctx As ThemeContext) As Single
            ' Must match render pass rowStep so scrollbar geometry is consistent.
            Dim dpi As Single = PixelSnap.SafeDpi(If(ctx Is Nothing, 1.0F, ctx.Dpi))

            Dim rowStep As Single = _rowStepPx
            If rowStep <= 0.0F OrElse Single.IsNaN(rowStep) OrElse Single.IsInfinity(rowStep) Then
                Dim footprint = Math.Max(1.0F, _lastFoot)
                Dim gapY = Math.Max(0.0F, _lastGapY)
                rowStep = footprint + gapY
            End If

            Dim minRowStep As Single = 24.0F * dpi
            If rowStep < minRowStep Then rowStep = minRowStep
            Return rowStep
        End Function

        ''' <summary>
        ''' Restores the same values as the field initializers; _rowStepPx of 0 switches off hit
        ''' testing and scroll-into-view until RenderCore lays out again.
        ''' </summary>
        Private Sub ResetLayoutCache()
            _lastWork = SKRect.Empty
            _lastCols = 1
            _lastRows = 0
            _lastTileSize = 80.0F
            _lastShadowPad = 3.0F
            _lastFoot = 86.0F
            _lastGapX = 12.0F
            _lastGapY = 12.0F
            _lastContentH = 0.0F
            _rowStepPx = 0.0F
            _contentTopPadPx = 0.0F
            _contentLeftPadPx = 0.0F
            _workTopPx = 0.0F
            _workLeftPx = 0.0F
            _lastHost = SKRect.Empty
            _lastContent = SKRect.Empty
            _scrollHost = SKRect.Empty
        End Sub

        ''' <summary>
        ''' The cached bitmap covers exactly pixelBounds, so it is drawn at the bounds' top-left
        ''' corner. Any change to hover, press, selection, scroll offset, size, dpi or theme forces
        ''' a full rebuild through RenderCore.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            If CanUseFrameCache(ctx, pixelBounds, dpi) Then
                canvas.DrawBitmap(_cacheBitmap, pixelBounds.Left, pixelBounds.Top)
                Return
            End If

            RebuildFrameCache(ctx, pixelBounds, dpi)
            ' RebuildFrameCache leaves the bitmap empty when rendering fails, and nothing is drawn
            ' for that frame.
            If _cacheBitmap IsNot Nothing Then
                canvas.DrawBitmap(_cacheBitmap, pixelBounds.Left, pixelBounds.Top)
            End If
        End Sub

        ''' <summary>
        ''' Called from RebuildFrameCache with an offscreen canvas translated by -pixelBounds, so
        ''' all geometry here, and the cached layout used by the mouse handlers, is in the same
        ''' pixel coordinates as the real surface.
        ''' </summary>
        Private Sub RenderCore(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _contract.AssertConsumable()
            _tileContract.AssertConsumable()

            EnsureScroll(ctx)
            If _tilePainter Is Nothing Then _tilePainter = New DRAVOLIOTileVisualPainter(_primitives, _shadow)

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            Dim count As Integer = _items.Count
            Dim hostBounds = pixelBounds
            ' The content rect leaves room for the scrollbar rail; the grid is laid out inside it.
            Dim contentBounds = ScrollRailPolicy.Build(hostBounds, dpi).ContentRect
            _lastHost = hostBounds
            _lastContent = contentBounds

            ' With no items the layout is reset and the scrollbar is updated with zero content
            ' height, so it shows nothing to scroll.
            If count <= 0 Then
                _hoverIndex = -1
                _pressedIndex = -1
                ResetLayoutCache()
                MarkFrameCacheDirty()

                If _scroll IsNot Nothing Then
                    _scrollHost = hostBounds
                    _scroll.Update(_scrollHost, dpi, 0.0F)
                    _scroll.Draw(canvas, False)
                End If
                Return
            End If

            Dim metrics = IconGridLayout_Size80_EqualSpace.Compute(contentBounds, dpi, count)

            ' A work area under 20 px in either direction paints only the scrollbar, and the
            ' layout fields keep whatever the last full pass stored.
            If metrics.WorkRect.IsEmpty OrElse metrics.WorkRect.Width < 20.0F OrElse metrics.WorkRect.Height < 20.0F Then
                If _scroll IsNot Nothing Then
                    _scrollHost = hostBounds
                    _scroll.Update(_scrollHost, dpi, 0.0F)
                    _scroll.Draw(canvas, True)
                End If
                Return
            End If

            _lastWork = metrics.WorkRect
            _lastCols = Math.Max(1, metrics.Cols)
            _lastRows = Math.Max(1, metrics.Rows)
            _lastTileSize = metrics.TileSize
            _lastShadowPad = metrics.ShadowPad
            _lastFoot = metrics.Footprint
            _lastGapX = metrics.GapX
            _lastGapY = metrics.GapY
            _lastContentH = metrics.ContentH
            ' The row step is at least 1 px, and the top and left padding are never negative, so
            ' later divisions and multiplications stay finite.
            _rowStepPx = Math.Max(1.0F, metrics.Footprint + metrics.GapY)
            _contentTopPadPx = Math.Max(0F, metrics.GapY + metrics.ShadowPad)
            _contentLeftPadPx = Math.Max(0.0F, metrics.GapX + metrics.ShadowPad)
            _workTopPx = metrics.WorkRect.Top
            _workLeftPx = metrics.WorkRect.Left

            ' Hover and pressed indices can be left past the end after items are removed; they are
            ' dropped here before tiles are painted.
            If _hoverIndex >= count Then _hoverIndex = -1
            If _pressedIndex >= count Then _pressedIndex = -1

            ' The scroll viewport spans the full host width, rail included, but only the work
            ' rect's height.
            _scrollHost = New SKRect(hostBounds.Left, metrics.WorkRect.Top, hostBounds.Right, metrics.WorkRect.Bottom)

            If _scroll IsNot Nothing Then
                _scroll.Update(_scrollHost, dpi, Math.Max(0.0F, metrics.ContentH))
            End If

            ' The offset is clamped to content height minus viewport height. Example: ContentH 500
            ' and rail 300 allow at most 200, so an offset of 250 is drawn as 200.
            Dim offsetY As Single = If(_scroll Is Nothing, 0.0F, _scroll.Offset)
            If Single.IsNaN(offsetY) OrElse Single.IsInfinity(offsetY) OrElse offsetY < 0F Then offsetY = 0F

            Dim railHeight = _scrollHost.Height
            If railHeight < 0.0F OrElse Single.IsNaN(railHeight) OrElse Single.IsInfinity(railHeight) Then
                railHeight = 0.0F
            End If

            Dim clampedContentHeight = Math.Max(0.0F, metrics.ContentH)
            Dim maxOffsetY = Math.Max(0.0F, clampedContentHeight - railHeight)
            If offsetY > maxOffsetY Then
                offsetY = maxOffsetY
            End If

            Dim cs = canvas.Save()
            Try
                ' Clipping to the work rect keeps partly scrolled rows from painting over the
                ' padding or the rail.
                canvas.ClipRect(metrics.WorkRect, SKClipOperation.Intersect, True)

                ' Without a scroll adapter every row is visited; with one, only the rows it
                ' reports as visible.
                Dim r0 As Integer = 0
                Dim r1 As Integer = Math.Max(0, _lastRows - 1)

                If _scroll IsNot Nothing Then
                    Dim vr = _scroll.GetVisibleRange(_rowStepPx, _lastRows)
                    r0 = vr.FirstIndex
                    r1 = vr.LastIndex
                End If

                ' Example: visible rows 2 to 4 with 3 columns visit indices 6 through min(count -
                ' 1, 14).
                Dim i0 As Integer = r0 * _lastCols
                Dim i1 As Integer = Math.Min(count - 1, ((r1 + 1) * _lastCols) - 1)

                For i As Integer = i0 To i1
                    If i < 0 OrElse i >= count Then Continue For

                    Dim trPx = ComputeTileRect(i, offsetY)
                    If trPx.IsEmpty Then Continue For
                    ' Skips tiles that lie entirely above or below the work rect.
                    If trPx.Bottom < metrics.WorkRect.Top OrElse trPx.Top > metrics.WorkRect.Bottom Then Continue For

                    Dim item = _items(i)
                    Dim bmp = If(item Is Nothing, Nothing, item.GetBitmap())
                    Dim iconSelected As Boolean = IsTileSelected(item)
                    ' The bitmap may be Nothing, and the painter receives the hover, pressed and
                    ' selected flags plus the control's Enabled state for this tile.
                    _tilePainter.DrawTile(canvas, ctx, _tileContract, trPx, dpi, 0F, i = _hoverIndex, i = _pressedIndex, iconSelected, bmp, Enabled)
                Next

            Finally
                canvas.RestoreToCount(cs)
            End Try

            ' Drawn after the clip is restored, so the scrollbar can paint in the rail outside the
            ' work rect.
            If _scroll IsNot Nothing Then
                _scroll.Draw(canvas, _isOverScrollbar)
            End If
        End Sub

        ''' <summary>
        ''' Only the live left-button state is checked, so a press released outside the control is
        ''' dropped on the next move. Hover and scrollbar state change only through SafeInvalidate,
        ''' which marks the frame cache dirty.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
            Try
                EnsureScroll(ctx)
                If _scroll Is Nothing Then Return

                Try
                    If _pressedIndex <> -1 AndAlso (System.Windows.Forms.Control.MouseButtons And System.Windows.Forms.MouseButtons.Left) = 0 Then
                        _pressedIndex = -1
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                ' Content-box ownership: strict raw x.
                If Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right Then
                    ' In the rail the scrollbar always gets the move and tile hover is cleared,
                    ' whatever MouseMove returns.
                    _scroll.MouseMove(ptPx)
                    _isOverScrollbar = True
                    If _hoverIndex <> -1 Then
                        _hoverIndex = -1
                        SafeInvalidate()
                    End If
                    Return
                End If

                ' Inside the content area the scrollbar still gets the first chance, so a thumb
                ' drag keeps working over the tiles.
                Dim scrollHandled = _scroll.MouseMove(ptPx)
                _isOverScrollbar = scrollHandled
                If scrollHandled Then
                    If _hoverIndex <> -1 Then
                        _hoverIndex = -1
                        SafeInvalidate()
                    End If
                    Return
                End If

                ' A repaint is requested only when the hovered tile actually changes.
                Dim newHover = HitTestIndex(ptPx)
                If newHover <> _hoverIndex Then
                    _hoverIndex = newHover
                    SafeInvalidate()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when the press is consumed: either the scrollbar took it, or it landed on a
        ''' tile.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            Try
                If ctx Is Nothing Then Return False
                If Not Enabled Then Return False
                If button <> 1048576 Then Return False

                EnsureScroll(ctx)
                If _scroll Is Nothing Then Return False

                ' Content-box ownership: strict raw x.
                Dim sbHit As Boolean = Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right

                ' The same row step as the wheel, so rail clicks and wheel notches move by
                ' matching amounts.
                Dim rowStep As Single = ComputeRowStepPx(ctx)

                If sbHit Then
                    If _scroll.MouseDown(ptPx, rowStep, 0.9F) Then
                        _pressedIndex = -1
                        _isOverScrollbar = True
                        SafeInvalidate()
                        Return True
                    End If

                    _pressedIndex = -1
                    _isOverScrollbar = True
                    SafeInvalidate()
                    ' A rail press the scrollbar does not take still clears the pressed tile but
                    ' reports the event as unhandled.
                    Return False
                End If

                _isOverScrollbar = False

                ' A press on a gap stores -1, so the release cannot complete a click, and the
                ' method returns False.
                Dim idx = HitTestIndex(ptPx)
                _pressedIndex = idx
                SafeInvalidate()

                Return (idx >= 0 AndAlso idx < _items.Count)
            Catch ex As Exception
                _pressedIndex = -1
                _isOverScrollbar = False
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A release the scrollbar handles ends the gesture first. Otherwise a click completes only
        ''' when the release hits the same tile that was pressed; moving off it cancels. The pressed
        ''' state is cleared in every non-scroll case.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            Try
                If ctx Is Nothing Then Return False
                If button <> 1048576 Then Return False
                If _scroll Is Nothing Then Return False

                If _scroll.MouseUp() Then Return True

                Dim pressed = _pressedIndex
                _pressedIndex = -1
                SafeInvalidate()

                If pressed >= 0 Then
                    Dim idx = HitTestIndex(ptPx)
                    If idx = pressed AndAlso idx < _items.Count Then
                        Dim it = _items(idx)
                        If it Is Nothing Then
                            SetSelectionInternal(System.Guid.Empty, Nothing)
                            Return True
                        End If

                        Dim isSelected As Boolean = False
                        If it.IconId <> System.Guid.Empty Then
                            isSelected = (_selectedId <> System.Guid.Empty AndAlso it.IconId = _selectedId)
                        Else
                            isSelected = (_selectedRef IsNot Nothing AndAlso System.Object.ReferenceEquals(it, _selectedRef))
                        End If

                        ' Clicking the selected tile deselects it; clicking another tile selects
                        ' it in the mode its IconId calls for.
                        If isSelected Then
                            SetSelectionInternal(System.Guid.Empty, Nothing)
                        Else
                            If it.IconId <> System.Guid.Empty Then
                                SetSelectionInternal(it.IconId, Nothing)
                            Else
                                SetSelectionInternal(System.Guid.Empty, it)
                            End If
                        End If

                        ' Raised after the selection update, and raised for deselecting clicks
                        ' too.
                        RaiseEvent ItemClicked(Me, New TileClickedEventArgs(pressed))
                        Return True
                    End If
                End If

                Return False
            Catch ex As Exception
                _pressedIndex = -1
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Wheel steps use ComputeRowStepPx, so they work even before a layout exists, using the
        ''' fallback step.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As ThemeContext, delta As Integer, ptPx As SKPoint)
            Try
                EnsureScroll(ctx)
                If _scroll Is Nothing Then Return

                Dim rowStepPx As Single = ComputeRowStepPx(ctx)
                If _scroll.MouseWheel(delta, rowStepPx) Then SafeInvalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Only requests a repaint when hover or pressed state actually changes, so repeated leaves
        ''' cost nothing.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
            Try
                If _hoverIndex <> -1 OrElse _pressedIndex <> -1 Then
                    _hoverIndex = -1
                    _pressedIndex = -1
                    MarkFrameCacheDirty()
                    InvalidateVisual()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Every key has to match, or the frame is rebuilt. Selection is compared by SelectedIndex,
        ''' which scans the list, and the scroll offset is compared in hundredths of a pixel, so
        ''' movement under 0.01 px reuses the frame.
        ''' </summary>
        Private Function CanUseFrameCache(ctx As ThemeContext, pixelBounds As SkiaSharp.SKRect, dpi As Single) As Boolean
            If _cacheDirty Then Return False
            If _cacheBitmap Is Nothing Then Return False
            If ctx Is Nothing Then Return False
            If Not _cacheBoundsPx.Equals(pixelBounds) Then Return False
            If Math.Abs(_cacheDpi - dpi) > 0.001F Then Return False
            If _cacheItemCount <> _items.Count Then Return False
            If _cacheHoverIndex <> _hoverIndex Then Return False
            If _cachePressedIndex <> _pressedIndex Then Return False
            If _cacheSelectedIndex <> SelectedIndex Then Return False
            If _cacheIsOverScrollbar <> _isOverScrollbar Then Return False

            Dim scrollOffset100 As Integer = GetScrollOffset100()
            If _cacheScrollOffset100 <> scrollOffset100 Then Return False

            Dim requestedTheme As IAppTheme = ctx.Theme
            Dim requestedId As String = Nothing
            Dim requestedVersion As Integer = Integer.MinValue
            Dim requestedStamp As Integer = ctx.ThemeStamp

            If requestedTheme IsNot Nothing Then
                requestedId = If(requestedTheme.Id, String.Empty)
                requestedVersion = requestedTheme.Version
            End If

            ' The same theme identity test as EnsureScroll, so a theme change invalidates the
            ' frame and rebuilds the scroll adapter.
            If _cacheThemeRef Is Nothing AndAlso requestedTheme IsNot Nothing Then Return False
            If Not Object.ReferenceEquals(_cacheThemeRef, requestedTheme) Then Return False
            If Not String.Equals(_cacheThemeId, requestedId, StringComparison.Ordinal) Then Return False
            If _cacheThemeVersion <> requestedVersion Then Return False
            If _cacheThemeStamp <> requestedStamp Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Allocates a bitmap rounded up to whole pixels, e.g. bounds 200.4 by 100 give 201 by 100.
        ''' The cache keys are stored after RenderCore runs, so state it changes during the pass
        ''' (hover or pressed clamping, the scroll offset after Update) is what the next
        ''' CanUseFrameCache call compares against.
        ''' </summary>
        Private Sub RebuildFrameCache(ctx As ThemeContext, pixelBounds As SkiaSharp.SKRect, dpi As Single)
            Dim w As Integer = Math.Max(1, CInt(Math.Ceiling(pixelBounds.Width)))
            Dim h As Integer = Math.Max(1, CInt(Math.Ceiling(pixelBounds.Height)))

            DisposeFrameCache()
            Try
                _cacheBitmap = New SkiaSharp.SKBitmap(w, h, SkiaSharp.SKColorType.Bgra8888, SkiaSharp.SKAlphaType.Premul)

                Using c As New SkiaSharp.SKCanvas(_cacheBitmap)
                    c.Clear(SkiaSharp.SKColors.Transparent)
                    c.Translate(-pixelBounds.Left, -pixelBounds.Top)
                    RenderCore(c, ctx, pixelBounds)
                End Using

                _cacheBoundsPx = pixelBounds
                _cacheDpi = dpi
                _cacheItemCount = _items.Count
                _cacheHoverIndex = _hoverIndex
                _cachePressedIndex = _pressedIndex
                _cacheSelectedIndex = SelectedIndex
                _cacheScrollOffset100 = GetScrollOffset100()
                _cacheIsOverScrollbar = _isOverScrollbar

                Dim rt = ctx.Theme
                _cacheThemeRef = rt
                _cacheThemeId = If(rt Is Nothing, Nothing, If(rt.Id, String.Empty))
                _cacheThemeVersion = If(rt Is Nothing, Integer.MinValue, rt.Version)
                _cacheThemeStamp = ctx.ThemeStamp
                ' Set last, so the frame counts as valid only after the whole render and key
                ' capture succeeded.
                _cacheDirty = False
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
                DisposeFrameCache()
                _cacheDirty = True
            End Try
        End Sub

        ''' <summary>
        ''' Scales the offset to hundredths of a pixel and rounds it to an integer, e.g. 12.34
        ''' becomes 1234; NaN and infinity count as 0.
        ''' </summary>
        Private Function GetScrollOffset100() As Integer
            Dim offset As Single = If(_scroll Is Nothing, 0.0F, _scroll.Offset)
            If Single.IsNaN(offset) OrElse Single.IsInfinity(offset) Then offset = 0.0F
            Return CInt(offset * 100.0F)
        End Function

        ''' <summary>
        ''' Only sets the flag; the old bitmap stays allocated until the next rebuild replaces it.
        ''' </summary>
        Private Sub MarkFrameCacheDirty()
            _cacheDirty = True
        End Sub

        ''' <summary>
        ''' Resets every key to the sentinels that cannot match live state, so the cache cannot be
        ''' reused after this call even if a bitmap were present.
        ''' </summary>
        Private Sub DisposeFrameCache()
            If _cacheBitmap IsNot Nothing Then
                Try : _cacheBitmap.Dispose() : Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
                _cacheBitmap = Nothing
            End If

            _cacheBoundsPx = SkiaSharp.SKRect.Empty
            _cacheDpi = -1.0F
            _cacheItemCount = -1
            _cacheHoverIndex = -2
            _cachePressedIndex = -2
            _cacheSelectedIndex = -2
            _cacheScrollOffset100 = -1
            _cacheIsOverScrollbar = False
            _cacheThemeRef = Nothing
            _cacheThemeId = Nothing
            _cacheThemeVersion = Integer.MinValue
            _cacheThemeStamp = Integer.MinValue
        End Sub

        ''' <summary>
        ''' Passed to the scroll adapter as its repaint callback and used by the mouse handlers, so
        ''' every scroll or interaction change also marks the frame cache dirty.
        ''' </summary>
        Private Sub SafeInvalidate()
            Try
                MarkFrameCacheDirty()
                Me.InvalidateVisual()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Disposes the scroll adapter, tile painter, every owned item with its bitmap, the frame
        ''' cache, and the two painters, each guarded so one failure does not stop the rest.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)

            If disposing Then
                If _scroll IsNot Nothing Then
                    Try : _scroll.Dispose() : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.Swallow(ex)
                    End Try
                    _scroll = Nothing
                End If

                If _tilePainter IsNot Nothing Then
                    Try : _tilePainter.Dispose() : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.Swallow(ex)
                    End Try
                    _tilePainter = Nothing
                End If

                Try
                    For Each it In _items
                        Try
                            it?.Dispose()
                        Catch ex As Exception
                            DRAVOLIOExceptionSilencer.Swallow(ex)
                        End Try
                    Next
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                DisposeFrameCache()

                Try : _shadow.Dispose() : Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
                Try : _primitives.Dispose() : Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If
        End Sub
    End Class
End Namespace
