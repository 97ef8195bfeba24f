' Shows a scrollable grid of tiles drawn with SkiaSharp. It keeps a list of tile items and lays
' them out in rows and columns each frame. It paints only the rows the virtualization plan asks
' for, sends pointer input either to the tiles or to a scrollbar, and keeps a selection that
' follows items rather than positions. RenderCore computes the grid metrics and stores them in
' pixel-space fields. HitTestIndex, ComputeTileRect, ComputeRowStepPx and EnsureSelectionVisible
' read those fields, so hit testing and scroll-to-selection do nothing until a frame with items
' has been rendered. EnsureScroll has to run before the scroll adapter is used. When the theme
' changes it rebuilds the adapter and keeps the old offset in _pendingScrollOffset, which the next
' render restores. Changes to items or layout bump revision counters and drop the cached
' virtualization plan.
Imports System
Imports System.Collections.Generic
Imports SkiaSharp
Imports ZenleNor
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Performance
Imports ZenleNor.Scroll
Imports ZenleNor.Theming
Imports ZenleNor.Virtualization

' ----------------------------------------
' Namespace: ZenleNor.Components
' Class: DRAVOLIOTileBox (grid component; painter-driven; ThemeContext-driven; Fluent API; Selection API)
' Inherits: ZenleNor.Controls.DRAVOLIOControlBase
' Raises Events: SelectionChanged, ItemClicked
'
' Architecture:
'   - DRAVOLIOTileBox owns: items, hover/pressed state, scroll state/routing, layout math, selection.
'   - DRAVOLIOTileBox owns ONE purpose-local painter:
'       * _tilePainter (DRAVOLIOTileVisualPainter) - single tile drawing engine (INTERNAL).
'
' Layout Model:
'   - IconGridLayout_Size80_EqualSpace computes columns, rows, tile size, shadow pad and gaps in pixels
'     from the current dpi.
'   - The scroll extent comes from the grid virtualization plan; only the requested rows are painted.
'
' Input Rules:
'   - Pointer positions at or right of the content rectangle are routed to the scrollbar.
'   - Mouse leave/cancel clears hover + pressed + scroll interaction and invalidates.
'   - Selection is scroll-stable:
'      - Prefer SelectedId (Guid) when tiles have an IconId.
'      - Fallback to object reference when IconId is unavailable.
'      - SelectedIndex is index-based compatibility API.
'===============================================================================================
Namespace ZenleNor.Components

    ''' <summary>
    ''' Besides drawing, the control answers three size contracts: preferred and minimum layout
    ''' size, intrinsic size, and the scroll content height for a given viewport.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTileBox
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract
        Implements IMASScrollContentSizeContract

        ''' <summary>
        ''' Resolved once for the type, in a shared initializer. If resolution throws, the error
        ''' appears when the type is first used, wrapped in a TypeInitializationException.
        ''' RenderCore asserts that both contracts are consumable on every frame.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTileBox))

        ''' <summary>
        ''' Tile-level contract. It is passed into every DrawTile call, so each tile is drawn under
        ''' the same resolved contract.
        ''' </summary>
        Private Shared ReadOnly _tileContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTileItemContract))

        ''' <summary>
        ''' These two painters are shared with the tile painter that RenderCore creates on demand.
        ''' Dispose frees them after the tile painter.
        ''' </summary>
        Private ReadOnly _primitives As New ZenleNor.Rendering.DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _shadow As New ZenleNor.Rendering.DRAVOLIOShadowPainter()

        ''' <summary>
        ''' Backing store for the tiles. AddItem rejects Nothing, while AddItems and ReplaceItems
        ''' skip Nothing elements. The same item can still be added more than once.
        ''' </summary>
        Private ReadOnly _items As New List(Of DRAVOLIOTileItem)()
        ''' <summary>
        ''' Made on first read of Items. It wraps _items, so it shows later additions and removals
        ''' without being rebuilt.
        ''' </summary>
        Private _itemsView As IReadOnlyList(Of DRAVOLIOTileItem) = Nothing
        ''' <summary>
        ''' Hover and press are stored as list indexes, with -1 meaning none. ReplaceItems,
        ''' ClearItems and an empty render reset them, and RenderCore sets any index past the end to
        ''' -1.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1

        ' Selection (scroll-stable)
        Private _selectedId As Guid = Guid.Empty
        ''' <summary>
        ''' At most one of _selectedId and _selectedRef is set at a time. Every assignment path sets
        ''' one of them and clears the other, or clears both.
        ''' </summary>
        Private _selectedRef As DRAVOLIOTileItem = Nothing

        ' Layout caches (pixels)
        Private _lastWork As SKRect
        ''' <summary>
        ''' Set from the last successful layout in RenderCore. Before the first render, and after
        ''' ResetLayoutCache, these fields hold the defaults written here.
        ''' </summary>
        Private _lastCols As Integer = 1
        Private _lastRows As Integer = 0
        Private _lastTileSize As Single = 80.0F
        Private _lastShadowPad As Single = 3.0F
        ''' <summary>
        ''' Column stride in ComputeTileRect is _lastFoot plus _lastGapX. The drawn tile is only
        ''' _lastTileSize wide, starting at the left of that stride.
        ''' </summary>
        Private _lastFoot As Single = 86.0F
        Private _lastGapX As Single = 12.0F
        Private _lastGapY As Single = 12.0F
        Private _lastContentH As Single = 0.0F

        ' PIXEL-space derived gaps for hitTest/content padding logic
        Private _rowStepPx As Single = 0.0F
        ''' <summary>
        ''' Each pad is a gap plus the shadow pad, so the first row and column sit away from the
        ''' work-area edge. With gap 12 and shadow pad 3 the pad is 15 px.
        ''' </summary>
        Private _contentTopPadPx As Single = 0.0F
        Private _contentLeftPadPx As Single = 0.0F

        ' Work-area top/left origin used by ComputeTileRect / HitTestIndex.
        Private _workTopPx As Single = 0.0F
        Private _workLeftPx As Single = 0.0F

        ' Tile painter (INTERNAL; painters stay inside component)
        Private _tilePainter As DRAVOLIOTileVisualPainter
        ' Scroll adapter (INTERNAL; owned by DRAVOLIOTileBox runtime)
        Private _scroll As ZenleNor.SkiaScroll.SkiaScrollAdapter
        ''' <summary>
        ''' Passed to the scroll adapter's Draw call. Mouse move, mouse down and cancel update it.
        ''' </summary>
        Private _isOverScrollbar As Boolean

        ''' <summary>
        ''' Builds the row-based realization plan, turns a point into a grid index, and works out
        ''' scroll-to-item offsets for this control.
        ''' </summary>
        Private ReadOnly _virtualization As New DRAVOLIOTileGridVirtualizationConsumerCoordinator()
        ''' <summary>
        ''' Both revisions wrap to 0 after Integer.MaxValue instead of overflowing. They are handed
        ''' to PrepareGridPlan with each plan request.
        ''' </summary>
        Private _itemCollectionRevision As Integer = 0
        Private _layoutRevision As Integer = 0
        ''' <summary>
        ''' Set to Nothing whenever the item collection or the layout changes, or the layout cache
        ''' is reset. RenderCore rebuilds it every frame.
        ''' </summary>
        Private _lastVirtualizationPlan As DRAVOLIOVirtualizationRealizationPlan = Nothing
        ''' <summary>
        ''' Full pixel bounds from the last render. _lastContent is the part left of the scroll
        ''' rail, and its Right edge is where pointer routing switches to the scrollbar.
        ''' </summary>
        Private _lastHost As SKRect = SKRect.Empty
        Private _lastContent As SKRect = SKRect.Empty
        ''' <summary>
        ''' Horizontally it spans the whole host. Vertically it spans only the work rect. Its height
        ''' is the viewport height used for scroll clamping and scroll-to-item requests.
        ''' </summary>
        Private _scrollHost As SKRect = SKRect.Empty
        Private _lastLayoutPlan As DRAVOLIOTileBoxLayoutPlan = Nothing
        ''' <summary>
        ''' Theme fingerprint the current scroll adapter was built with. A mismatch in any part
        ''' makes EnsureScroll recreate the adapter. Integer.MinValue means "not yet captured".
        ''' </summary>
        Private _scrollThemeRef As ZenleNor.Theming.IMASAppTheme = Nothing
        Private _scrollThemeId As String = Nothing
        Private _scrollThemeVersion As Integer = Integer.MinValue
        Private _scrollThemeStamp As Integer = Integer.MinValue
        ''' <summary>
        ''' NaN means nothing is pending. EnsureScroll saves the old adapter's offset here, and
        ''' RestorePendingScrollOffset applies it once after the next Update.
        ''' </summary>
        Private _pendingScrollOffset As Single = Single.NaN


        ''' <summary>
        ''' Switch for the offscreen frame cache. The fields below record the inputs a cached frame
        ''' was drawn with, and CanUseFrameCache compares them with the current ones.
        ''' </summary>
        Private Const UseOffscreenFrameCache As Boolean = False

        Private _cacheBitmap As SKBitmap = Nothing
        Private _cacheDirty As Boolean = True
        Private _cacheBoundsPx As SKRect = SKRect.Empty
        Private _cacheDpi As Single = -1.0F
        Private _cacheItemCount As Integer = -1
        ''' <summary>
        ''' The -2 sentinels differ from every value hover, press and SelectedIndex can take, which
        ''' are -1 or a valid index. A fresh or disposed cache therefore never matches.
        ''' </summary>
        Private _cacheHoverIndex As Integer = -2
        Private _cachePressedIndex As Integer = -2
        Private _cacheSelectedIndex As Integer = -2
        ''' <summary>
        ''' Scroll offset in hundredths of a pixel, as produced by GetScrollOffset100.
        ''' </summary>
        Private _cacheScrollOffset100 As Integer = -1
        Private _cacheIsOverScrollbar As Boolean = False
        Private _cacheThemeRef As ZenleNor.Theming.IMASAppTheme = Nothing
        Private _cacheThemeId As String = Nothing
        Private _cacheThemeVersion As Integer = Integer.MinValue
        Private _cacheThemeStamp As Integer = Integer.MinValue

        ' ==================== EVENTS ====================
        Public Event SelectionChanged As EventHandler
        Public Event ItemClicked As EventHandler(Of DRAVOLIOTileClickedEventArgs)

        ''' <summary>
        ''' Carries the index that was pressed and released on the same tile. It is a list index,
        ''' not an IconId.
        ''' </summary>
        Public NotInheritable Class DRAVOLIOTileClickedEventArgs
            Inherits EventArgs
            Public ReadOnly Property Index As Integer
            Friend Sub New(i As Integer)
                Index = i
            End Sub
        End Class

        ' ------------------ TILE ITEM (DATA) ------------------
        Public NotInheritable Class DRAVOLIOTileItem
            Implements IDisposable

            Public Property Title As String = ""
            Public Property Subtitle As String = ""
            Public Property Tag As Object = Nothing
            ''' <summary>
            ''' A non-empty IconId makes selection use the id rather than the object reference.
            ''' Items that share an id are all drawn as selected, and lookups find the first one.
            ''' </summary>
            Public Property IconId As Guid = Guid.Empty

            ''' <summary>
            ''' Guards the bitmap fields and the snapshot. Providers and disposers are always run
            ''' outside this lock.
            ''' </summary>
            Private ReadOnly _bitmapGate As New Object()
            Private _bitmap As SKBitmap = Nothing ' Direct bitmap (read path returns this)
            Private _bitmapDisposer As Action(Of SKBitmap) = Nothing
            Private _bitmapProvider As Func(Of SKBitmap) = Nothing
            Private _providerBitmapDisposer As Action(Of SKBitmap) = Nothing
            ''' <summary>
            ''' The last provider bitmap that this item owns. It is kept so it can be disposed when
            ''' the provider hands back a different bitmap, or when the item releases its resources.
            ''' </summary>
            Private _ownedProviderSnapshotBitmap As SKBitmap = Nothing
            Private _ownedProviderSnapshotDisposer As Action(Of SKBitmap) = Nothing

            ' Bitmap/state snapshot consumed by the render path.
            Private _bitmapSnapshot As DRAVOLIOTileBitmapRenderSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Empty
            Private _bitmapSnapshotRevision As Integer = 0
            Private _disposed As Boolean

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Borrowed bitmap: no disposer is set, so the item never disposes it.
            ''' </summary>
            Public Sub New(title As String, subtitle As String, bmp As SKBitmap)
                Me.New(title, subtitle, bmp, CType(Nothing, Action(Of SKBitmap)))
            End Sub

            ''' <summary>
            ''' With takeOwnership True, the bitmap is disposed through SKBitmap.Dispose when the
            ''' item releases its resources. With False, the bitmap stays borrowed.
            ''' </summary>
            Public Sub New(title As String, subtitle As String, bmp As SKBitmap, takeOwnership As Boolean)
                Me.New(title, subtitle, bmp, ResolveDefaultBitmapDisposer(takeOwnership))
            End Sub

            ''' <summary>
            ''' Direct mode. IconId stays empty, so selection falls back to the reference. The
            ''' render snapshot is built right away because no provider call is needed.
            ''' </summary>
            Public Sub New(title As String, subtitle As String, bmp As SKBitmap, bitmapDisposer As Action(Of SKBitmap))
                Me.Title = If(title, "")
                Me.Subtitle = If(subtitle, "")
                Me.IconId = Guid.Empty
                _bitmap = bmp
                _bitmapDisposer = bitmapDisposer
                _bitmapProvider = Nothing
                _providerBitmapDisposer = Nothing
                RefreshBitmapRenderSnapshot()
            End Sub

            ''' <summary>
            ''' Provider mode with a borrowed result: bitmaps returned by the provider are never
            ''' disposed by the item.
            ''' </summary>
            Public Sub New(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap))
                Me.New(title, subtitle, iconId, provider, CType(Nothing, Action(Of SKBitmap)))
            End Sub

            Public Sub New(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap), takeOwnership As Boolean)
                Me.New(title, subtitle, iconId, provider, ResolveDefaultBitmapDisposer(takeOwnership))
            End Sub

            ''' <summary>
            ''' No snapshot is built here, so the provider is first called when AddItem runs
            ''' PrepareItemBitmapSnapshot.
            ''' </summary>
            Public Sub New(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap), bitmapDisposer As Action(Of SKBitmap))
                If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
                Me.Title = If(title, "")
                Me.Subtitle = If(subtitle, "")
                Me.IconId = iconId
                _bitmapProvider = provider
                _providerBitmapDisposer = bitmapDisposer
                _bitmap = Nothing
                _bitmapDisposer = Nothing
            End Sub

            ''' <summary>
            ''' Direct mode returns the stored bitmap. Provider mode first tries the current
            ''' snapshot. Only when that has nothing drawable does it call the provider again and
            ''' store the result as a new snapshot. A disposed item returns Nothing.
            ''' </summary>
            Public Function GetBitmap() As SKBitmap
                If _disposed Then Return Nothing

                If _bitmapProvider Is Nothing Then
                    Return _bitmap
                End If

                Dim snapshot As SKBitmap = GetBitmapRenderSnapshot().TryGetDrawableBitmap()
                If snapshot IsNot Nothing Then Return snapshot

                Return ResolveProviderBitmapForExternalDemand()
            End Function

            ''' <summary>
            ''' Rebuilds the snapshot the render path draws from. The provider runs before the lock
            ''' is taken, so user code never runs while _bitmapGate is held. A provider that throws
            ''' produces a snapshot with no bitmap.
            ''' </summary>
            Friend Sub RefreshBitmapRenderSnapshot()
                If _disposed Then
                    SyncLock _bitmapGate
                        _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Empty
                    End SyncLock
                    Return
                End If

                Dim bitmap As SKBitmap = Nothing
                Dim ownershipKind As DRAVOLIOTileBitmapOwnershipKind = DRAVOLIOTileBitmapOwnershipKind.None
                Dim fromProvider As Boolean = False

                If _bitmapProvider Is Nothing Then
                    ' Drops any provider bitmap left from an earlier snapshot before taking the
                    ' direct bitmap.
                    ReleaseOwnedProviderSnapshot()
                    bitmap = _bitmap
                    ownershipKind = ResolveDirectBitmapOwnership(bitmap)
                Else
                    bitmap = ResolveProviderBitmap("DRAVOLIOTileItem.RefreshBitmapRenderSnapshot")
                    ownershipKind = ResolveProviderBitmapOwnership(bitmap)
                    fromProvider = True
                End If

                SyncLock _bitmapGate
                    ' Each rebuild gets a new revision number, so two snapshots of the same bitmap
                    ' can still be told apart.
                    _bitmapSnapshotRevision = NextBitmapSnapshotRevision(_bitmapSnapshotRevision)
                    _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Create(bitmap, ownershipKind, IconId, _bitmapSnapshotRevision, fromProvider)
                End SyncLock
            End Sub

            ''' <summary>
            ''' Never returns Nothing. A disposed item or a missing snapshot both yield Empty, so
            ''' callers can call TryGetDrawableBitmap directly.
            ''' </summary>
            Friend Function GetBitmapRenderSnapshot() As DRAVOLIOTileBitmapRenderSnapshot
                If _disposed Then Return DRAVOLIOTileBitmapRenderSnapshot.Empty

                SyncLock _bitmapGate
                    If _bitmapSnapshot Is Nothing Then Return DRAVOLIOTileBitmapRenderSnapshot.Empty
                    Return _bitmapSnapshot
                End SyncLock
            End Function

            ''' <summary>
            ''' Frees only bitmaps the item owns. A borrowed direct bitmap and the provider both
            ''' stay, so a provider item can be refreshed and drawn again later.
            ''' </summary>
            Friend Sub ReleaseOwnedBitmapResources()
                ReleaseOwnedProviderSnapshot()
                ReleaseOwnedDirectBitmap()
            End Sub

            ''' <summary>
            ''' The context string only labels the swallowed exception for diagnostics. Any
            ''' exception from the provider becomes a Nothing result.
            ''' </summary>
            Private Function ResolveProviderBitmap(context As String) As SKBitmap
                Dim provider As Func(Of SKBitmap) = _bitmapProvider
                If provider Is Nothing Then Return Nothing

                Try
                    Return provider.Invoke()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, context, NameOf(ResolveProviderBitmap))
                    Return Nothing
                End Try
            End Function

            ''' <summary>
            ''' Used when GetBitmap finds no drawable snapshot. The fresh bitmap also becomes the
            ''' new render snapshot, and owned results replace the previously owned one.
            ''' </summary>
            Private Function ResolveProviderBitmapForExternalDemand() As SKBitmap
                Dim snapshot As SKBitmap = ResolveProviderBitmap("DRAVOLIOTileItem.GetBitmap.ExternalDemand")
                If snapshot Is Nothing Then Return Nothing

                Dim ownershipKind As DRAVOLIOTileBitmapOwnershipKind = ResolveProviderBitmapOwnership(snapshot)

                SyncLock _bitmapGate
                    _bitmapSnapshotRevision = NextBitmapSnapshotRevision(_bitmapSnapshotRevision)
                    _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Create(snapshot, ownershipKind, IconId, _bitmapSnapshotRevision, True)
                End SyncLock

                Return snapshot
            End Function

            ''' <summary>
            ''' With no disposer the item only borrows the bitmap. With a disposer it owns it.
            ''' </summary>
            Private Function ResolveDirectBitmapOwnership(bitmap As SKBitmap) As DRAVOLIOTileBitmapOwnershipKind
                If bitmap Is Nothing Then Return DRAVOLIOTileBitmapOwnershipKind.None
                If _bitmapDisposer Is Nothing Then Return DRAVOLIOTileBitmapOwnershipKind.BorrowedDirect
                Return DRAVOLIOTileBitmapOwnershipKind.OwnedDirect
            End Function

            ''' <summary>
            ''' Owned provider results replace the previously owned bitmap. A Nothing result, or a
            ''' provider with no disposer, first releases any bitmap still owned from before.
            ''' </summary>
            Private Function ResolveProviderBitmapOwnership(bitmap As SKBitmap) As DRAVOLIOTileBitmapOwnershipKind
                If bitmap Is Nothing Then
                    ReleaseOwnedProviderSnapshot()
                    Return DRAVOLIOTileBitmapOwnershipKind.None
                End If

                If _providerBitmapDisposer Is Nothing Then
                    ReleaseOwnedProviderSnapshot()
                    Return DRAVOLIOTileBitmapOwnershipKind.BorrowedProviderSnapshot
                End If

                ReplaceOwnedProviderSnapshot(bitmap, _providerBitmapDisposer)
                Return DRAVOLIOTileBitmapOwnershipKind.OwnedProviderSnapshot
            End Function

            ''' <summary>
            ''' If the provider returns the same instance again, it is kept and not disposed. For
            ''' example, returning A twice frees nothing, and then returning B frees A. The old
            ''' bitmap is disposed after the lock is released.
            ''' </summary>
            Private Sub ReplaceOwnedProviderSnapshot(bitmap As SKBitmap, disposer As Action(Of SKBitmap))
                Dim previousBitmap As SKBitmap = Nothing
                Dim previousDisposer As Action(Of SKBitmap) = Nothing

                SyncLock _bitmapGate
                    If ReferenceEquals(_ownedProviderSnapshotBitmap, bitmap) Then
                        _ownedProviderSnapshotDisposer = disposer
                        Return
                    End If

                    previousBitmap = _ownedProviderSnapshotBitmap
                    previousDisposer = _ownedProviderSnapshotDisposer
                    _ownedProviderSnapshotBitmap = bitmap
                    _ownedProviderSnapshotDisposer = disposer
                End SyncLock

                DisposeBitmapWithDisposer(previousBitmap, previousDisposer, "DRAVOLIOTileItem.ProviderSnapshot.Replace")
            End Sub

            ''' <summary>
            ''' Also empties the render snapshot, so the render path cannot pick up a bitmap that is
            ''' about to be disposed.
            ''' </summary>
            Private Sub ReleaseOwnedProviderSnapshot()
                Dim previousBitmap As SKBitmap = Nothing
                Dim previousDisposer As Action(Of SKBitmap) = Nothing

                SyncLock _bitmapGate
                    previousBitmap = _ownedProviderSnapshotBitmap
                    previousDisposer = _ownedProviderSnapshotDisposer
                    _ownedProviderSnapshotBitmap = Nothing
                    _ownedProviderSnapshotDisposer = Nothing
                    _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Empty
                End SyncLock

                DisposeBitmapWithDisposer(previousBitmap, previousDisposer, "DRAVOLIOTileItem.ProviderSnapshot.Release")
            End Sub

            ''' <summary>
            ''' Does nothing unless a direct bitmap and its disposer are both set. A borrowed bitmap
            ''' is left in place.
            ''' </summary>
            Private Sub ReleaseOwnedDirectBitmap()
                Dim previousBitmap As SKBitmap = Nothing
                Dim previousDisposer As Action(Of SKBitmap) = Nothing

                SyncLock _bitmapGate
                    If _bitmap Is Nothing OrElse _bitmapDisposer Is Nothing Then Return
                    previousBitmap = _bitmap
                    previousDisposer = _bitmapDisposer
                    _bitmap = Nothing
                    _bitmapDisposer = Nothing
                    _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Empty
                End SyncLock

                DisposeBitmapWithDisposer(previousBitmap, previousDisposer, "DRAVOLIOTileItem.DirectBitmap.Release")
            End Sub

            ''' <summary>
            ''' Ownership without a custom disposer means plain SKBitmap.Dispose.
            ''' </summary>
            Private Shared Function ResolveDefaultBitmapDisposer(takeOwnership As Boolean) As Action(Of SKBitmap)
                If Not takeOwnership Then Return Nothing
                Return AddressOf DisposeBitmapDirectly
            End Function

            Private Shared Sub DisposeBitmapDirectly(bitmap As SKBitmap)
                If bitmap IsNot Nothing Then bitmap.Dispose()
            End Sub

            ''' <summary>
            ''' Exceptions from a custom disposer are swallowed, so cleanup of the other resources
            ''' continues.
            ''' </summary>
            Private Shared Sub DisposeBitmapWithDisposer(bitmap As SKBitmap, disposer As Action(Of SKBitmap), context As String)
                If bitmap Is Nothing OrElse disposer Is Nothing Then Return

                Try
                    disposer.Invoke(bitmap)
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(DisposeBitmapWithDisposer))
                End Try
            End Sub

            ''' <summary>
            ''' After Integer.MaxValue the revision wraps to 1, skipping the field's starting value
            ''' of 0.
            ''' </summary>
            Private Shared Function NextBitmapSnapshotRevision(current As Integer) As Integer
                If current = Integer.MaxValue Then Return 1
                Return current + 1
            End Function

            Public Overrides Function ToString() As String
                Return Title
            End Function

            ''' <summary>
            ''' Runs only once. After it, GetBitmap returns Nothing and every snapshot is Empty, and
            ''' the provider and disposers are no longer referenced.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                If _disposed Then Return
                _disposed = True

                ReleaseOwnedBitmapResources()

                SyncLock _bitmapGate
                    _bitmap = Nothing
                    _bitmapDisposer = Nothing
                    _bitmapProvider = Nothing
                    _providerBitmapDisposer = Nothing
                    _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Empty
                End SyncLock

                Tag = Nothing
            End Sub
        End Class

        ' ==================== LIFECYCLE ====================
        Public Shared Function Create() As DRAVOLIOTileBox
            Return New DRAVOLIOTileBox()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOTileBox
            Return New DRAVOLIOTileBox()
        End Function

        ' ==================== FLUENT CONTROL CONTRACT ====================
        Public Function Show() As DRAVOLIOTileBox
            Visible = True
            Return Me
        End Function

        Public Function Hide() As DRAVOLIOTileBox
            Visible = False
            Return Me
        End Function

        Public Function Enable() As DRAVOLIOTileBox
            Enabled = True
            Return Me
        End Function

        Public Function Disable() As DRAVOLIOTileBox
            Enabled = False
            Return Me
        End Function

        Public Function WithVisible(value As Boolean) As DRAVOLIOTileBox
            Visible = value
            Return Me
        End Function

        Public Function WithEnabled(value As Boolean) As DRAVOLIOTileBox
            Enabled = value
            Return Me
        End Function

        ' ==================== FLUENT CALLBACK CONTRACT ====================
        Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOTileBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler SelectionChanged, handler
            Return Me
        End Function

        ''' <summary>
        ''' The handler is wrapped in a lambda, so the caller holds no delegate that could later be
        ''' passed to RemoveHandler.
        ''' </summary>
        Friend Function OnSelectionChanged(handler As Action(Of DRAVOLIOTileBox)) As DRAVOLIOTileBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler SelectionChanged, Sub(sender As Object, e As EventArgs)
                                             handler.Invoke(Me)
                                         End Sub
            Return Me
        End Function

        Friend Function OnItemClicked(handler As EventHandler(Of DRAVOLIOTileClickedEventArgs)) As DRAVOLIOTileBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler ItemClicked, handler
            Return Me
        End Function

        Friend Function OnItemClicked(handler As Action(Of Integer)) As DRAVOLIOTileBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler ItemClicked, Sub(sender As Object, e As DRAVOLIOTileClickedEventArgs)
                                        ' Events raised with Nothing for their arguments are
                                        ' skipped instead of passing a bogus index.
                                        If e IsNot Nothing Then
                                            handler.Invoke(e.Index)
                                        End If
                                    End Sub
            Return Me
        End Function

        ''' <summary>
        ''' Also given to the scroll adapter as its invalidate callback. Exceptions are swallowed so
        ''' that input handlers and scroll callbacks do not throw out of redraw requests.
        ''' </summary>
        Private Sub SafeInvalidate()
            Try
                MarkFrameCacheDirty()
                InvalidateVisual()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(SafeInvalidate))
            End Try
        End Sub

        ''' <summary>
        ''' Base cleanup runs first. Then the scroll adapter and the tile painter are freed, then
        ''' every item, then the cache, and last the shadow and primitive painters the tile painter
        ''' was built from. Each step has its own Try, so one failure does not skip the rest.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            If disposing Then
                If _scroll IsNot Nothing Then
                    Try
                        _scroll.Dispose()
                    Catch ex As Exception
                        Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                    End Try
                    _scroll = Nothing
                End If

                If _tilePainter IsNot Nothing Then
                    Try
                        _tilePainter.Dispose()
                    Catch ex As Exception
                        Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                    End Try
                    _tilePainter = Nothing
                End If

                Try
                    For Each it In _items
                        Try
                            it?.Dispose()
                        Catch ex As Exception
                            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                        End Try
                    Next
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                End Try

                DisposeFrameCache()

                Try
                    _shadow.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                End Try

                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                End Try

            End If
        End Sub

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTileBox
            SetSize(sizeIntent)
            Return Me
        End Function

        ' ==================== ITEMS (DATA) ====================
        Public ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOTileItem)
            Get
                ' Created once and reused. Callers holding the view see the list change in place.
                If _itemsView Is Nothing Then _itemsView = _items.AsReadOnly()
                Return _itemsView
            End Get
        End Property

        ''' <summary>
        ''' Builds the item's render snapshot before adding it, which means a provider item's
        ''' provider runs right here. Each call bumps the collection revision and marks the frame
        ''' cache dirty.
        ''' </summary>
        Public Function AddItem(item As DRAVOLIOTileItem) As DRAVOLIOTileBox
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            PrepareItemBitmapSnapshot(item)
            _items.Add(item)
            MarkTileCollectionChanged()
            MarkFrameCacheDirty()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Default tile constructor: the bitmap stays borrowed and is never disposed by the tile.
        ''' </summary>
        Public Function AddItem(title As String, subtitle As String, bitmap As SKBitmap) As DRAVOLIOTileBox
            Return AddItem(New DRAVOLIOTileItem(title, subtitle, bitmap))
        End Function

        ' Bitmap ownership explicit.
        Public Function AddItem(title As String, subtitle As String, bitmap As SKBitmap, takeOwnership As Boolean) As DRAVOLIOTileBox
            Return AddItem(New DRAVOLIOTileItem(title, subtitle, bitmap, takeOwnership))
        End Function

        ' Bitmap cleanup explicit.
        Public Function AddItem(title As String, subtitle As String, bitmap As SKBitmap, bitmapDisposer As Action(Of SKBitmap)) As DRAVOLIOTileBox
            Return AddItem(New DRAVOLIOTileItem(title, subtitle, bitmap, bitmapDisposer))
        End Function

        ''' <summary>
        ''' Same null check as the tile constructor, done here before any item is created.
        ''' </summary>
        Public Function AddItem(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap)) As DRAVOLIOTileBox
            If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
            Return AddItem(New DRAVOLIOTileItem(title, subtitle, iconId, provider))
        End Function

        ' Provider bitmap ownership explicit.
        Public Function AddItem(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap), takeOwnership As Boolean) As DRAVOLIOTileBox
            If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
            Return AddItem(New DRAVOLIOTileItem(title, subtitle, iconId, provider, takeOwnership))
        End Function

        ' Provider bitmap cleanup explicit.
        Public Function AddItem(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap), bitmapDisposer As Action(Of SKBitmap)) As DRAVOLIOTileBox
            If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
            Return AddItem(New DRAVOLIOTileItem(title, subtitle, iconId, provider, bitmapDisposer))
        End Function

        ''' <summary>
        ''' Nothing elements are skipped without error. The revision is bumped once per call, even
        ''' for an empty sequence.
        ''' </summary>
        Public Function AddItems(items As IEnumerable(Of DRAVOLIOTileItem)) As DRAVOLIOTileBox
            If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))

            For Each item In items
                If item IsNot Nothing Then
                    PrepareItemBitmapSnapshot(item)
                    _items.Add(item)
                End If
            Next

            MarkTileCollectionChanged()
            MarkFrameCacheDirty()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Owned bitmaps of old items left out of the new set are freed, but no item is disposed.
        ''' Selection, hover and press are cleared without raising SelectionChanged. The layout
        ''' cache is reset because indexes no longer refer to the same items.
        ''' </summary>
        Public Function ReplaceItems(items As IEnumerable(Of DRAVOLIOTileItem)) As DRAVOLIOTileBox
            If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))

            ' The sequence is copied before _items is cleared. This way a lazy sequence is
            ' enumerated only once, and passing this control's own Items view does not come back
            ' empty.
            Dim incoming As New List(Of DRAVOLIOTileItem)(items)
            ' DRAVOLIOTileItem does not override Equals, so this set compares items by reference.
            ' Items in both the old and new lists keep their owned bitmaps.
            Dim retained As New HashSet(Of DRAVOLIOTileItem)(incoming)
            Dim removed As New List(Of DRAVOLIOTileItem)()
            For Each old In _items
                If old IsNot Nothing AndAlso Not retained.Contains(old) Then removed.Add(old)
            Next

            ' Only items that leave the list lose their owned bitmaps. None of them are disposed,
            ' and the caller still owns them.
            ReleaseOwnedBitmapResourcesForItems(removed)

            _items.Clear()

            For Each item In incoming
                If item IsNot Nothing Then
                    PrepareItemBitmapSnapshot(item)
                    _items.Add(item)
                End If
            Next

            MarkTileCollectionChanged()
            SetSelectionInternal(Guid.Empty, Nothing, raiseChanged:=False, invalidate:=False)
            _hoverIndex = -1
            _pressedIndex = -1
            ResetLayoutCache()
            MarkFrameCacheDirty()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Owned bitmaps are freed but the items are not disposed. A provider item can be added
        ''' again and will re-query its provider, while an item whose owned direct bitmap was freed
        ''' no longer has one.
        ''' </summary>
        Public Function ClearItems() As DRAVOLIOTileBox
            ReleaseOwnedBitmapResourcesForItems(_items)

            _items.Clear()
            MarkTileCollectionChanged()
            SetSelectionInternal(Guid.Empty, Nothing, raiseChanged:=False, invalidate:=False)
            _hoverIndex = -1
            _pressedIndex = -1
            ResetLayoutCache()
            MarkFrameCacheDirty()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Shared entry point that refreshes an item's render snapshot when the item enters the
        ''' list.
        ''' </summary>
        Private Shared Sub PrepareItemBitmapSnapshot(item As DRAVOLIOTileItem)
            If item Is Nothing Then Return
            item.RefreshBitmapRenderSnapshot()
        End Sub

        ''' <summary>
        ''' An item that throws during release is skipped so the others are still released.
        ''' </summary>
        Private Shared Sub ReleaseOwnedBitmapResourcesForItems(items As IEnumerable(Of DRAVOLIOTileItem))
            If items Is Nothing Then Return

            For Each item In items
                If item IsNot Nothing Then
                    Try
                        item.ReleaseOwnedBitmapResources()
                    Catch ex As Exception
                        Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(ReleaseOwnedBitmapResourcesForItems))
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' After a collection change the plan is dropped, so the next render cannot reuse row
        ''' requests worked out for different items.
        ''' </summary>
        Private Sub MarkTileCollectionChanged()
            If _itemCollectionRevision = Integer.MaxValue Then
                _itemCollectionRevision = 0
            Else
                _itemCollectionRevision += 1
            End If
            _lastVirtualizationPlan = Nothing
        End Sub

        ' ==================== SELECTION API (scroll-stable) ====================
        Public Property SelectedId As Guid
            Get
                Return _selectedId
            End Get
            Set(value As Guid)
                ' A repeated non-empty id is ignored. A repeated Guid.Empty is ignored only while
                ' no reference selection exists. A non-empty id always replaces reference-based
                ' selection, and Guid.Empty clears it. Unlike SetSelectionInternal, this setter
                ' raises SelectionChanged on every accepted assignment. The id is not checked
                ' against the items: an unknown id leaves SelectedIndex at -1 and SelectedItem at
                ' Nothing.
                If value = _selectedId AndAlso (value <> Guid.Empty OrElse _selectedRef Is Nothing) Then Return
                _selectedId = value
                _selectedRef = Nothing
                EnsureSelectionVisible()
                MarkFrameCacheDirty()
                InvalidateVisual()
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>
        ''' The id takes priority over the reference, so the index follows the item when the list
        ''' changes. For example, selecting index 2 whose IconId is G stores G, and if G moves to
        ''' position 5 this returns 5.
        ''' </summary>
        Public Property SelectedIndex As Integer
            Get
                If _selectedId <> Guid.Empty Then Return FindIndexById(_selectedId)
                If _selectedRef Is Nothing Then Return -1
                Return _items.IndexOf(_selectedRef)
            End Get
            Set(value As Integer)
                ' An out-of-range index, including -1, clears the selection. SelectionChanged is
                ' raised only if something was actually selected before.
                If value < 0 OrElse value >= _items.Count Then
                    SetSelectionInternal(Guid.Empty, Nothing, raiseChanged:=True, invalidate:=True)
                    Return
                End If

                Dim it = _items(value)
                If it Is Nothing Then
                    SetSelectionInternal(Guid.Empty, Nothing, raiseChanged:=True, invalidate:=True)
                    Return
                End If

                ' Items with an id are selected by id. Items without one are selected by
                ' reference.
                If it.IconId <> Guid.Empty Then
                    SetSelectionInternal(it.IconId, Nothing, raiseChanged:=True, invalidate:=True)
                Else
                    SetSelectionInternal(Guid.Empty, it, raiseChanged:=True, invalidate:=True)
                End If
            End Set
        End Property

        ''' <summary>
        ''' When an id is selected but no item carries it, this returns Nothing even though
        ''' SelectedId is non-empty.
        ''' </summary>
        Public ReadOnly Property SelectedItem As DRAVOLIOTileItem
            Get
                If _selectedId <> Guid.Empty Then
                    Dim idx = FindIndexById(_selectedId)
                    If idx >= 0 AndAlso idx < _items.Count Then Return _items(idx)
                    Return Nothing
                End If
                Return _selectedRef
            End Get
        End Property

        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOTileBox
            SelectedIndex = index
            Return Me
        End Function

        Public Function WithSelectedId(id As Guid) As DRAVOLIOTileBox
            SelectedId = id
            Return Me
        End Function

        ''' <summary>
        ''' Goes through the SelectedIndex setter, so the event is raised only when a selection
        ''' existed.
        ''' </summary>
        Public Function ClearSelection() As DRAVOLIOTileBox
            SelectedIndex = -1
            Return Me
        End Function

        ' Centralized selection update. Raises SelectionChanged only when selection actually changes.
        Private Sub SetSelectionInternal(id As Guid, refItem As DRAVOLIOTileItem, Optional raiseChanged As Boolean = True, Optional invalidate As Boolean = True)
            Dim changed As Boolean = False

            If id <> _selectedId Then
                _selectedId = id
                changed = True
            End If

            If Not Object.ReferenceEquals(refItem, _selectedRef) Then
                _selectedRef = refItem
                changed = True
            End If

            If changed Then
                EnsureSelectionVisible()
                MarkFrameCacheDirty()
                If raiseChanged Then RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                If invalidate Then InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Id matching applies only to items that have an id, and reference matching only to items
        ''' that do not. An id-less item is never matched through _selectedId.
        ''' </summary>
        Private Function IsTileSelected(item As DRAVOLIOTileItem) As Boolean
            If item Is Nothing Then Return False
            If item.IconId <> Guid.Empty AndAlso _selectedId <> Guid.Empty Then
                Return item.IconId = _selectedId
            End If
            If item.IconId = Guid.Empty AndAlso _selectedRef IsNot Nothing Then
                Return Object.ReferenceEquals(item, _selectedRef)
            End If
            Return False
        End Function

        ''' <summary>
        ''' Linear scan that returns the first item with the id. Guid.Empty never matches.
        ''' </summary>
        Private Function FindIndexById(id As Guid) As Integer
            If id = Guid.Empty Then Return -1
            For i As Integer = 0 To _items.Count - 1
                Dim it = _items(i)
                If it IsNot Nothing AndAlso it.IconId = id Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Uses the last rendered column count and viewport height. A selection made before the
        ''' first render does not scroll. Nearest alignment asks for the smallest move that brings
        ''' the item into view.
        ''' </summary>
        Private Sub EnsureSelectionVisible()
            If _scroll Is Nothing OrElse _lastCols <= 0 OrElse _rowStepPx <= 0.0F Then Return

            Dim targetIndex As Integer = -1
            If _selectedId <> Guid.Empty Then
                targetIndex = FindIndexById(_selectedId)
            ElseIf _selectedRef IsNot Nothing Then
                targetIndex = _items.IndexOf(_selectedRef)
            End If

            If targetIndex < 0 Then Return

            Dim request As DRAVOLIOVirtualizationScrollRequest = _virtualization.CreateScrollToItemRequest(
                targetIndex,
                _lastCols,
                _scroll.Offset,
                Math.Max(0.0F, _scrollHost.Height),
                DRAVOLIOVirtualizationAlignment.Nearest)

            _scroll.ScrollToOffset(request.TargetOffsetPx)
        End Sub

        ' ==================== SIZE ====================
        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOTileBox
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        ''' <summary>
        ''' Converts position plus size into left, top, right and bottom: x 10, y 20, width 100,
        ''' height 50 gives the rectangle (10, 20, 110, 70).
        ''' </summary>
        Friend Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTileBox
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOTileBox
            Return SetBounds(bounds)
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTileBox
            Return SetBounds(x, y, width, height)
        End Function

        ' ==================== LAYOUT + HITTEST HELPERS ====================
        Private Function ComputeTileRect(index As Integer, offsetY As Single) As SKRect
            If index < 0 OrElse index >= _items.Count Then Return SKRect.Empty
            ' All three checks read layout fields, so the result stays empty until a render has
            ' stored a layout.
            If _lastCols <= 0 OrElse _rowStepPx <= 0.0F OrElse _lastTileSize <= 1.0F Then Return SKRect.Empty
            If _lastWork.IsEmpty Then Return SKRect.Empty

            Dim cols As Integer = Math.Max(1, _lastCols)
            Dim r As Integer = index \ cols
            Dim c As Integer = index Mod cols

            ' Tiles are placed from the stored work-area origin plus content padding.
            Dim left As Single = _workLeftPx + _contentLeftPadPx + c * (_lastFoot + _lastGapX)
            Dim top As Single = _workTopPx + _contentTopPadPx + (r * _rowStepPx) - offsetY

            Return New SKRect(left, top, left + _lastTileSize, top + _lastTileSize)

        End Function

        ''' <summary>
        ''' The coordinator proposes a candidate index. It is then checked against the tile's real
        ''' rectangle, so points in the gaps between tiles or in the shadow pad return -1.
        ''' </summary>
        Private Function HitTestIndex(ptPx As SKPoint) As Integer
            Dim n As Integer = _items.Count
            If n <= 0 Then Return -1
            If _lastWork.IsEmpty Then Return -1
            If _lastCols <= 0 OrElse _rowStepPx <= 0.0F Then Return -1

            Dim off As Single = If(_scroll Is Nothing, 0.0F, _scroll.Offset)
            ' Cleans up the offset the same way RenderCore does, so hit testing matches what was
            ' drawn.
            If Single.IsNaN(off) OrElse Single.IsInfinity(off) OrElse off < 0.0F Then off = 0.0F

            ' Points outside the work rect, including the scrollbar strip, never hit a tile.
            If Not _lastWork.Contains(ptPx.X, ptPx.Y) Then
                Return -1
            End If

            Dim candidate As Integer = _virtualization.ResolveGridHitIndex(
                ptPx, _lastWork,
                _workLeftPx + _contentLeftPadPx,
                _workTopPx + _contentTopPadPx,
                _lastFoot + _lastGapX, _rowStepPx, off, _lastCols, n)
            If candidate < 0 OrElse candidate >= n Then Return -1

            Dim rr As SKRect = ComputeTileRect(candidate, off)
            If rr.IsEmpty Then Return -1
            If Not rr.Contains(ptPx.X, ptPx.Y) Then Return -1
            Return candidate
        End Function

        ''' <summary>
        ''' Uses the last row step when it is valid and otherwise footprint plus gap, then enforces
        ''' at least 24 px per dpi unit. Before any render at dpi 2 the fallback is 86 + 12 = 98,
        ''' which is above the 48 minimum.
        ''' </summary>
        Private Function ComputeRowStepPx(ctx As JalriRexContext) As Single
            Dim dpi As Single = PixelSnap.SafeDpi(If(ctx Is Nothing, 1.0F, ctx.Dpi))

            Dim [step] As Single = _rowStepPx
            If [step] <= 0.0F OrElse Single.IsNaN([step]) OrElse Single.IsInfinity([step]) Then
                Dim foot As Single = Math.Max(1.0F, _lastFoot)
                Dim gy As Single = Math.Max(0.0F, _lastGapY)
                [step] = foot + gy
            End If

            Dim minStep As Single = 24.0F * dpi
            If [step] < minStep Then [step] = minStep
            Return [step]
        End Function

        ''' <summary>
        ''' Restores the defaults. Zeroing _rowStepPx turns off hit testing and scroll-to-selection
        ''' until the next render stores a layout.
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
            _lastVirtualizationPlan = Nothing
        End Sub

        ''' <summary>
        ''' Wraps like the collection revision and drops the plan so it is rebuilt for the new
        ''' geometry.
        ''' </summary>
        Private Sub MarkTileLayoutChanged()
            If _layoutRevision = Integer.MaxValue Then
                _layoutRevision = 0
            Else
                _layoutRevision += 1
            End If
            _lastVirtualizationPlan = Nothing
        End Sub

        ''' <summary>
        ''' Both layout queries go through MeasureIntrinsicSize using the control's own SizeIntent.
        ''' A Nothing context becomes an unbounded default context.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The desired size depends on the item count and the available space. The maximum is
        ''' unbounded in both directions. The two metric insets describe content padding and visual
        ''' overflow.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)

            Return DRAVOLIOSizeResolver.FromMeasured(
                DRAVOLIOIntrinsicControlSizeMetrics.ResolveTileBoxDesiredSize(_items.Count, safeContext.AvailableSize),
                DRAVOLIOIntrinsicControlSizeMetrics.ResolveTileBoxMinimumSize(),
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                safeContext,
                True,
                True,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTileBoxContentInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTileBoxVisualOverflowInset(),
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' The grid is computed in pixels, and the height is then turned back into logical units.
        ''' For example, a 400 by 300 viewport at dpi 1.5 is laid out in 600 by 450 px, and a
        ''' content height of 900 px is reported as 600. The width is always the viewport width.
        ''' </summary>
        Friend Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize Implements IMASScrollContentSizeContract.GetDesiredScrollContentSize
            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim safeViewport As SKSize = ResolveSafeViewportSize(safeContext, viewportSize)

            Dim layout As DRAVOLIOTileBoxLayoutPlan = DRAVOLIOTileBoxLayoutPlan.Create(
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    safeContext.IntegrationContext,
                    safeViewport,
                    SizeIntent,
                    DRAVOLIOTileBoxLayoutPlan.Thresholds))

            Dim dpi As Single = If(layout Is Nothing OrElse layout.Dpi <= 0.0F, 1.0F, layout.Dpi)
            Dim m As IconGridLayout_Size80_EqualSpace.Metrics = IconGridLayout_Size80_EqualSpace.Compute(
                New SKRect(0.0F, 0.0F, safeViewport.Width * dpi, safeViewport.Height * dpi),
                dpi, _items.Count, layout)

            ' When the grid reports no content height, an empty size is returned instead of a
            ' zero-height one.
            If m.ContentH <= 0.0F Then Return SKSize.Empty
            Return New SKSize(safeViewport.Width, m.ContentH / dpi)
        End Function

        ''' <summary>
        ''' Intrinsic viewport size based only on the item count and the available size.
        ''' </summary>
        Private Function ResolveIntrinsicViewportSize(context As DRAVOLIOSizeContext) As SKSize
            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveTileBoxDesiredSize(_items.Count, safeContext.AvailableSize)
        End Function

        ''' <summary>
        ''' Each dimension falls back in order: first the given viewport, then a finite positive
        ''' available size, then the tile token fallback in device-independent pixels.
        ''' </summary>
        Private Shared Function ResolveSafeViewportSize(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize
            Dim w As Single = viewportSize.Width
            Dim h As Single = viewportSize.Height
            If Single.IsNaN(w) OrElse Single.IsInfinity(w) OrElse w <= 0.0F Then w = If(context.AvailableSize.Width > 0.0F AndAlso Not Single.IsInfinity(context.AvailableSize.Width), context.AvailableSize.Width, Values.TileTokens.IntrinsicFallbackWidthDip)
            If Single.IsNaN(h) OrElse Single.IsInfinity(h) OrElse h <= 0.0F Then h = If(context.AvailableSize.Height > 0.0F AndAlso Not Single.IsInfinity(context.AvailableSize.Height), context.AvailableSize.Height, Values.TileTokens.IntrinsicFallbackHeightDip)
            Return New SKSize(w, h)
        End Function

        ''' <summary>
        ''' A Nothing context becomes unbounded space at default density, dpi 1, and no rendering
        ''' context.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, CType(Nothing, JalriRexContext))
            End If
            Return context.ToSizeContext()
        End Function

        ' ==================== RENDER ====================
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            RenderCore(canvas, ctx, pixelBounds)
        End Sub

        Private Sub RenderCore(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
            ' Fails before any drawing if either component contract cannot be consumed.
            _contract.AssertConsumable()
            _tileContract.AssertConsumable()

            ' Runs before layout so that a theme change replaces the adapter first. Its saved
            ' offset is then restored after this frame's Update.
            EnsureScroll(ctx)

            If _tilePainter Is Nothing Then _tilePainter = New DRAVOLIOTileVisualPainter(_primitives, _shadow)

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            Dim tileCount As Integer = _items.Count
            _lastLayoutPlan = DRAVOLIOTileBoxLayoutPlan.Create(ctx, pixelBounds, SizeIntent)

            Dim host As SKRect = pixelBounds
            ' The rail policy splits the host into the content rect and the strip kept for the
            ' scrollbar, based on dpi.
            Dim pad As ZenleNor.Scroll.ScrollRailPolicy.Metrics = ZenleNor.Scroll.ScrollRailPolicy.Build(host, dpi)
            Dim contentPx As SKRect = pad.ContentRect
            _lastHost = host
            _lastContent = contentPx

            ' With no items the layout cache is reset, and the scrollbar is updated with zero
            ' extent and still drawn.
            If tileCount <= 0 Then
                _hoverIndex = -1
                _pressedIndex = -1
                ResetLayoutCache()
                MarkFrameCacheDirty()
                If _scroll IsNot Nothing Then
                    _scrollHost = host
                    _scroll.Update(_scrollHost, dpi, 0.0F)
                    _scroll.Draw(canvas, False)
                End If
                Return
            End If

            Dim m As IconGridLayout_Size80_EqualSpace.Metrics = IconGridLayout_Size80_EqualSpace.Compute(
                contentPx, dpi, tileCount, _lastLayoutPlan)

            ' Work areas under 20 px in either direction draw only the scrollbar with zero extent.
            ' The previous layout fields are kept.
            If m.WorkRect.IsEmpty OrElse m.WorkRect.Width < 20.0F OrElse m.WorkRect.Height < 20.0F Then
                If _scroll IsNot Nothing Then
                    _scrollHost = host
                    _scroll.Update(_scrollHost, dpi, 0.0F)
                    _scroll.Draw(canvas, True)
                End If
                Return
            End If

            Dim cols As Integer = Math.Max(1, m.Cols)
            Dim nextRowStepPx As Single = Math.Max(1.0F, m.Footprint + m.GapY)
            ' A change in the work rect, the column count, or a row step that differs by 0.001 px
            ' or more counts as a new layout and bumps the layout revision.
            If _lastWork.IsEmpty OrElse Not _lastWork.Equals(m.WorkRect) OrElse
               _lastCols <> cols OrElse Math.Abs(_rowStepPx - nextRowStepPx) >= 0.001F Then
                MarkTileLayoutChanged()
            End If

            _lastWork = m.WorkRect
            _lastCols = cols
            _lastRows = Math.Max(1, m.Rows)
            _lastTileSize = m.TileSize
            _lastShadowPad = m.ShadowPad
            _lastFoot = m.Footprint
            _lastGapX = m.GapX
            _lastGapY = m.GapY
            _lastContentH = m.ContentH

            ' PIXEL-space padding derived consistently with layout
            _rowStepPx = nextRowStepPx
            ' Same pads ComputeTileRect and HitTestIndex add to the work origin. Negative metric
            ' values are clamped to 0.
            _contentTopPadPx = Math.Max(0.0F, m.GapY + m.ShadowPad)
            _contentLeftPadPx = Math.Max(0.0F, m.GapX + m.ShadowPad)

            ' Store work-area origin used by ComputeTileRect / HitTestIndex.
            _workTopPx = m.WorkRect.Top
            _workLeftPx = m.WorkRect.Left

            ' Clears hover and press indexes that point past the end of the current list.
            If _hoverIndex >= tileCount Then _hoverIndex = -1
            If _pressedIndex >= tileCount Then _pressedIndex = -1

            ' The scroll viewport spans the host width but only the work area's height.
            _scrollHost = New SKRect(host.Left, m.WorkRect.Top, host.Right, m.WorkRect.Bottom)

            Dim scrollOffset As Single = If(_scroll Is Nothing, 0.0F, _scroll.Offset)
            If Single.IsNaN(scrollOffset) OrElse Single.IsInfinity(scrollOffset) OrElse scrollOffset < 0.0F Then scrollOffset = 0.0F

            ' A first plan uses the offset from before Update, to get the total extent the scroll
            ' adapter needs. The plan is rebuilt below once the adapter has applied that extent
            ' and any pending offset.
            _lastVirtualizationPlan = _virtualization.PrepareGridPlan(
                ctx, tileCount, _lastCols, _rowStepPx, _scrollHost, scrollOffset,
                _itemCollectionRevision, _layoutRevision)
            ' If no plan is available, the grid's content height is used as the extent.
            Dim totalExtentPx As Single = If(_lastVirtualizationPlan Is Nothing, Math.Max(0.0F, m.ContentH), _lastVirtualizationPlan.TotalExtentPx)

            If _scroll IsNot Nothing Then
                ' Update receives the scroll extent from the virtualization plan.
                _scroll.Update(_scrollHost, dpi, totalExtentPx)
                ' Runs after Update so the restored offset works against the new extent.
                RestorePendingScrollOffset()
            End If

            scrollOffset = If(_scroll Is Nothing, 0.0F, _scroll.Offset)
            If Single.IsNaN(scrollOffset) OrElse Single.IsInfinity(scrollOffset) OrElse scrollOffset < 0.0F Then scrollOffset = 0.0F

            Dim viewportH As Single = _scrollHost.Height
            If viewportH < 0.0F OrElse Single.IsNaN(viewportH) OrElse Single.IsInfinity(viewportH) Then viewportH = 0.0F
            ' Keeps the offset inside the scrollable range. For example, extent 1000 and viewport
            ' 400 give a maximum of 600, so an offset of 700 is drawn as 600.
            Dim maxOffset As Single = Math.Max(0.0F, totalExtentPx - viewportH)
            If scrollOffset > maxOffset Then scrollOffset = maxOffset

            _lastVirtualizationPlan = _virtualization.PrepareGridPlan(
                ctx, tileCount, _lastCols, _rowStepPx, _scrollHost, scrollOffset,
                _itemCollectionRevision, _layoutRevision)

            ' The clip keeps partially visible rows inside the work area. The saved count lets the
            ' Finally block undo it even if a tile throws.
            Dim canvasClipSave As Integer = canvas.Save()
            Try
                canvas.ClipRect(m.WorkRect, SKClipOperation.Intersect, True)

                Dim plan As DRAVOLIOVirtualizationRealizationPlan = _lastVirtualizationPlan
                If plan Is Nothing Then
                    plan = _virtualization.PrepareGridPlan(
                        ctx, tileCount, _lastCols, _rowStepPx, _scrollHost, scrollOffset,
                        _itemCollectionRevision, _layoutRevision)
                End If

                ' Each request's Index is turned into a first and last item index using the column
                ' count. Ranges that come back empty or out of bounds are skipped.
                For Each requestItem As DRAVOLIOVirtualizationItemRequest In plan.Requests
                    Dim firstIdx As Integer = DRAVOLIOTileGridVirtualizationConsumerCoordinator.ResolveFirstItemIndexForRow(requestItem.Index, _lastCols)
                    Dim lastIdx As Integer = DRAVOLIOTileGridVirtualizationConsumerCoordinator.ResolveLastItemIndexForRow(requestItem.Index, _lastCols, tileCount)
                    If lastIdx < firstIdx Then Continue For

                    For idx As Integer = firstIdx To lastIdx
                        If idx < 0 OrElse idx >= tileCount Then Continue For

                        Dim tileRect As SKRect = ComputeTileRect(idx, scrollOffset)
                        If tileRect.IsEmpty Then Continue For
                        ' Rows lying fully above or below the work rect are skipped even if the
                        ' plan requested them.
                        If tileRect.Bottom < m.WorkRect.Top OrElse tileRect.Top > m.WorkRect.Bottom Then
                            Continue For
                        End If

                        Dim item As DRAVOLIOTileItem = _items(idx)
                        ' Draws from the item's stored snapshot, so painting never calls a
                        ' provider. A Nothing item is drawn with no bitmap.
                        Dim bmp As SKBitmap = If(item Is Nothing, DRAVOLIOTileBitmapRenderSnapshot.Empty, item.GetBitmapRenderSnapshot()).TryGetDrawableBitmap()
                        Dim selected As Boolean = IsTileSelected(item)
                        _tilePainter.DrawTile(canvas, ctx, _tileContract, tileRect, dpi, 0.0F,
                                              idx = _hoverIndex, idx = _pressedIndex, selected, bmp, Enabled)
                    Next
                Next
            Finally
                ' The clip is restored before the scrollbar is drawn, so the scrollbar can paint
                ' outside the work rect.
                canvas.RestoreToCount(canvasClipSave)
            End Try

            If _scroll IsNot Nothing Then
                _scroll.Draw(canvas, _isOverScrollbar)
            End If

        End Sub

        ''' <summary>
        ''' A cached frame can be reused only when every recorded input matches: bounds, dpi within
        ''' 0.001, item count, hover, press, selection, scrollbar hover, the offset to 0.01 px, and
        ''' the full theme fingerprint.
        ''' </summary>
        Private Function CanUseFrameCache(ctx As JalriRexContext, pixelBounds As SKRect, dpi As Single) As Boolean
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

            Dim themeRef = ctx.Theme
            Dim themeId As String = Nothing
            Dim themeVersion As Integer = Integer.MinValue
            Dim themeStamp As Integer = ctx.ThemeStamp
            If themeRef IsNot Nothing Then
                themeId = If(themeRef.Id, String.Empty)
                themeVersion = themeRef.Version
            End If

            If _cacheThemeRef Is Nothing AndAlso themeRef IsNot Nothing Then Return False
            If Not Object.ReferenceEquals(_cacheThemeRef, themeRef) Then Return False
            If Not String.Equals(_cacheThemeId, themeId, StringComparison.Ordinal) Then Return False
            If _cacheThemeVersion <> themeVersion Then Return False
            If _cacheThemeStamp <> themeStamp Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Draws a full RenderCore pass into a bitmap the size of the bounds, rounded up. The
        ''' translation puts the bounds' top-left at the bitmap origin. If anything fails, the cache
        ''' is dropped and stays dirty.
        ''' </summary>
        Private Sub RebuildFrameCache(ctx As JalriRexContext, pixelBounds As SKRect, dpi As Single)
            Dim cacheWidth As Integer = Math.Max(1, CInt(Math.Ceiling(pixelBounds.Width)))
            Dim cacheHeight As Integer = Math.Max(1, CInt(Math.Ceiling(pixelBounds.Height)))

            DisposeFrameCache()

            Try
                _cacheBitmap = New SKBitmap(cacheWidth, cacheHeight, SKColorType.Bgra8888, SKAlphaType.Premul)
                Using cacheCanvas As New SKCanvas(_cacheBitmap)
                    cacheCanvas.Clear(SKColors.Transparent)
                    cacheCanvas.Translate(-pixelBounds.Left, -pixelBounds.Top)
                    RenderCore(cacheCanvas, ctx, pixelBounds)
                End Using

                _cacheBoundsPx = pixelBounds
                _cacheDpi = dpi
                _cacheItemCount = _items.Count
                _cacheHoverIndex = _hoverIndex
                _cachePressedIndex = _pressedIndex
                _cacheSelectedIndex = SelectedIndex
                _cacheScrollOffset100 = GetScrollOffset100()
                _cacheIsOverScrollbar = _isOverScrollbar

                Dim themeRef = ctx.Theme
                _cacheThemeRef = themeRef
                _cacheThemeId = If(themeRef Is Nothing, Nothing, If(themeRef.Id, String.Empty))
                _cacheThemeVersion = If(themeRef Is Nothing, Integer.MinValue, themeRef.Version)
                _cacheThemeStamp = ctx.ThemeStamp
                _cacheDirty = False
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(RebuildFrameCache))
                DisposeFrameCache()
                _cacheDirty = True
            End Try
        End Sub

        ''' <summary>
        ''' Scales the offset to hundredths of a pixel and rounds to the nearest integer, so 12.346
        ''' becomes 1235. NaN and infinity count as 0.
        ''' </summary>
        Private Function GetScrollOffset100() As Integer
            Dim offset As Single = If(_scroll Is Nothing, 0.0F, _scroll.Offset)
            If Single.IsNaN(offset) OrElse Single.IsInfinity(offset) Then offset = 0.0F
            Return CInt(offset * 100.0F)
        End Function

        Private Sub MarkFrameCacheDirty()
            _cacheDirty = True
        End Sub

        ''' <summary>
        ''' Resets every recorded input to its sentinel, so CanUseFrameCache fails until a rebuild.
        ''' </summary>
        Private Sub DisposeFrameCache()
            If _cacheBitmap IsNot Nothing Then
                Try
                    _cacheBitmap.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(DisposeFrameCache))
                End Try
                _cacheBitmap = Nothing
            End If

            _cacheBoundsPx = SKRect.Empty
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

        ' ==================== INPUT ====================
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Try
                EnsureScroll(ctx)
                If _scroll Is Nothing Then
                    Return
                End If

                If Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right Then
                    _scroll.MouseMove(ptPx)
                    _isOverScrollbar = True

                    If _hoverIndex <> -1 Then
                        _hoverIndex = -1
                        SafeInvalidate()
                    End If
                    Return
                End If

                Dim consumed As Boolean = _scroll.MouseMove(ptPx)
                _isOverScrollbar = consumed
                If consumed Then
                    If _hoverIndex <> -1 Then
                        _hoverIndex = -1
                        SafeInvalidate()
                    End If
                    Return
                End If

                Dim hit As Integer = HitTestIndex(ptPx)
                If hit <> _hoverIndex Then
                    _hoverIndex = hit
                    SafeInvalidate()
                End If

            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(OnMouseMove))
            End Try
        End Sub

        ''' <summary>
        ''' Only the left button on an enabled control is handled. Returns True when the scrollbar
        ''' took the press or a tile was hit. A press on empty space still stores -1 and redraws.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.TileBox, "DRAVOLIOTileBox.OnMouseDown")
            Try
                If ctx Is Nothing Then Return False
                If Not Enabled Then Return False
                If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then Return False

                EnsureScroll(ctx)
                If _scroll Is Nothing Then Return False

                Dim onScrollbar As Boolean = (Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right)

                ' Row step is computed once and handed to the scroll adapter for scrollbar
                ' presses.
                Dim rowStep As Single = ComputeRowStepPx(ctx)

                If onScrollbar Then
                    If _scroll.MouseDown(ptPx, rowStep, 0.9F) Then
                        _pressedIndex = -1
                        _isOverScrollbar = True
                        SafeInvalidate()
                        Return True
                    End If

                    ' A press in the scrollbar strip that the adapter declined still clears the
                    ' tile press and marks the pointer as over the scrollbar. It returns False so
                    ' the press is not counted as consumed.
                    _pressedIndex = -1
                    _isOverScrollbar = True
                    SafeInvalidate()
                    Return False
                Else
                    _isOverScrollbar = False
                    Dim hit As Integer = HitTestIndex(ptPx)
                    _pressedIndex = hit
                    SafeInvalidate()
                    Return (hit >= 0 AndAlso hit < _items.Count)
                End If

            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(OnMouseDown))
                _pressedIndex = -1
                _isOverScrollbar = False
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The scroll adapter gets the release first. After that, a click needs press and release
        ''' on the same tile. Clicking the selected tile clears the selection, and clicking any
        ''' other tile selects it. SelectionChanged is raised before ItemClicked.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.TileBox, "DRAVOLIOTileBox.OnMouseUp")
            Try
                If ctx Is Nothing Then Return False
                If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then Return False
                If _scroll Is Nothing Then Return False

                If _scroll.MouseUp() Then
                    Return True
                End If

                Dim pressed As Integer = _pressedIndex
                _pressedIndex = -1

                ' If no tile was pressed, nothing is redrawn and False is returned.
                If pressed >= 0 Then
                    Dim hit As Integer = HitTestIndex(ptPx)
                    If hit = pressed AndAlso hit < _items.Count Then
                        Dim clickedItem As DRAVOLIOTileItem = _items(hit)
                        If clickedItem Is Nothing Then
                            SetSelectionInternal(Guid.Empty, Nothing, raiseChanged:=True, invalidate:=True)
                            Return True
                        End If

                        Dim wasSelected As Boolean = False
                        If clickedItem.IconId <> Guid.Empty Then
                            ' Uses the same id-or-reference rule as IsTileSelected, so a click
                            ' toggles exactly what is drawn as selected.
                            wasSelected = (_selectedId <> Guid.Empty AndAlso clickedItem.IconId = _selectedId)
                        Else
                            wasSelected = (_selectedRef IsNot Nothing AndAlso Object.ReferenceEquals(clickedItem, _selectedRef))
                        End If

                        If wasSelected Then
                            SetSelectionInternal(Guid.Empty, Nothing, raiseChanged:=True, invalidate:=True)
                        ElseIf clickedItem.IconId <> Guid.Empty Then
                            SetSelectionInternal(clickedItem.IconId, Nothing, raiseChanged:=True, invalidate:=True)
                        Else
                            SetSelectionInternal(Guid.Empty, clickedItem, raiseChanged:=True, invalidate:=True)
                        End If

                        RaiseEvent ItemClicked(Me, New DRAVOLIOTileClickedEventArgs(pressed))
                        Return True
                    End If
                    ' Released away from the pressed tile: there is no click, and the pressed look
                    ' is cleared.
                    SafeInvalidate()
                End If

                Return False

            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(OnMouseUp))
                _pressedIndex = -1
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Claims wheel input anywhere on the control while it is enabled and a scroll adapter
        ''' exists. The point is not checked.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing OrElse Not Enabled Then Return False
            EnsureScroll(ctx)
            Return _scroll IsNot Nothing
        End Function

        ''' <summary>
        ''' Also lets the adapter decide whether this delta would actually scroll at the current row
        ''' step.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            If Not WantsPointerWheel(ctx, ptPx) Then Return False
            EnsureScroll(ctx)
            If _scroll Is Nothing Then Return False
            Dim rowStep As Single = ComputeRowStepPx(ctx)
            Return _scroll.CanMouseWheel(delta, rowStep)
        End Function


        Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.TileBox, "DRAVOLIOTileBox.OnMouseWheel")
            Try
                EnsureScroll(ctx)
                If _scroll Is Nothing Then Return

                Dim rowStep As Single = ComputeRowStepPx(ctx)

                ' Redraws only when the adapter reports that the wheel moved the view.
                If _scroll.MouseWheel(delta, rowStep) Then
                    SafeInvalidate()
                End If

            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(OnMouseWheel))
            End Try
        End Sub

        ''' <summary>
        ''' Tile state is cleared only if some was set. Once an adapter exists, every leave notifies
        ''' it and redraws.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            Try
                Dim hadState As Boolean = False

                If _hoverIndex <> -1 OrElse _pressedIndex <> -1 Then
                    _hoverIndex = -1
                    _pressedIndex = -1
                    hadState = True
                End If

                If _scroll IsNot Nothing Then
                    _scroll.MouseLeave()
                    hadState = True
                End If

                If hadState Then
                    MarkFrameCacheDirty()
                    InvalidateVisual()
                End If

            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(OnMouseLeave))
            End Try
        End Sub

        ''' <summary>
        ''' Unlike leave, cancel always resets hover, press and scrollbar hover, and redraws.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            Try
                _pressedIndex = -1
                _hoverIndex = -1
                _isOverScrollbar = False
                _scroll?.CancelInteraction()

                MarkFrameCacheDirty()
                InvalidateVisual()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(OnMouseCancel))
            End Try
        End Sub

        ''' <summary>
        ''' Losing host focus is handled exactly like a pointer cancel.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            OnMouseCancel(ctx)
        End Sub

        ''' <summary>
        ''' The pending value is cleared before it is applied, so a failed restore is not retried on
        ''' later frames. The offset is restored by asking the adapter to show a 1 px range starting
        ''' there.
        ''' </summary>
        Private Sub RestorePendingScrollOffset()
            If _scroll Is Nothing Then Return
            If Single.IsNaN(_pendingScrollOffset) OrElse Single.IsInfinity(_pendingScrollOffset) Then Return

            Dim requestedOffset As Single = Math.Max(0.0F, _pendingScrollOffset)
            _pendingScrollOffset = Single.NaN

            Try
                _scroll.EnsureVisible(requestedOffset, requestedOffset + 1.0F)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(RestorePendingScrollOffset))
            End Try
        End Sub

        ''' <summary>
        ''' Compares the current theme's reference, id, version and stamp with those the adapter was
        ''' built with. If they match, it only pushes the context into the adapter. Otherwise it
        ''' saves the offset, disposes the old adapter, and creates a new one wired to
        ''' SafeInvalidate.
        ''' </summary>
        Private Sub EnsureScroll(ctx As JalriRexContext)
            If ctx Is Nothing Then Return

            Dim themeRef = ctx.Theme
            Dim themeId As String = Nothing
            Dim themeVersion As Integer = Integer.MinValue
            Dim themeStamp As Integer = ctx.ThemeStamp
            If themeRef IsNot Nothing Then
                themeId = If(themeRef.Id, String.Empty)
                themeVersion = themeRef.Version
            End If

            Dim themeChanged As Boolean = _scroll Is Nothing OrElse
                (_scrollThemeRef Is Nothing AndAlso themeRef IsNot Nothing) OrElse
                (Not Object.ReferenceEquals(_scrollThemeRef, themeRef)) OrElse
                (Not String.Equals(_scrollThemeId, themeId, StringComparison.Ordinal)) OrElse
                (_scrollThemeVersion <> themeVersion) OrElse
                (_scrollThemeStamp <> themeStamp)

            If Not themeChanged Then
                If _scroll IsNot Nothing Then
                    _scroll.UpdateThemeContext(ctx)
                End If
                Return
            End If

            If _scroll IsNot Nothing Then
                Try
                    ' If reading the offset throws, the pending offset stays NaN and the new
                    ' adapter starts from its own initial offset.
                    _pendingScrollOffset = _scroll.Offset
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(EnsureScroll))
                    _pendingScrollOffset = Single.NaN
                End Try

                Try
                    _scroll.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(EnsureScroll))
                End Try
                _scroll = Nothing
            End If

            _scroll = ScrollFactory.Create(ctx, AddressOf SafeInvalidate, 10.0F, 36.0F)
            _scrollThemeRef = themeRef
            _scrollThemeId = themeId
            _scrollThemeVersion = themeVersion
            _scrollThemeStamp = themeStamp
            ' A new adapter makes any cached frame out of date.
            MarkFrameCacheDirty()
        End Sub

    End Class

End Namespace
