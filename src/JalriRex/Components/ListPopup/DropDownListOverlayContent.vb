' Draws a drop-down list popup inside an overlay and turns pointer input into hover, scrolling and
' item choice. Render draws the shadow and frame in overlay coordinates. It then moves the canvas
' to the popup's top-left corner and clips to the rounded interior. After that it rebuilds the
' layout metrics, copies the rows, items and track rectangles into fields, gives the scroll
' adapter its viewport and content height, and draws the visible rows and the scrollbar. Input
' handlers turn points into local coordinates using the bounds saved by the last Render, so they
' work only after one render with a usable size. Each handler checks the scrollbar before the
' rows.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports System
Imports System.Windows.Forms

Imports JalriRex.Architecture
Imports JalriRex.Controls.Interfaces
Imports JalriRex.General
Imports JalriRex.Overlay
Imports JalriRex.Rendering
Imports JalriRex.Scroll
Imports JalriRex.SkiaScroll
Imports JalriRex.Theming

Namespace JalriRex.Components.ListPopup

    ''' <summary>
    ''' The input-policy properties declare a popup that takes pointer and keyboard input, does not
    ''' block input behind it, and closes on an outside press and swallows it; pointer capture
    ''' outside is requested only while the scrollbar is being dragged.
    ''' </summary>
    Friend NotInheritable Class DropDownListOverlayContent
        Implements OverlayContent
        Implements IDisposable
        Implements IOverlayInputPolicy

        ' =========================================================
        ' DropDownListOverlayContent
        ' -------------------------------------------------
        ' Overlay popup pour afficher et sélectionner un item d'une liste.
        '
        ' Architecture DRAVOLIO :
        ' - ListPopupLayout      : construit les metrics métier
        '                          (ItemsArea / ScrollTrack / Header)
        ' - ListRenderEngine     : rend les items visibles
        ' - SkiaScrollAdapter    : interprète le scroll pour la liste
        ' - ListRowPainter       : couleurs / ring / fill item
        '
        ' Principes :
        ' - hitbox via metrics explicites de layout
        ' - scroll via adapter métier
        ' - aucun WinForms dans le layout / painter / engine / adapter
        '
        ' Règle :
        ' une interaction souris sur la barre de scroll est traitée comme
        ' une interaction DRAVOLIO native, et non comme un MouseWheel.

        ' =====================================================================
        ' Types
        ' =====================================================================

        Public Delegate Function MetricsBuilder(
            contract As DRAVOLIOResolvedComponentContract,
            surfaceW As Integer,
            surfaceH As Integer,
            dpi As Single,
            totalItems As Integer
        ) As ListPopupLayout.Metrics

        ' =====================================================================
        ' Dependencies
        ' =====================================================================

        Private ReadOnly _contract As DRAVOLIOResolvedComponentContract

        ''' <summary>
        ''' Held by reference, so ItemCount and GetItemTextSafe read the current count and entries
        ''' at each render or input call.
        ''' </summary>
        Private ReadOnly _items As IList(Of String)
        ''' <summary>
        ''' Receives the index and the text of the clicked row, with null entries passed as an empty
        ''' string; exceptions it throws are swallowed.
        ''' </summary>
        Private ReadOnly _onChoose As Action(Of Integer, String)
        ''' <summary>
        ''' Invoked from OnOpen; the matching _onClosed is invoked from Dispose, not from OnClose.
        ''' </summary>
        Private ReadOnly _onOpened As Action
        Private ReadOnly _onClosed As Action

        ''' <summary>
        ''' Called once per Render with the popup's size rounded to whole pixels; its result drives
        ''' drawing and every later hit test.
        ''' </summary>
        Private ReadOnly _layoutBuilder As MetricsBuilder

        Private ReadOnly _rowPainter As ListRowPainter
        Private ReadOnly _frameSurface As DRAVOLIOFrameSurfacePainter
        Private ReadOnly _ctx As ThemeContext

        ''' <summary>
        ''' Holds the scroll position; row drawing, hit-testing, wheel and scrollbar drag all go
        ''' through this one adapter.
        ''' </summary>
        Private ReadOnly _scroll As SkiaScrollAdapter
        Private ReadOnly _shadowPainter As SurfaceShadowPainter = New SurfaceShadowPainter()

        ' =====================================================================
        ' State
        ' =====================================================================

        Private _isOverScrollbar As Boolean
        ''' <summary>
        ''' -1 means no hovered row; reset whenever the pointer is over the scrollbar, outside the
        ''' items area, or leaves the popup.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        ''' <summary>
        ''' Not range-checked; passed as given to the row renderer until an item click replaces it.
        ''' </summary>
        Private _selectedIndex As Integer

        ''' <summary>
        ''' Overlay-space bounds of the last usable render; input is ignored while its width or
        ''' height is at most 1 px, which includes the zero rectangle before the first render.
        ''' </summary>
        Private _lastBounds As SKRect
        ''' <summary>
        ''' Read by the input handlers for RowH, so wheel and hit-test row heights match the last
        ''' drawn frame.
        ''' </summary>
        Private _metrics As ListPopupLayout.Metrics

        ''' <summary>
        ''' Local-space rectangle given to the scroll adapter as its viewport; together with the
        ''' next two fields it is emptied when the list has no items.
        ''' </summary>
        Private _rowsHost As SKRect = SKRect.Empty
        Private _itemsArea As SKRect = SKRect.Empty
        Private _scrollTrack As SKRect = SKRect.Empty

        Private _disposed As Boolean
        ''' <summary>
        ''' True from a scrollbar press the adapter accepted until the next left-button release, a
        ''' scrollbar-missing press, CancelInteraction or Dispose.
        ''' </summary>
        Private _scrollDragging As Boolean

        ' =====================================================================
        ' Init
        ' =====================================================================

        Public Sub New(items As IList(Of String),
                       selectedIndex As Integer,
                       onChoose As Action(Of Integer, String),
                       onOpened As Action,
                       onClosed As Action,
                       layoutBuilder As MetricsBuilder,
                       ctx As ThemeContext)

            ' The callbacks may be null, because each is invoked with ?.; only the items, builder
            ' and theme context are required.
            If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
            If layoutBuilder Is Nothing Then Throw New ArgumentNullException(NameOf(layoutBuilder))
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))

            _items = items
            _selectedIndex = selectedIndex

            _onChoose = onChoose
            _onOpened = onOpened
            _onClosed = onClosed

            _layoutBuilder = layoutBuilder
            _ctx = ctx

            _rowPainter = New ListRowPainter(_ctx.Typography)
            _frameSurface = New DRAVOLIOFrameSurfacePainter()
            _scroll = ScrollFactory.Create(ctx, Nothing)

            ' Resolved once per instance and reused for layout, corner radius, shadow and row
            ' rendering.
            _contract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DropDownListOverlayContent))
        End Sub

        ' =====================================================================
        ' Overlay policy
        ' =====================================================================

        Public ReadOnly Property Kind As OverlayKind Implements IOverlayInputPolicy.Kind
            Get
                Return OverlayKind.Popup
            End Get
        End Property

        ''' <summary>
        ''' Input behind the popup stays enabled, while an outside press both closes the popup and
        ''' is swallowed.
        ''' </summary>
        Public ReadOnly Property BlocksInputBehind As Boolean Implements IOverlayInputPolicy.BlocksInputBehind
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IOverlayInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IOverlayInputPolicy.AcceptsKeyboardInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IOverlayInputPolicy.CloseOnOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IOverlayInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Resynchronise le scrollbar en temps réél via mouseMove activé par un event de Capture
        ''' </summary>
        Public ReadOnly Property WantsPointerCaptureOutside As Boolean Implements IOverlayInputPolicy.WantsPointerCaptureOutside
            Get
                ' Read live, so the host requests outside capture only while a thumb drag is
                ' active; MouseMove keeps feeding the adapter during that drag.
                Return _scrollDragging
            End Get
        End Property

        Public ReadOnly Property RequiresPreciseHitTest As Boolean Implements IOverlayInputPolicy.RequiresPreciseHitTest
            Get
                Return False
            End Get
        End Property

        ' =====================================================================
        ' Lifecycle
        ' =====================================================================

        Public Sub OnOpen() Implements OverlayContent.OnOpen
            ' A throwing open callback is ignored so that opening still completes.
            Try : _onOpened?.Invoke() : Catch ex As Exception : End Try
        End Sub

        ''' <summary>
        ''' Nothing to do here; resource release and the close callback happen in Dispose.
        ''' </summary>
        Public Sub OnClose() Implements OverlayContent.OnClose
        End Sub

        ' =====================================================================
        ' Render
        ' =====================================================================

        Public Sub Render(canvas As SKCanvas, bounds As SKRect, dpi As Single) Implements OverlayContent.Render
            If _disposed Then Exit Sub
            If canvas Is Nothing Then Exit Sub
            ' Drawing is skipped at 1 px or less and _lastBounds keeps its previous value, so
            ' input keeps using the last usable bounds.
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)
            ' Stored before the empty-list check so coordinate conversion still follows the popup
            ' when the list is empty.
            _lastBounds = bounds

            Dim totalItems As Integer = ItemCount()
            If totalItems <= 0 Then
                ' Emptying the rectangles stops rows or the track from an earlier frame from
                ' getting hits.
                ClearRuntimeRects()
                Exit Sub
            End If

            Dim theme As IAppTheme = _ctx.Theme
            ' Without a frame-surface theme the frame is not drawn and the rectangles from the
            ' previous frame stay in place.
            If theme Is Nothing OrElse theme.FrameSurface Is Nothing Then Exit Sub

            Dim surfaceTheme As IFrameSurfaceTheme = theme.FrameSurface

            ' Prépare la géométrie
            PrepareLayout(bounds, dpi, totalItems)

            Dim ringL As Single = -1.0F
            Dim ringT As Single = -1.0F
            Dim ringR As Single = -1.0F
            Dim ringB As Single = -1.0F

            ' Same ring arguments as ApplyInteriorClip, so the outer surface and the interior clip
            ' share one ring geometry.
            Dim ringMetrics As SurfaceRing.Metrics = SurfaceRing.GetMetrics(dpi, ringL, ringT, ringR, ringB)
            Dim baseRectPx As SKRect = SurfaceRing.SnapBaseRect(bounds, ringMetrics)
            ' The base rect is snapped in overlay coordinates and the surface is drawn before the
            ' translate and clip, so the shadow outside the frame is not cut off.
            If baseRectPx.Width <= 1.0F OrElse baseRectPx.Height <= 1.0F Then Exit Sub

            Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, baseRectPx, dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)

            ' Dessine la surface de l'overlay
            DrawOverlaySurface(canvas, baseRectPx, radiusPx, dpi, surfaceTheme)

            ' Enregistre le canvas
            Dim save As Integer = canvas.Save()

            ' Applique la transformation
            canvas.Translate(bounds.Left, bounds.Top)

            ' Clip à l'interieur du canvas
            ApplyInteriorClip(canvas, bounds.Width, bounds.Height, radiusPx, dpi)

            ' assigne la hitbox
            AssignRuntimeRects()
            ' Met a jour la zone du scroll
            UpdateScrollHost(dpi, totalItems)

            ' Rend le scroll avec les items contenu
            RenderScrollableListContent(canvas, dpi, totalItems)

            ' Restaure le canvas
            canvas.RestoreToCount(save)
        End Sub

        ''' <summary>
        ''' CInt rounds to the nearest even integer, so a width of 200.5 becomes 200 and 201.5
        ''' becomes 202. This must run before AssignRuntimeRects and UpdateScrollHost, which read
        ''' the new metrics.
        ''' </summary>
        Private Sub PrepareLayout(bounds As SKRect, dpi As Single, totalItems As Integer)
            _metrics = _layoutBuilder(
                _contract,
                CInt(bounds.Width),
                CInt(bounds.Height),
                dpi,
                totalItems
            )
        End Sub

        Private Sub DrawOverlaySurface(canvas As SKCanvas,
                                       baseRectPx As SKRect,
                                       radiusPx As Single,
                                       dpi As Single,
                                       surfaceTheme As IFrameSurfaceTheme)
            ' The shadow is painted first and the frame surface over it.
            _shadowPainter.DrawLayeredShadow(
                canvas,
                baseRectPx,
                _contract,
                dpi,
                surfaceTheme.ShadowBase,
                DRAVOLIOShadowResolver.ResolveLayered(_contract)
            )
            _frameSurface.Draw(
                canvas,
                baseRectPx,
                radiusPx,
                dpi,
                surfaceTheme,
                FrameSurfaceStrength.Level5,
                FrameSurfaceStrength.Level5
            )
        End Sub

        Private Sub ApplyInteriorClip(canvas As SKCanvas,
                                      localWidth As Single,
                                      localHeight As Single,
                                      radiusPx As Single,
                                      dpi As Single)

            ' The canvas is already translated, so the ring is measured again from a rectangle
            ' with its origin at (0,0).
            Dim ringMetrics As SurfaceRing.Metrics = SurfaceRing.GetMetrics(dpi, -1, -1, -1, -1)
            Dim localBase As SKRect = SurfaceRing.SnapBaseRect(New SKRect(0, 0, localWidth, localHeight), ringMetrics)

            ' The inset is at least 1 px, so a ring inset of 0.5 still shrinks the clip by 1 px on
            ' each side.
            Dim clipInsetPx As Single = Math.Max(1.0F, ringMetrics.RingPathInsetPx)
            Dim clipRect As SKRect = localBase
            ' A negative Inflate shrinks every edge: 0..200 with an inset of 1 becomes 1..199.
            clipRect.Inflate(-clipInsetPx, -clipInsetPx)
            clipRect = SurfaceRing.SnapBaseRect(clipRect, ringMetrics)

            ' The corner radius is reduced to match the inset, so the clip's curve stays inside
            ' the frame's rounded corners.
            Dim clipRadiusPx As Single = CornerRadii.ResolveInsetRadiusPx(radiusPx, clipInsetPx)
            ' If the interior is 2 px or smaller, no clip is applied and content may draw to the
            ' popup's full bounds.
            If clipRect.Width <= 2.0F OrElse clipRect.Height <= 2.0F Then Exit Sub

            Using clipPath As New SKPath()
                clipPath.AddRoundRect(clipRect, clipRadiusPx, clipRadiusPx)
                canvas.ClipPath(clipPath, SKClipOperation.Intersect, True)
            End Using
        End Sub

        ''' <summary>
        ''' The layout rectangles are copied to fields so that input handlers between frames
        ''' hit-test the geometry that was last drawn.
        ''' </summary>
        Private Sub AssignRuntimeRects()
            _rowsHost = _metrics.RowsArea
            _itemsArea = _metrics.ItemsArea
            _scrollTrack = _metrics.ScrollTrack
        End Sub

        Private Sub UpdateScrollHost(dpi As Single,
                                     totalItems As Integer)
            ' Met a jour le viewport commun DRAVOLIO.
            Dim rowHSafe As Single = Math.Max(1.0F, _metrics.RowH)
            ' Content height is row height times item count, so a RowH of 28 with 10 items gives
            ' 280. RowH is floored at 1 px.
            Dim contentH As Single = Math.Max(0.0F, rowHSafe * Math.Max(0, totalItems))

            ' Runs before RenderRows, which receives the same adapter, so rows are laid out
            ' against this frame's viewport and content height.
            _scroll.Update(
                _rowsHost,
                dpi,
                contentH
            )
        End Sub

        Private Sub RenderScrollableListContent(canvas As SKCanvas,
                                                dpi As Single,
                                                totalItems As Integer)
            ' Rend les items visibles et dessine la scrollbar.
            Dim rowHSafe As Single = Math.Max(1.0F, _metrics.RowH)
            ' The adapter supplies the scroll position. Row text comes from GetItemTextSafe, so
            ' missing or null entries draw as empty.
            ListRenderEngine.RenderRows(
                _contract,
                canvas,
                _ctx,
                ItemCount(),
                AddressOf GetItemTextSafe,
                _itemsArea,
                _rowPainter,
                _scroll,
                dpi,
                rowHSafe,
                _hoverIndex,
                _selectedIndex,
                -1
            )

            ' The scrollbar is drawn only when the layout produced a track; _isOverScrollbar is
            ' passed so that hover can change how it looks.
            If Not _scrollTrack.IsEmpty Then
                _scroll.Draw(canvas, _isOverScrollbar)
            End If
        End Sub

        ''' <summary>
        ''' Returns True when the move belongs to the scrollbar. During a drag, every move is
        ''' forwarded even outside the hit rect, which together with outside capture keeps the thumb
        ''' following the pointer.
        ''' </summary>
        Private Function HandleScrollbarMove(localPt As SKPoint) As Boolean
            Dim sbHit As SKRect = GetScrollbarHitRect()

            If _scrollDragging Then
                _isOverScrollbar = True
                _hoverIndex = -1
                Try : _scroll.MouseMove(localPt) : Catch : End Try
                Return True
            End If

            If Not sbHit.IsEmpty AndAlso sbHit.Contains(localPt.X, localPt.Y) Then
                _isOverScrollbar = True
                _hoverIndex = -1
                Try : _scroll.MouseMove(localPt) : Catch : End Try
                Return True
            End If

            ' Leaving the bar clears the flag and returns False, so MouseMove goes on to row
            ' hover.
            If _isOverScrollbar Then
                _isOverScrollbar = False
            End If

            Return False
        End Function

        Private Function HandleScrollbarMouseDown(localPt As SKPoint) As Boolean
            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)

            Dim thumbPct As Single = 0.9F

            Dim sbHit As SKRect = GetScrollbarHitRect()

            If Not sbHit.IsEmpty AndAlso sbHit.Contains(localPt.X, localPt.Y) Then
                _isOverScrollbar = True
                _hoverIndex = -1

                Try
                    ' A drag starts only if the adapter accepts the press; an exception counts as
                    ' no drag.
                    _scrollDragging = _scroll.MouseDown(localPt, rowH, thumbPct)
                Catch
                    _scrollDragging = False
                End Try

                ' Any press inside the hit rect is treated as consumed, even if no drag starts, so
                ' it never selects the row underneath.
                Return True
            End If

            ' A press outside the bar ends any drag state left over from before.
            _scrollDragging = False
            _isOverScrollbar = False
            Return False
        End Function

        Private Function HandleItemMouseDown(localPt As SKPoint) As Boolean
            If _itemsArea.IsEmpty OrElse Not _itemsArea.Contains(localPt.X, localPt.Y) Then
                Return False
            End If

            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            ' The adapter maps the local point to a row from the row height and count; the result
            ' is range-checked again below.
            Dim idx As Integer = _scroll.HitTestIndex(localPt, rowH, ItemCount())

            If idx < 0 OrElse idx >= ItemCount() Then
                Return False
            End If

            ' The selection is set before the callback, so the next render highlights it even if
            ' the callback throws.
            _selectedIndex = idx
            _hoverIndex = -1

            Dim txt As String = GetItemTextSafe(_selectedIndex)

            ' The press counts as handled even when the callback throws.
            Try : _onChoose?.Invoke(_selectedIndex, txt) : Catch ex As Exception : End Try
            Return True
        End Function

        Private Sub UpdateHoverIndex(localPt As SKPoint)
            If _itemsArea.IsEmpty OrElse Not _itemsArea.Contains(localPt.X, localPt.Y) Then
                _hoverIndex = -1
                Exit Sub
            End If

            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            _hoverIndex = _scroll.HitTestIndex(localPt, rowH, ItemCount())
        End Sub

        Private Function ItemCount() As Integer
            If _items IsNot Nothing Then Return _items.Count
            Return 0
        End Function

        ''' <summary>
        ''' Returns an empty string for a null list, an out-of-range index or a null entry.
        ''' </summary>
        Private Function GetItemTextSafe(index As Integer) As String
            If _items Is Nothing Then Return ""
            If index < 0 OrElse index >= _items.Count Then Return ""
            Return If(_items(index), "")
        End Function

        ''' <summary>
        ''' With bounds Left 100 and Top 50, the point (130,70) becomes (30,20).
        ''' </summary>
        Private Function ToLocalPoint(pt As SKPoint) As SKPoint
            Return New SKPoint(pt.X - _lastBounds.Left, pt.Y - _lastBounds.Top)
        End Function

        Private Function GetScrollbarHitRect() As SKRect
            If _scrollTrack.IsEmpty Then Return SKRect.Empty
            Dim r As SKRect = _scrollTrack
            ' Widens the hit area by 4 px on each side only: a track from 192 to 200 becomes 188
            ' to 204, with the height unchanged.
            r.Inflate(4.0F, 0.0F)
            Return r
        End Function

        Private Sub ClearRuntimeRects()
            _rowsHost = SKRect.Empty
            _itemsArea = SKRect.Empty
            _scrollTrack = SKRect.Empty
        End Sub

        ' =====================================================================
        ' Input
        ' =====================================================================

        Public Sub MouseMove(pt As SKPoint) Implements OverlayContent.MouseMove
            If _disposed Then Exit Sub
            If _lastBounds.Width <= 1.0F OrElse _lastBounds.Height <= 1.0F Then Exit Sub

            Dim local As SKPoint = ToLocalPoint(pt)

            ' While the bar owns the move, the hover index stays at -1 and row hover is skipped.
            If HandleScrollbarMove(local) Then Exit Sub

            _isOverScrollbar = False
            ' Moves away from the bar are still forwarded, so the adapter sees every pointer move
            ' and not only those over the bar.
            Try : _scroll.MouseMove(local) : Catch : End Try

            UpdateHoverIndex(local)
        End Sub

        Public Function MouseDown(pt As SKPoint, button As MouseButtons) As Boolean Implements OverlayContent.MouseDown
            If _disposed Then Return False
            ' Checks run in order: disposed, empty list, no usable bounds, then non-left button.
            If ItemCount() <= 0 Then Return False
            If _lastBounds.Width <= 1.0F OrElse _lastBounds.Height <= 1.0F Then Return False
            If button <> MouseButtons.Left Then Return False

            Dim local As SKPoint = ToLocalPoint(pt)

            ' A scrollbar press returns False while a row choice returns True, so True reports
            ' only a selection.
            If HandleScrollbarMouseDown(local) Then Return False
            If HandleItemMouseDown(local) Then Return True
            Return False
        End Function

        Public Sub MouseUp(pt As SKPoint, button As MouseButtons) Implements OverlayContent.MouseUp
            If _disposed Then Exit Sub
            If button <> MouseButtons.Left Then Exit Sub

            ' Any left release ends the drag, wherever the pointer is, because the position is not
            ' checked.
            _scrollDragging = False
            Try : _scroll.MouseUp() : Catch : End Try
        End Sub

        Public Sub MouseLeave() Implements OverlayContent.MouseLeave
            If _disposed Then Exit Sub
            _hoverIndex = -1

            ' During a drag, leaving the popup keeps the scrollbar state so the captured moves can
            ' continue the drag.
            If _scrollDragging Then Exit Sub

            _isOverScrollbar = False
            Try : _scroll.MouseLeave() : Catch : End Try
        End Sub

        ''' <summary>
        ''' Clears hover, scrollbar and drag state here and in the adapter.
        ''' </summary>
        Public Sub CancelInteraction() Implements OverlayContent.CancelInteraction
            If _disposed Then Exit Sub
            _hoverIndex = -1
            _isOverScrollbar = False
            _scrollDragging = False
            Try : _scroll.CancelInteraction() : Catch : End Try
        End Sub

        Public Sub MouseWheel(delta As Integer) Implements OverlayContent.MouseWheel
            If _disposed Then Exit Sub
            If ItemCount() <= 0 Then Exit Sub

            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            ' The pointer position is not checked, so the wheel scrolls the list whenever it
            ' reaches this handler.
            _scroll.MouseWheel(delta, rowH)
        End Sub

        ' =====================================================================
        ' Dispose
        ' =====================================================================

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated calls do nothing, so the close callback and disposal run only once.
            If _disposed Then Exit Sub
            _disposed = True

            _hoverIndex = -1
            _isOverScrollbar = False
            _scrollDragging = False

            ' Each release has its own guard, so one failure does not skip the others or the close
            ' callback.
            Try : _scroll.Dispose() : Catch ex As Exception : End Try
            Try : _rowPainter.Dispose() : Catch ex As Exception : End Try
            Try : _frameSurface.Dispose() : Catch ex As Exception : End Try
            Try : _shadowPainter.Dispose() : Catch ex As Exception : End Try

            ' Runs after the resources are released, on the first Dispose only.
            Try : _onClosed?.Invoke() : Catch ex As Exception : End Try
        End Sub
    End Class
End Namespace
