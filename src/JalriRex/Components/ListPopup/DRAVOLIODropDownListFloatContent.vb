' Shows a list of strings as a drop-down popup inside a float session and reports which row the
' user clicks. Painting uses SkiaSharp and goes through a scroll adapter. The host attaches a
' session, which raises the opened callback once. It then calls RenderFloat for each frame.
' RenderFloat resolves a theme context and rebuilds the scroll adapter if the context object
' changed. It then gets row and scrollbar rectangles from the caller's MetricsBuilder, draws the
' shadow and frame, and paints the rows in coordinates local to the popup. Pointer handlers
' convert points with the bounds saved by the last render, so pointer input is ignored until a
' frame of useful size has been painted. Clicking a row calls onChoose and asks the session to
' close as Accepted. Detach or Dispose then raises the closed callback at most once.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Diagnostics
Imports JalriRex.FloatRuntime
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.SkiaScroll
Imports JalriRex.Theming

Namespace JalriRex.Components.ListPopup

    ''' <summary>
    ''' Takes only pointer input. The keyboard, text and IME handlers all return False, which
    ''' matches the input policy below.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODropDownListFloatContent
        Implements IMASFloatContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent
        Implements IDisposable

        ''' <summary>
        ''' Supplied by the caller and called on every render to lay out the popup. Width and height
        ''' arrive as whole pixels, converted from the float bounds with CInt, which rounds to the
        ''' nearest integer.
        ''' </summary>
        Public Delegate Function MetricsBuilder(
            contract As DRAVOLIOResolvedComponentContract,
            surfaceW As Integer,
            surfaceH As Integer,
            dpi As Single,
            totalItems As Integer
        ) As ListPopupLayout.Metrics

        ''' <summary>
        ''' Resolved once in the constructor. It feeds the layout builder, the radius and shadow
        ''' resolvers and the row renderer.
        ''' </summary>
        Private ReadOnly _contract As DRAVOLIOResolvedComponentContract
        ''' <summary>
        ''' Kept by reference. Count and text are read live on every render and hit test, so later
        ''' changes to the list show up on the next frame.
        ''' </summary>
        Private ReadOnly _items As IList(Of String)
        Private ReadOnly _onChoose As Action(Of Integer, String)
        Private ReadOnly _onOpened As Action
        Private ReadOnly _onClosed As Action
        Private ReadOnly _layoutBuilder As MetricsBuilder
        ''' <summary>
        ''' Consulted only when RenderFloat is given no context. If it returns Nothing or throws,
        ''' _fallbackCtx is used instead.
        ''' </summary>
        Private ReadOnly _contextProvider As Func(Of ThemeContext)
        Private ReadOnly _fallbackCtx As ThemeContext

        Private ReadOnly _rowPainter As ListRowPainter
        Private ReadOnly _frameSurface As DRAVOLIOFrameSurfacePainter
        ''' <summary>
        ''' Not ReadOnly because EnsureScrollForContext replaces it when the theme context changes,
        ''' and Dispose sets it to Nothing.
        ''' </summary>
        Private _scroll As SkiaScrollAdapter
        Private ReadOnly _shadowPainter As New SurfaceShadowPainter()

        Private _session As IMASFloatSession
        Private _isOverScrollbar As Boolean
        ''' <summary>
        ''' Holds -1 when no row is hovered. Scrollbar hover and clicks reset it to -1.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        ''' <summary>
        ''' Taken from the caller without a range check and handed straight to the row renderer. A
        ''' row click overwrites it.
        ''' </summary>
        Private _selectedIndex As Integer
        ''' <summary>
        ''' Recorded by RenderFloat. Pointer handlers subtract its origin to get local points, and
        ''' reject input while its width or height is 1 px or less. That includes the zero-sized
        ''' default before the first render.
        ''' </summary>
        Private _lastBounds As SKRect

        ''' <summary>
        ''' Rectangles copied from these metrics are in popup-local coordinates, because RenderFloat
        ''' translates the canvas to the bounds origin before using them.
        ''' </summary>
        Private _metrics As ListPopupLayout.Metrics
        Private _rowsHost As SKRect = SKRect.Empty
        Private _itemsArea As SKRect = SKRect.Empty
        Private _scrollTrack As SKRect = SKRect.Empty

        Private _disposed As Boolean
        Private _scrollDragging As Boolean
        ''' <summary>
        ''' The context the current scroll adapter was built with. It is compared by reference, not
        ''' by value, to decide when to rebuild.
        ''' </summary>
        Private _scrollCtx As ThemeContext
        ''' <summary>
        ''' NaN means there is no offset to restore. It is set when the adapter is rebuilt with a
        ''' positive offset and consumed once by UpdateScrollHost.
        ''' </summary>
        Private _pendingScrollOffset As Single = Single.NaN
        ''' <summary>
        ''' These two flags make each of the opened and closed callbacks fire at most once for the
        ''' lifetime of this instance, whatever the number of attach, detach or dispose calls.
        ''' </summary>
        Private _openedRaised As Boolean
        Private _closedRaised As Boolean

        Public Sub New(
            items As IList(Of String),
            selectedIndex As Integer,
            onChoose As Action(Of Integer, String),
            onOpened As Action,
            onClosed As Action,
            layoutBuilder As MetricsBuilder,
            ctx As ThemeContext,
            Optional contextProvider As Func(Of ThemeContext) = Nothing
        )
            ' items, layoutBuilder and ctx are required. The three callbacks and the context
            ' provider may be Nothing, because they are invoked with ?. or checked first.
            If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
            If layoutBuilder Is Nothing Then Throw New ArgumentNullException(NameOf(layoutBuilder))
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))

            _items = items
            _selectedIndex = selectedIndex
            _onChoose = onChoose
            _onOpened = onOpened
            _onClosed = onClosed
            _layoutBuilder = layoutBuilder
            _fallbackCtx = ctx
            _contextProvider = contextProvider
            _rowPainter = New ListRowPainter()
            _frameSurface = New DRAVOLIOFrameSurfacePainter()
            ' Built from the constructor context. Until a render supplies a different context
            ' object, this adapter is kept.
            _scroll = CreateScroll(ctx)
            _contract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODropDownListFloatContract))
        End Sub

        Public ReadOnly Property Name As String Implements IMASFloatContent.Name
            Get
                Return "DropDownListFloatContent"
            End Get
        End Property

        ''' <summary>
        ''' Does nothing after Dispose. Reattaching stores the new session, but does not raise the
        ''' opened callback a second time.
        ''' </summary>
        Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            If _disposed Then Return
            _session = session
            RaiseOpenedOnce()
        End Sub

        ''' <summary>
        ''' Clears hover and drag state and cancels any scroll interaction in progress, so a later
        ''' session starts idle. Closed is raised here only if it has not been raised already.
        ''' </summary>
        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            _session = Nothing
            _hoverIndex = -1
            _isOverScrollbar = False
            _scrollDragging = False

            Try
                If _scroll IsNot Nothing Then
                    _scroll.CancelInteraction()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(DetachSession))
            End Try

            RaiseClosedOnce()
        End Sub

        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A pointer press outside the popup closes it and is swallowed. Escape does not close it,
        ''' and the keyboard is refused entirely.
        ''' </summary>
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
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Order matters. The context and adapter are settled first, then layout is computed, then
        ''' the frame is drawn in absolute pixels, then the canvas is translated and clipped for the
        ''' local-space list and scrollbar.
        ''' </summary>
        Public Sub RenderFloat(canvas As SKCanvas, ctx As ThemeContext, boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
            If _disposed Then Return
            If canvas Is Nothing Then Return
            ' Frames that are too small are skipped before _lastBounds is updated, so pointer
            ' input keeps using the previous bounds.
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            Dim renderCtx As ThemeContext = ctx
            If renderCtx Is Nothing Then renderCtx = ResolveContext()
            If renderCtx Is Nothing Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(renderCtx.Dpi)
            _lastBounds = boundsPx

            ' May dispose and replace _scroll, so it has to run before anything below uses the
            ' adapter.
            EnsureScrollForContext(renderCtx)
            If _scroll Is Nothing Then Return

            Dim totalItems As Integer = ItemCount()
            ' With an empty list nothing is drawn at all. The runtime rectangles are cleared so
            ' that hover and click tests against the old rows no longer match.
            If totalItems <= 0 Then
                ClearRuntimeRects()
                Return
            End If

            Dim surface As JalriRex.Theming.IAppTheme = renderCtx.Theme
            If surface Is Nothing OrElse surface.FrameSurface Is Nothing Then Return
            Dim surfaceTheme As JalriRex.Theming.IFrameSurfaceTheme = surface.FrameSurface

            PrepareLayout(boundsPx, dpi, totalItems)

            ' The same GetMetrics arguments are used in ApplyInteriorClip, so the frame and the
            ' interior clip are snapped from matching ring metrics.
            Dim ringMetrics As SurfaceRing.Metrics = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim baseRect As SKRect = SurfaceRing.SnapBaseRect(boundsPx, ringMetrics)
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return

            Dim resolvedRadius As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, baseRect, dpi)
            resolvedRadius = PixelSnap.SafeRadius(resolvedRadius)

            ' Drawn before Save and Translate, so the shadow and frame use the absolute bounds and
            ' are not cut by the interior clip.
            DrawFloatSurface(canvas, baseRect, resolvedRadius, dpi, surfaceTheme)

            ' Everything up to RestoreToCount draws relative to the popup's top-left corner. This
            ' is the same origin ToLocalPoint uses for pointer input, so painted rows and hit
            ' tests line up.
            Dim save As Integer = canvas.Save()
            canvas.Translate(boundsPx.Left, boundsPx.Top)
            ApplyInteriorClip(canvas, boundsPx.Width, boundsPx.Height, resolvedRadius, dpi)

            ' AssignRuntimeRects must come before UpdateScrollHost, because the scroll host is
            ' sized from _rowsHost.
            AssignRuntimeRects()
            UpdateScrollHost(dpi, totalItems)

            RenderScrollableListContent(canvas, renderCtx, dpi, totalItems)
            canvas.RestoreToCount(save)
        End Sub

        ''' <summary>
        ''' Checks plain containment in the bounds passed in, not in _lastBounds or in the rounded
        ''' frame.
        ''' </summary>
        Friend Function HitTestFloat(ctx As ThemeContext, boundsPx As SKRect, ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat
            If _disposed Then Return False
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return False
            Return boundsPx.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Scrollbar handling takes priority. Only when it declines does the adapter get an
        ''' ordinary move and the hovered row get recomputed.
        ''' </summary>
        Friend Sub PointerMoveFloat(ctx As ThemeContext, ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
            If _disposed Then Return
            If _lastBounds.Width <= 1.0F OrElse _lastBounds.Height <= 1.0F Then Return

            Dim localPt As SKPoint = ToLocalPoint(ptPx)
            If HandleScrollbarMove(localPt) Then Return

            _isOverScrollbar = False
            Try
                If _scroll IsNot Nothing Then
                    _scroll.MouseMove(localPt)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(PointerMoveFloat))
            End Try

            UpdateHoverIndex(localPt)
        End Sub

        ''' <summary>
        ''' Only the left button is handled. A scrollbar press is tested before a row press. When
        ''' the press hits neither but lies inside the popup, True is still returned, so the press
        ''' is consumed without an action.
        ''' </summary>
        Friend Function PointerDownFloat(ctx As ThemeContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat
            If _disposed Then Return False
            If ItemCount() <= 0 Then Return False
            If _lastBounds.Width <= 1.0F OrElse _lastBounds.Height <= 1.0F Then Return False
            If button <> MouseButtons.Left Then Return False

            Dim localPt As SKPoint = ToLocalPoint(ptPx)

            If HandleScrollbarMouseDown(localPt) Then Return True

            If HandleItemMouseDown(localPt) Then
                ' A successful row choice always leads to a request to close the session as
                ' accepted.
                RequestCloseAfterChoose()
                Return True
            End If

            Return _lastBounds.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Ends any scrollbar drag for every left-button release, wherever it happens, and always
        ''' reports it as handled.
        ''' </summary>
        Friend Function PointerUpFloat(ctx As ThemeContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat
            If _disposed Then Return False
            If button <> MouseButtons.Left Then Return False

            _scrollDragging = False
            Try
                If _scroll IsNot Nothing Then
                    _scroll.MouseUp()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(PointerUpFloat))
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Handled only over the last painted bounds. The row height is passed so the adapter can
        ''' scale the wheel delta by rows. The event is reported as handled even if the adapter
        ''' throws.
        ''' </summary>
        Friend Function PointerWheelFloat(ctx As ThemeContext, ptPx As SKPoint, delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat
            If _disposed Then Return False
            If ItemCount() <= 0 Then Return False
            If _scroll Is Nothing Then Return False
            If _lastBounds.Width <= 1.0F OrElse _lastBounds.Height <= 1.0F Then Return False
            If Not _lastBounds.Contains(ptPx.X, ptPx.Y) Then Return False

            ' The Max keeps the height at least 1 px. For example, a metrics RowH of 0 becomes 1,
            ' so scroll and hit-test math never divides by or multiplies with zero.
            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            Try
                _scroll.MouseWheel(delta, rowH)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(PointerWheelFloat))
                Return True
            End Try
            Return True
        End Function

        ''' <summary>
        ''' These four handlers always decline, which is consistent with AcceptsKeyboardInput and
        ''' AcceptsTextInput returning False.
        ''' </summary>
        Friend Function KeyDownFloat(ctx As ThemeContext, keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat
            Return False
        End Function

        Friend Function KeyUpFloat(ctx As ThemeContext, keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
            Return False
        End Function

        Friend Function TextInputFloat(ctx As ThemeContext, text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
            Return False
        End Function

        Friend Function Win32ImeMessageFloat(ctx As ThemeContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
            Return False
        End Function

        ''' <summary>
        ''' Safe to call more than once, because a second call returns at once. Each owned painter
        ''' is disposed in its own Try, so one failure does not stop the rest. Closed is raised
        ''' last, if detach has not raised it already.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            _session = Nothing
            _hoverIndex = -1
            _isOverScrollbar = False
            _scrollDragging = False

            Try
                If _scroll IsNot Nothing Then
                    _scroll.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(Dispose))
            Finally
                ' Set to Nothing even when Dispose throws, so later code sees no adapter.
                _scroll = Nothing
            End Try

            Try
                _rowPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(Dispose))
            End Try

            Try
                _frameSurface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(Dispose))
            End Try

            Try
                _shadowPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(Dispose))
            End Try

            RaiseClosedOnce()
        End Sub

        Private Sub PrepareLayout(boundsPx As SKRect, dpi As Single, totalItems As Integer)
            ' Runs on every render with the current item count, so the layout follows changes to
            ' the list.
            _metrics = _layoutBuilder.Invoke(_contract, CInt(boundsPx.Width), CInt(boundsPx.Height), dpi, totalItems)
        End Sub

        Private Sub DrawFloatSurface(canvas As SKCanvas, baseRectPx As SKRect, radiusPx As Single, dpi As Single, surfaceTheme As JalriRex.Theming.IFrameSurfaceTheme)
            ' The shadow is drawn before the frame surface, so the frame paints over it.
            _shadowPainter.DrawLayeredShadow(
                canvas,
                baseRectPx,
                _contract,
                dpi,
                surfaceTheme.ShadowBase,
                DRAVOLIOShadowResolver.ResolveLayered(_contract))

            _frameSurface.Draw(
                canvas,
                baseRectPx,
                radiusPx,
                dpi,
                surfaceTheme,
                FrameSurfaceStrength.Level5,
                FrameSurfaceStrength.Level5)
        End Sub

        ''' <summary>
        ''' Rebuilds the base rectangle in local space and shrinks it by the ring inset, which is at
        ''' least 1 px. It then snaps the result and clips to a rounded rectangle whose radius is
        ''' reduced for that inset. For example, local bounds of 200x100 with an inset of 1 give an
        ''' interior of about 198x98 before snapping.
        ''' </summary>
        Private Sub ApplyInteriorClip(canvas As SKCanvas, localWidth As Single, localHeight As Single, radiusPx As Single, dpi As Single)
            Dim ringMetrics As SurfaceRing.Metrics = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim localBaseRect As SKRect = SurfaceRing.SnapBaseRect(New SKRect(0.0F, 0.0F, localWidth, localHeight), ringMetrics)

            Dim inset As Single = Math.Max(1.0F, ringMetrics.RingPathInsetPx)

            Dim interior As SKRect = localBaseRect
            interior.Inflate(-inset, -inset)
            interior = SurfaceRing.SnapBaseRect(interior, ringMetrics)

            Dim interiorRadius As Single = CornerRadii.ResolveInsetRadiusPx(radiusPx, inset)

            ' When the interior is 2 px or less in either direction, no clip is applied and the
            ' list draws unclipped inside the translated canvas.
            If interior.Width > 2.0F AndAlso interior.Height > 2.0F Then
                Using clip As New SKPath()
                    clip.AddRoundRect(interior, interiorRadius, interiorRadius, SKPathDirection.Clockwise)
                    ' The clip is anti-aliased (the True argument), so row backgrounds follow the
                    ' rounded corners smoothly.
                    canvas.ClipPath(clip, SKClipOperation.Intersect, True)
                End Using
            End If
        End Sub

        Private Sub AssignRuntimeRects()
            _rowsHost = _metrics.RowsArea
            _itemsArea = _metrics.ItemsArea
            _scrollTrack = _metrics.ScrollTrack
        End Sub

        ''' <summary>
        ''' The content height is the row height times the item count. For example, 12 items at 24
        ''' px give 288 px, and the adapter measures that against _rowsHost.
        ''' </summary>
        Private Sub UpdateScrollHost(dpi As Single, totalItems As Integer)
            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            Dim totalH As Single = Math.Max(0.0F, rowH * Math.Max(0, totalItems))

            If _scroll IsNot Nothing Then
                _scroll.Update(_rowsHost, dpi, totalH)
                ' A restored offset is applied only after Update has given the new adapter its
                ' viewport and content height. EnsureVisible is asked for a 1 px span starting at
                ' the old offset. Finally clears the pending value even on failure, so the restore
                ' is tried only once.
                If Not Single.IsNaN(_pendingScrollOffset) Then
                    Try
                        _scroll.EnsureVisible(_pendingScrollOffset, _pendingScrollOffset + 1.0F)
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(UpdateScrollHost))
                    Finally
                        _pendingScrollOffset = Single.NaN
                    End Try
                End If
            End If
        End Sub

        Private Sub RenderScrollableListContent(canvas As SKCanvas, ctx As ThemeContext, dpi As Single, totalItems As Integer)
            If _scroll Is Nothing Then Return

            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            ' Rows are positioned through the scroll adapter's offset inside _itemsArea. Item text
            ' comes from GetItemTextSafe, so a missing or Nothing item paints as an empty string.
            ListRenderEngine.RenderRows(
                _contract,
                canvas,
                ctx,
                ItemCount(),
                AddressOf GetItemTextSafe,
                _itemsArea,
                _rowPainter,
                _scroll,
                dpi,
                rowH,
                _hoverIndex,
                _selectedIndex,
                -1
            )

            ' The scrollbar is painted only when the layout gave it a track. Hover state switches
            ' it to its highlighted look.
            If Not _scrollTrack.IsEmpty Then
                _scroll.Draw(canvas, _isOverScrollbar)
            End If
        End Sub

        ''' <summary>
        ''' While a drag is active, every move goes to the adapter, even outside the track, so the
        ''' thumb keeps following the pointer. Otherwise a move is claimed only inside the widened
        ''' hit rectangle.
        ''' </summary>
        Private Function HandleScrollbarMove(localPt As SKPoint) As Boolean
            Dim scrollHitArea As SKRect = GetScrollbarHitRect()

            If _scrollDragging Then
                _isOverScrollbar = True
                _hoverIndex = -1

                Try
                    If _scroll IsNot Nothing Then
                        _scroll.MouseMove(localPt)
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(HandleScrollbarMove))
                End Try

                Return True
            End If

            If Not scrollHitArea.IsEmpty AndAlso scrollHitArea.Contains(localPt.X, localPt.Y) Then
                _isOverScrollbar = True
                _hoverIndex = -1

                Try
                    If _scroll IsNot Nothing Then
                        _scroll.MouseMove(localPt)
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(HandleScrollbarMove))
                End Try

                Return True
            End If

            If _isOverScrollbar Then
                _isOverScrollbar = False
            End If

            Return False
        End Function

        ''' <summary>
        ''' Any press inside the widened track is claimed and clears hover. Dragging starts only
        ''' when the adapter's MouseDown returns True, and an exception leaves dragging off.
        ''' </summary>
        Private Function HandleScrollbarMouseDown(localPt As SKPoint) As Boolean
            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            Dim thumbGrabBias As Single = 0.9F

            Dim scrollHitArea As SKRect = GetScrollbarHitRect()

            If Not scrollHitArea.IsEmpty AndAlso scrollHitArea.Contains(localPt.X, localPt.Y) Then
                _isOverScrollbar = True
                _hoverIndex = -1

                Try
                    If _scroll IsNot Nothing Then
                        _scrollDragging = _scroll.MouseDown(localPt, rowH, thumbGrabBias)
                    Else
                        _scrollDragging = False
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(HandleScrollbarMouseDown))
                    _scrollDragging = False
                End Try

                Return True
            End If

            ' A press outside the scrollbar cancels any leftover drag or hover state before the
            ' rows are tested.
            _scrollDragging = False
            _isOverScrollbar = False
            Return False
        End Function

        ''' <summary>
        ''' The adapter maps the local point to an index, taking its scroll offset into account. The
        ''' result is range-checked before use. The selection is updated before onChoose runs, and
        ''' an exception from onChoose is swallowed, so the caller still closes the popup.
        ''' </summary>
        Private Function HandleItemMouseDown(localPt As SKPoint) As Boolean
            If _itemsArea.IsEmpty Then Return False
            If Not _itemsArea.Contains(localPt.X, localPt.Y) Then Return False
            If _scroll Is Nothing Then Return False

            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            Dim index As Integer = _scroll.HitTestIndex(localPt, rowH, ItemCount())
            If index < 0 OrElse index >= ItemCount() Then Return False

            _selectedIndex = index
            _hoverIndex = -1

            Dim text As String = GetItemTextSafe(_selectedIndex)
            Try
                _onChoose?.Invoke(_selectedIndex, text)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(HandleItemMouseDown))
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Hover is -1 outside the items area or without an adapter. Inside, it is the adapter's
        ''' hit-test result, which is stored without its own range check.
        ''' </summary>
        Private Sub UpdateHoverIndex(localPt As SKPoint)
            If _itemsArea.IsEmpty Then
                _hoverIndex = -1
                Return
            End If
            If Not _itemsArea.Contains(localPt.X, localPt.Y) Then
                _hoverIndex = -1
                Return
            End If
            If _scroll Is Nothing Then
                _hoverIndex = -1
                Return
            End If

            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            _hoverIndex = _scroll.HitTestIndex(localPt, rowH, ItemCount())
        End Sub

        Private Sub RaiseOpenedOnce()
            If _openedRaised Then Return
            _openedRaised = True

            Try
                _onOpened?.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(RaiseOpenedOnce))
            End Try
        End Sub

        Private Sub RaiseClosedOnce()
            If _closedRaised Then Return
            _closedRaised = True

            Try
                _onClosed?.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(RaiseClosedOnce))
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing when no session is attached, for example after detach or before attach.
        ''' </summary>
        Private Sub RequestCloseAfterChoose()
            Dim session As IMASFloatSession = _session
            If session Is Nothing Then Return

            Try
                session.Close(DRAVOLIOFloatCloseReason.Accepted)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(RequestCloseAfterChoose))
            End Try
        End Sub

        Private Function ItemCount() As Integer
            If _items Is Nothing Then Return 0
            Return _items.Count
        End Function

        ''' <summary>
        ''' Used only when RenderFloat receives no context. A provider that returns Nothing or
        ''' throws falls back to the constructor context.
        ''' </summary>
        Private Function ResolveContext() As ThemeContext
            If _contextProvider IsNot Nothing Then
                Try
                    Dim ctx As ThemeContext = _contextProvider.Invoke()
                    If ctx IsNot Nothing Then Return ctx
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(ResolveContext))
                End Try
            End If

            Return _fallbackCtx
        End Function

        ''' <summary>
        ''' _scrollCtx is set only when the factory succeeds. On failure it is reset to Nothing, so
        ''' the next render with a context tries again.
        ''' </summary>
        Private Function CreateScroll(ctx As ThemeContext) As SkiaScrollAdapter
            If ctx Is Nothing Then Return Nothing

            Try
                _scrollCtx = ctx
                Return JalriRex.Scroll.ScrollFactory.Create(ctx, Nothing, 10.0F, 36.0F)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(CreateScroll))
                _scrollCtx = Nothing
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The adapter is rebuilt whenever the context object differs by reference, or when no
        ''' adapter exists. A positive old offset is carried over through _pendingScrollOffset,
        ''' because the new adapter has no viewport yet.
        ''' </summary>
        Private Sub EnsureScrollForContext(ctx As ThemeContext)
            If ctx Is Nothing Then Return
            If _scroll IsNot Nothing AndAlso ReferenceEquals(_scrollCtx, ctx) Then Return

            Dim oldOffset As Single = 0.0F
            If _scroll IsNot Nothing Then
                Try
                    oldOffset = _scroll.Offset
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(EnsureScrollForContext))
                End Try

                Try
                    _scroll.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(EnsureScrollForContext))
                End Try
            End If

            _scroll = CreateScroll(ctx)

            If _scroll IsNot Nothing AndAlso oldOffset > 0.0F Then
                _pendingScrollOffset = oldOffset
            End If
        End Sub

        ''' <summary>
        ''' Out-of-range indexes and Nothing entries both yield an empty string, so rendering and
        ''' onChoose never receive Nothing from here.
        ''' </summary>
        Private Function GetItemTextSafe(index As Integer) As String
            If _items Is Nothing Then Return ""
            If index < 0 OrElse index >= _items.Count Then Return ""
            Return If(_items(index), "")
        End Function

        ''' <summary>
        ''' Subtracts the last painted origin. For example, a point at (310, 215) with bounds
        ''' starting at (300, 200) becomes (10, 15), matching the translated canvas.
        ''' </summary>
        Private Function ToLocalPoint(ptPx As SKPoint) As SKPoint
            Return New SKPoint(ptPx.X - _lastBounds.Left, ptPx.Y - _lastBounds.Top)
        End Function

        ''' <summary>
        ''' The track is widened by 4 px on the left and right only. For example, a track spanning x
        ''' 190 to 196 is hit-tested as 186 to 200, which makes a thin bar easier to grab.
        ''' </summary>
        Private Function GetScrollbarHitRect() As SKRect
            If _scrollTrack.IsEmpty Then Return SKRect.Empty

            Dim hitArea As SKRect = _scrollTrack
            hitArea.Inflate(4.0F, 0.0F)
            Return hitArea
        End Function

        Private Sub ClearRuntimeRects()
            _rowsHost = SKRect.Empty
            _itemsArea = SKRect.Empty
            _scrollTrack = SKRect.Empty
        End Sub

    End Class

End Namespace
