Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.Application

    ''' <summary>
    ''' Core host of a per-pixel alpha layered window. It owns a theme host, a controls layer and a
    ''' composition runtime for the owner form, draws the scene callback and then the controls into
    ''' the layered window presenter, and routes the form's mouse and key input to the controls.
    ''' Invalidation requests are coalesced into one render posted to the owner's message loop.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayeredSceneHost
        Implements IDisposable

        ''' <summary>
        ''' The scene callback, drawn first on every frame, so everything it paints lies under the
        ''' controls and the scroll indicators. Width and height are the pixel size the presenter
        ''' passes to DrawFrame. The theme context is the one EnsureContext has just refreshed for
        ''' the current DPI.
        ''' </summary>
        Friend Delegate Sub DrawSceneCallback(canvas As SKCanvas,
                                              width As Integer,
                                              height As Integer,
                                              themeContext As JalriRexContext)

        ''' <summary>
        ''' The form supplies the window handle that gets the layered style, the message loop that
        ''' RequestRender posts to, and the DPI. Dispose detaches from its HandleCreated event but
        ''' does not dispose the form itself.
        ''' </summary>
        Private ReadOnly _owner As Form
        Private ReadOnly _drawScene As DrawSceneCallback
        Private ReadOnly _presenter As DRAVOLIOLayeredWindowPresenter
        Private ReadOnly _themeHost As ThemeHost
        Private ReadOnly _layer As ControlsLayer
        Private ReadOnly _composition As DRAVOLIOCompositionHostRuntime

        ''' <summary>
        ''' Written by ApplyCompositionLayout just before it calls the composition runtime. It is
        ''' read back in ResolveCompositionTarget, so a target built during that pass carries the
        ''' pass's viewport.
        ''' </summary>
        Private _viewportLogical As SKRect
        ''' <summary>
        ''' True only while Render runs. It makes Render and RequestRender return at once, so a
        ''' frame never starts inside another frame.
        ''' </summary>
        Private _rendering As Boolean
        ''' <summary>
        ''' True from the moment a render is posted until Render starts; extra requests in between
        ''' return early and ride on the one posted render.
        ''' </summary>
        Private _renderPending As Boolean
        Private _disposed As Boolean

        ''' <summary>
        ''' Both owner and drawScene are required, and a missing one throws ArgumentNullException.
        ''' The runtime bootstrap runs before any theme or controls object is made. The layer and
        ''' the composition runtime both receive RequestRender, so changes from either side go
        ''' through the same coalescing path. SetHost links the layer to the theme host before any
        ''' control can be added.
        ''' </summary>
        Friend Sub New(owner As Form, drawScene As DrawSceneCallback, renderPadding As Integer, supersampleScale As Integer)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If drawScene Is Nothing Then Throw New ArgumentNullException(NameOf(drawScene))
            ZenleNorRuntimeBootstrap.EnsureInitialized()

            _owner = owner
            _drawScene = drawScene
            _presenter = New DRAVOLIOLayeredWindowPresenter(owner, renderPadding, supersampleScale)
            _themeHost = New ThemeHost()
            _layer = New ControlsLayer(AddressOf RequestRender)
            _layer.SetHost(_themeHost)
            ' The runtime gets a resolver instead of a ready target, so each resolve reads the
            ' viewport and theme context current at that moment.
            _composition = New DRAVOLIOCompositionHostRuntime(AddressOf ResolveCompositionTarget, AddressOf RequestRender)

            ' UpdateLayeredWindow only works on a window with the layered extended style.
            If _owner.IsHandleCreated Then EnsureLayeredStyle()
            ' Covers a handle created after construction, and also a recreated handle, which
            ' WinForms builds from the form's own window parameters, so the style is checked again
            ' each time.
            AddHandler _owner.HandleCreated, AddressOf Owner_HandleCreated
        End Sub

        ''' <summary>Pixels per logical unit of the owner's display, at least 1.</summary>
        Friend ReadOnly Property Dpi As Single
            Get
                ' Without a live handle there is nothing to measure, so the scale falls back to 1.
                ' Example: DpiX 144 gives 144 / 96 = 1.5; DpiX 72 would give 0.75 and is raised to
                ' 1.
                If _disposed OrElse _owner.IsDisposed OrElse Not _owner.IsHandleCreated Then Return 1.0F
                Try
                    Using g As Drawing.Graphics = _owner.CreateGraphics()
                        Return Math.Max(1.0F, g.DpiX / 96.0F)
                    End Using
                Catch ex As Exception
                    ' A failure while creating the Graphics is logged as diagnostic only and the
                    ' neutral scale 1 is returned, so callers never see an exception from this
                    ' property.
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "LayeredSceneHost.Dpi")
                    Return 1.0F
                End Try
            End Get
        End Property

        Friend Sub Add(control As DRAVOLIOControlBase)
            ' After disposal this throws ObjectDisposedException, while the input and routing
            ' members quietly return instead.
            ThrowIfDisposed()
            _layer.Add(control)
        End Sub

        Friend Sub FocusControl(control As DRAVOLIOControlBase)
            If _disposed Then Return
            _layer.FocusControl(control)
        End Sub

        Friend Function BuildCompositionScrollKey(suffix As String) As String
            Return _composition.BuildScrollKey(suffix)
        End Function

        ''' <summary>
        ''' Measures, arranges and applies the layout to this host's controls inside the given
        ''' logical viewport.
        ''' </summary>
        Friend Function ApplyCompositionLayout(layout As IMASLayoutNode, viewportLogical As SKRect) As Boolean
            If _disposed Then Return False
            ' Stored before Apply, so any target the runtime resolves through
            ' ResolveCompositionTarget during Apply sees this viewport and not the previous one.
            _viewportLogical = viewportLogical
            Return _composition.Apply(layout)
        End Function

        Friend Sub InvalidateCompositionLayout()
            If _disposed Then Return
            ' Clears the layer's layout slots, then asks for one coalesced render rather than
            ' drawing at once.
            _layer.InvalidateLayoutSlotsInternal()
            RequestRender()
        End Sub

        Friend Function RouteCompositionPointerWheel(pointLogical As SKPoint, delta As Integer) As Boolean
            ' The routing functions take logical points, whereas the Mouse members take client
            ' pixels. After disposal they report False, as if the event were not handled, and
            ' otherwise return the runtime's answer.
            If _disposed Then Return False
            Return _composition.RoutePointerWheel(pointLogical, delta)
        End Function

        Friend Function RouteCompositionPointerDown(pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            Return _composition.RoutePointerDown(pointLogical)
        End Function

        Friend Function RouteCompositionPointerMove(pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            Return _composition.RoutePointerMove(pointLogical)
        End Function

        Friend Function RouteCompositionPointerUp(pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            Return _composition.RoutePointerUp(pointLogical)
        End Function

        Friend Function RouteCompositionPointerLeave() As Boolean
            If _disposed Then Return False
            Return _composition.RoutePointerLeave()
        End Function

        ''' <summary>
        ''' Mouse positions are client pixels. The layer requests its own redraws through
        ''' RequestRender when a control's visuals change.
        ''' </summary>
        Friend Sub MouseMove(e As MouseEventArgs)
            ' A Nothing context means the host is disposed or the theme could not be prepared. The
            ' event is then dropped rather than passed on without a theme.
            Dim ctx As JalriRexContext = TryEnsureContext()
            If ctx Is Nothing OrElse e Is Nothing Then Return
            _layer.MouseMove(ctx, New SKPoint(e.X, e.Y))
        End Sub

        Friend Sub MouseLeave()
            Dim ctx As JalriRexContext = TryEnsureContext()
            If ctx Is Nothing Then Return
            _layer.MouseLeave(ctx)
        End Sub

        Friend Sub MouseDown(e As MouseEventArgs)
            Dim ctx As JalriRexContext = TryEnsureContext()
            If ctx Is Nothing OrElse e Is Nothing Then Return
            ' The MouseButtons flag value goes through as a plain integer, for example 1048576 for
            ' the left button.
            _layer.MouseDown(ctx, New SKPoint(e.X, e.Y), CInt(e.Button))
        End Sub

        Friend Sub MouseUp(e As MouseEventArgs)
            Dim ctx As JalriRexContext = TryEnsureContext()
            If ctx Is Nothing OrElse e Is Nothing Then Return
            _layer.MouseUp(ctx, New SKPoint(e.X, e.Y), CInt(e.Button))
        End Sub

        Friend Sub MouseWheel(e As MouseEventArgs)
            Dim ctx As JalriRexContext = TryEnsureContext()
            If ctx Is Nothing OrElse e Is Nothing Then Return
            _layer.MouseWheel(ctx, New SKPoint(e.X, e.Y), e.Delta)
        End Sub

        Friend Function KeyDown(e As KeyEventArgs) As Boolean
            Dim ctx As JalriRexContext = TryEnsureContext()
            If ctx Is Nothing OrElse e Is Nothing Then Return False
            ' The result tells the caller whether the layer handled the key; it is False whenever
            ' there is no context or no event.
            Return _layer.KeyDown(ctx, e.KeyCode)
        End Function

        Friend Function KeyUp(e As KeyEventArgs) As Boolean
            Dim ctx As JalriRexContext = TryEnsureContext()
            If ctx Is Nothing OrElse e Is Nothing Then Return False
            Return _layer.KeyUp(ctx, e.KeyCode)
        End Function

        ''' <summary>
        ''' Draws one frame synchronously: the scene callback first, then the controls and the
        ''' composition scroll indicators on top. A render requested from inside a frame is dropped,
        ''' because the frame in progress already draws the controls after the scene.
        ''' </summary>
        Friend Sub Render()
            If _disposed OrElse _rendering Then Return
            ' Set before drawing, so any RequestRender or nested Render issued by the scene
            ' callback or a control during this frame returns at once.
            _rendering = True
            ' Cleared here because this frame covers everything requested so far. A callback
            ' already queued by RequestRender then sees False and skips its render.
            _renderPending = False
            Try
                _presenter.Render(AddressOf DrawFrame)
            Finally
                ' Reset in Finally, so a throwing frame does not leave the flag set and block
                ' every later render.
                _rendering = False
            End Try
        End Sub

        Private Sub DrawFrame(canvas As SKCanvas, width As Integer, height As Integer)
            ' The strict EnsureContext is used here, so a theme failure surfaces from Render; when
            ' the render came from the message loop, SafeRender catches it.
            Dim ctx As JalriRexContext = EnsureContext()
            ' Each later pass paints over the earlier ones, so reordering these three calls
            ' changes what is visible on top.
            _drawScene.Invoke(canvas, width, height, ctx)
            _layer.Render(canvas, ctx)
            _composition.RenderScrollIndicators(canvas, ctx)
        End Sub

        Private Function EnsureContext() As JalriRexContext
            ' Runs for every frame and every input event, which keeps the context in step with DPI
            ' changes. Each call reads Dpi, which creates and disposes a Graphics on the form.
            _themeHost.Ensure(Dpi)
            Return _themeHost.Context
        End Function

        Private Function TryEnsureContext() As JalriRexContext
            If _disposed Then Return Nothing
            Try
                ' Input-side variant: the failure is swallowed at the input boundary and Nothing
                ' is returned, which the input members treat as a reason to skip the event.
                Return EnsureContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "LayeredSceneHost.Context")
                Return Nothing
            End Try
        End Function

        Private Function ResolveCompositionTarget() As DRAVOLIOLayoutApplyTarget
            ' Built fresh on each call with the current layer, viewport and theme context.
            ' RequestRender is included so an applied layout can ask for a redraw.
            Return New DRAVOLIOLayoutApplyTarget(_layer, _viewportLogical, EnsureContext(), AddressOf RequestRender)
        End Function

        ''' <summary>
        ''' Posts one render to the owner's message loop; further requests before it runs are merged.
        ''' </summary>
        Private Sub RequestRender()
            ' This is the coalescing gate. Example: three property changes in one click handler
            ' call this three times. The first sets the flag and posts, the next two return here,
            ' and one frame draws all three changes.
            If _disposed OrElse _rendering OrElse _renderPending Then Return
            ' BeginInvoke needs a live handle, so requests before the handle exists or after the
            ' form is disposed are dropped, not queued.
            If _owner.IsDisposed OrElse Not _owner.IsHandleCreated Then Return
            _renderPending = True
            Try
                _owner.BeginInvoke(New MethodInvoker(Sub()
                                                         ' Checked again when the callback runs, because a
                                                         ' direct Render call in the meantime has already
                                                         ' drawn and cleared the flag.
                                                         If _renderPending Then SafeRender()
                                                     End Sub))
            Catch ex As Exception
                ' Posting failed, so the flag is reset; left True, it would make RequestRender
                ' drop every later request.
                _renderPending = False
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "LayeredSceneHost.RequestRender")
            End Try
        End Sub

        Private Sub SafeRender()
            Try
                ' Here Render runs from a posted callback with no caller to catch its exceptions,
                ' so they are swallowed as render fallbacks.
                Render()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "LayeredSceneHost.Render")
            End Try
        End Sub

        Private Sub Owner_HandleCreated(sender As Object, e As EventArgs)
            EnsureLayeredStyle()
        End Sub

        Private Sub EnsureLayeredStyle()
            Try
                ' Read-modify-write of the extended style: the other style bits are kept, and
                ' SetWindowLong runs only when the layered bit is missing, so repeated calls
                ' change nothing.
                Dim style As Integer = DRAVOLIOLayeredWindowNativeMethods.GetWindowLong(_owner.Handle, DRAVOLIOLayeredWindowNativeMethods.GWL_EXSTYLE)
                If (style And DRAVOLIOLayeredWindowNativeMethods.WS_EX_LAYERED) = 0 Then
                    DRAVOLIOLayeredWindowNativeMethods.SetWindowLong(_owner.Handle,
                                                                     DRAVOLIOLayeredWindowNativeMethods.GWL_EXSTYLE,
                                                                     style Or DRAVOLIOLayeredWindowNativeMethods.WS_EX_LAYERED)
                End If
            Catch ex As Exception
                ' On a native failure the error is swallowed and the window stays without the
                ' layered style.
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, "LayeredSceneHost.LayeredStyle")
            End Try
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOLayeredSceneHost))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second Dispose returns here. _disposed is set first, so every guarded member
            ' returns early from now on. The handler is removed before the parts are released, and
            ' each part is released in its own Try so one failure does not skip the others.
            If _disposed Then Return
            _disposed = True
            RemoveHandler _owner.HandleCreated, AddressOf Owner_HandleCreated
            Try
                _composition.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "LayeredSceneHost.Dispose.Composition")
            End Try
            Try
                _layer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "LayeredSceneHost.Dispose.Controls")
            End Try
            Try
                _themeHost.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "LayeredSceneHost.Dispose.Theme")
            End Try
        End Sub

    End Class

End Namespace
