' Bridges the Skia root host's four render phases to public events and offers draw helpers for use
' inside them. The constructor subscribes to the host's before/after controls and before/after
' overlay events. Each callback wraps the canvas, image info and theme context in a new
' DRAVOLIOApplicationRenderContext and raises the matching public event. The Draw helpers take
' such a context and paint a card surface, a background or a top bar onto its canvas, returning
' without drawing when anything they need is missing. Dispose detaches from the host and disposes
' the card painter, after which the callbacks and helpers do nothing.
Imports JalriRex.Components
Imports JalriRex.Diagnostics
Imports JalriRex.Host
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Application
    ''' <summary>
    ''' Unified rendering access exposed as DRAVOLIOApplicationWindow.Rendering.
    ''' It keeps the original low-level root events available while also exposing
    ''' lightweight render context events for SDK-style usage.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowRendering
        Implements IDisposable

        Public Delegate Sub DRAVOLIOApplicationRenderHandler(context As DRAVOLIOApplicationRenderContext)

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        ''' <summary>
        ''' Created and owned by this instance, reused by every DrawCardSurface call and disposed in
        ''' Dispose.
        ''' </summary>
        Private ReadOnly _cardPainter As DRAVOLIOCardSurfacePainter
        Private _disposed As Boolean

        Public Event BeforeControls As DRAVOLIOApplicationRenderHandler
        Public Event AfterControls As DRAVOLIOApplicationRenderHandler
        Public Event BeforeOverlay As DRAVOLIOApplicationRenderHandler
        Public Event AfterOverlay As DRAVOLIOApplicationRenderHandler

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

            _rootHost = rootHost
            _cardPainter = New DRAVOLIOCardSurfacePainter()
            AddHandler _rootHost.RenderBeforeControls, AddressOf OnRootBeforeControls
            AddHandler _rootHost.RenderAfterControls, AddressOf OnRootAfterControls
            AddHandler _rootHost.RenderBeforeOverlay, AddressOf OnRootBeforeOverlay
            AddHandler _rootHost.RenderAfterOverlay, AddressOf OnRootAfterOverlay
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public Sub DrawCardSurface(renderContext As DRAVOLIOApplicationRenderContext,
                                   boundsPx As SKRect,
                                   Optional visualStyle As CardVisualStyle = CardVisualStyle.Default,
                                   Optional dpi As Single = 0.0F)
            ' Returns without drawing or throwing when disposed or when there is no canvas. Bounds
            ' of 1 pixel or less in either direction are also skipped, so a rect 0.5 px wide draws
            ' nothing.
            If _disposed OrElse renderContext Is Nothing OrElse Not renderContext.HasCanvas() Then Return
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            Dim themeContext = renderContext.ThemeContext
            If themeContext Is Nothing Then Return

            ' A dpi of zero or less means use the context's value: passing the default 0 with a
            ' context Dpi of 144 draws at 144.
            Dim effectiveDpi = dpi
            If effectiveDpi <= 0.0F Then effectiveDpi = renderContext.Dpi

            _cardPainter.Draw(renderContext.Canvas, themeContext, boundsPx, effectiveDpi, visualStyle)
        End Sub

        Public Sub DrawBackground(renderContext As DRAVOLIOApplicationRenderContext, background As DRAVOLIOBackground)
            If _disposed OrElse renderContext Is Nothing OrElse Not renderContext.HasCanvas() Then Return
            If background Is Nothing Then Return

            Dim themeContext = renderContext.ThemeContext
            If themeContext Is Nothing Then Return

            ' Receives the full render target width and height in pixels rather than a
            ' caller-supplied rectangle.
            background.Render(renderContext.Canvas, themeContext, renderContext.WidthPx, renderContext.HeightPx)
        End Sub

        Public Sub DrawTopBar(renderContext As DRAVOLIOApplicationRenderContext,
                              topBar As TopBarComponent,
                              boundsPx As SKRect,
                              elapsedSeconds As Single)
            If _disposed OrElse renderContext Is Nothing OrElse Not renderContext.HasCanvas() Then Return
            ' Unlike DrawCardSurface, this accepts any positive width and height.
            If topBar Is Nothing OrElse boundsPx.IsEmpty OrElse boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then Return

            Dim themeContext = renderContext.ThemeContext
            If themeContext Is Nothing Then Return

            topBar.Render(renderContext.Canvas, themeContext, boundsPx, elapsedSeconds)
        End Sub

        ''' <summary>
        ''' A fresh context object is built for every raised event. Subscriber exceptions go to the
        ''' silencer, tagged with the phase name, so they do not propagate back into the root host's
        ''' event. The subscribers form one multicast delegate, so one that throws stops the later
        ''' subscribers of that event for this frame.
        ''' </summary>
        Private Sub OnRootBeforeControls(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
            If _disposed Then Return
            Try
                RaiseEvent BeforeControls(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOApplicationWindow.Rendering.BeforeControls")
            End Try
        End Sub

        Private Sub OnRootAfterControls(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
            If _disposed Then Return
            Try
                RaiseEvent AfterControls(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOApplicationWindow.Rendering.AfterControls")
            End Try
        End Sub

        Private Sub OnRootBeforeOverlay(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
            If _disposed Then Return
            Try
                RaiseEvent BeforeOverlay(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOApplicationWindow.Rendering.BeforeOverlay")
            End Try
        End Sub

        Private Sub OnRootAfterOverlay(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
            If _disposed Then Return
            Try
                RaiseEvent AfterOverlay(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOApplicationWindow.Rendering.AfterOverlay")
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Set first so that any callback arriving during teardown returns early. Each
            ' RemoveHandler has its own Try, so one failure does not leave the remaining
            ' subscriptions attached. The root host itself is not disposed here.
            _disposed = True

            Try : RemoveHandler _rootHost.RenderBeforeControls, AddressOf OnRootBeforeControls : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
            Try : RemoveHandler _rootHost.RenderAfterControls, AddressOf OnRootAfterControls : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
            Try : RemoveHandler _rootHost.RenderBeforeOverlay, AddressOf OnRootBeforeOverlay : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
            Try : RemoveHandler _rootHost.RenderAfterOverlay, AddressOf OnRootAfterOverlay : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try

            Try : _cardPainter.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
        End Sub
    End Class
End Namespace
