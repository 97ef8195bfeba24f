' Wraps a DRAVOLIOSkiaHostRenderDriver, handing it private callbacks that fill its render stages
' with the UI services' controls, the composition's scroll indicators and the float runtime, plus
' optional caller hooks. Each paint can open a surface material scope around the driver call. When
' the driver reports a measured surface, the size is stored for colleagues and the float runtime's
' available bounds are refreshed from the viewport provider. Every content and after stage is
' timed through DRAVOLIOFrameDiagnostics under its own label.
Option Strict On
Option Explicit On

Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.Host

    ''' <summary>
    ''' Composes <see cref="DRAVOLIOSkiaHostRenderDriver"/> with the UI services and DRAVOLIO overlay
    ''' colleagues into a single render pipeline.
    ''' The template's <c>PaintSurface</c> handler outside this class only needs to forward
    ''' the event and handle input synchronization.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaHostRenderCoordinator

        Private ReadOnly _driver As DRAVOLIOSkiaHostRenderDriver
        Private ReadOnly _services As DRAVOLIOSkiaHostServices
        Private ReadOnly _composition As DRAVOLIOSkiaHostCompositionCoordinator
        Private ReadOnly _floatRuntime As DRAVOLIOSkiaHostFloatRuntimeCoordinator
        ''' <summary>
        ''' Viewport provider for float bounds; a missing one becomes a function returning
        ''' SKRect.Empty, so the float runtime then receives empty bounds.
        ''' </summary>
        Private ReadOnly _getViewportPx As Func(Of SkiaSharp.SKRect)
        Private ReadOnly _syncInputBeforeRender As Action
        Private ReadOnly _surfaceMeasured As Action(Of SkiaSharp.SKSizeI)
        Private ReadOnly _beforeControls As DRAVOLIOSkiaHostRenderDriver.RenderStage
        Private ReadOnly _afterControls As DRAVOLIOSkiaHostRenderDriver.RenderStage
        Private ReadOnly _beforeOverlay As DRAVOLIOSkiaHostRenderDriver.RenderStage
        Private ReadOnly _afterOverlay As DRAVOLIOSkiaHostRenderDriver.RenderStage
        ''' <summary>
        ''' Optional factory for a scope held open for the whole driver paint call and disposed
        ''' afterwards.
        ''' </summary>
        Private ReadOnly _beginSurfaceMaterialScope As Func(Of IDisposable)

        Friend Sub New(
            sk As SkiaSharp.Views.Desktop.SKGLControl,
            host As ThemeHost,
            services As DRAVOLIOSkiaHostServices,
            composition As DRAVOLIOSkiaHostCompositionCoordinator,
            floatRuntime As DRAVOLIOSkiaHostFloatRuntimeCoordinator,
            getViewportPx As Func(Of SkiaSharp.SKRect),
            Optional syncInputBeforeRender As Action = Nothing,
            Optional surfaceMeasured As Action(Of SkiaSharp.SKSizeI) = Nothing,
            Optional beforeControls As DRAVOLIOSkiaHostRenderDriver.RenderStage = Nothing,
            Optional afterControls As DRAVOLIOSkiaHostRenderDriver.RenderStage = Nothing,
            Optional beforeOverlay As DRAVOLIOSkiaHostRenderDriver.RenderStage = Nothing,
            Optional afterOverlay As DRAVOLIOSkiaHostRenderDriver.RenderStage = Nothing,
            Optional beginSurfaceMaterialScope As Func(Of IDisposable) = Nothing)

            ' Only these five are required; sk and host are passed straight to the driver and not
            ' kept, and every other dependency may be Nothing.
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            If services Is Nothing Then Throw New ArgumentNullException(NameOf(services))
            If composition Is Nothing Then Throw New ArgumentNullException(NameOf(composition))
            If floatRuntime Is Nothing Then Throw New ArgumentNullException(NameOf(floatRuntime))

            _services = services
            _composition = composition
            _floatRuntime = floatRuntime
            _getViewportPx = If(getViewportPx, Function() SkiaSharp.SKRect.Empty)
            _syncInputBeforeRender = syncInputBeforeRender
            _surfaceMeasured = surfaceMeasured
            _beforeControls = beforeControls
            _afterControls = afterControls
            _beforeOverlay = beforeOverlay
            _afterOverlay = afterOverlay
            _beginSurfaceMaterialScope = beginSurfaceMaterialScope

            ' The driver receives only these five private methods, so each optional hook is
            ' reached through a wrapper that tolerates Nothing.
            _driver = New DRAVOLIOSkiaHostRenderDriver(
                sk,
                host,
                AddressOf RaiseSyncInputBeforeRender,
                AddressOf OnSurfaceMeasuredCore,
                AddressOf RenderBeforeCore,
                AddressOf RenderContentCore,
                AddressOf RenderAfterCore)
        End Sub

        ''' <summary>
        ''' Stays SKSizeI.Empty until the driver first reports a measured surface.
        ''' </summary>
        Private _surfaceSizePx As SkiaSharp.SKSizeI = SkiaSharp.SKSizeI.Empty  ' Current surface size that can be read by colleagues.

        Friend ReadOnly Property SurfaceSizePx As SkiaSharp.SKSizeI
            Get
                Return _surfaceSizePx
            End Get
        End Property

        Friend Sub OnPaintSurface(e As SkiaSharp.Views.Desktop.SKPaintGLSurfaceEventArgs)
            Dim materialScope As IDisposable = Nothing
            ' If the driver throws, Finally still disposes the scope; a missing factory, or a
            ' factory returning Nothing, leaves nothing to dispose.
            Try
                If _beginSurfaceMaterialScope IsNot Nothing Then
                    materialScope = _beginSurfaceMaterialScope.Invoke()
                End If

                _driver.OnPaintSurface(e)
            Finally
                If materialScope IsNot Nothing Then
                    materialScope.Dispose()
                End If
            End Try
        End Sub

        Private Sub RaiseSyncInputBeforeRender()
            _syncInputBeforeRender?.Invoke()
        End Sub

        Private Sub OnSurfaceMeasuredCore(sizePx As SkiaSharp.SKSizeI)
            _surfaceSizePx = sizePx
            ' Size is stored and float bounds are updated before the optional callback runs, so
            ' that callback can already read SurfaceSizePx with the new value.
            _floatRuntime.SetAvailableBoundsPx(_getViewportPx.Invoke())
            _surfaceMeasured?.Invoke(sizePx)
        End Sub

        Private Sub RenderBeforeCore(canvas As SkiaSharp.SKCanvas, info As SkiaSharp.SKImageInfo, ctx As JalriRexContext)
            _beforeControls?.Invoke(canvas, info, ctx)
        End Sub

        Private Sub RenderContentCore(canvas As SkiaSharp.SKCanvas, info As SkiaSharp.SKImageInfo, ctx As JalriRexContext)
            ' 1) Controls + their overlays.
            Dim stageStart As Long = DRAVOLIOFrameDiagnostics.Timestamp()
            ' Timing pattern: take a timestamp, run the stage, then record it under a label; a
            ' stage that throws is not recorded because the record call is not in a Finally.
            _services.ControlsWinForms.Render(canvas, ctx)
            DRAVOLIOFrameDiagnostics.RecordRenderStage("Controls", stageStart)

            stageStart = DRAVOLIOFrameDiagnostics.Timestamp()
            ' 2) DRAVOLIO overlays: slice indicators, scroll model, minimap.
            _composition.RenderScrollIndicators(canvas, ctx)
            DRAVOLIOFrameDiagnostics.RecordRenderStage("Composition", stageStart)

            stageStart = DRAVOLIOFrameDiagnostics.Timestamp()
            ' 3) After-controls extension point (notifications, dialogs, companion hosts...).
            _afterControls?.Invoke(canvas, info, ctx)
            ' Recorded even when no after-controls hook was supplied, so the label still appears
            ' with only the cost of the null check.
            DRAVOLIOFrameDiagnostics.RecordRenderStage("AfterControls", stageStart)
        End Sub

        Private Sub RenderAfterCore(canvas As SkiaSharp.SKCanvas, info As SkiaSharp.SKImageInfo, ctx As JalriRexContext)
            Dim stageStart As Long = DRAVOLIOFrameDiagnostics.Timestamp()
            _beforeOverlay?.Invoke(canvas, info, ctx)
            DRAVOLIOFrameDiagnostics.RecordRenderStage("BeforeOverlay", stageStart)

            stageStart = DRAVOLIOFrameDiagnostics.Timestamp()
            ' Recomputed on each paint right before floats render, so the float runtime gets the
            ' current viewport even without a new surface measure.
            _floatRuntime.SetAvailableBoundsPx(_getViewportPx.Invoke())
            ' 4) Floats on top (menus, tooltips, floating companion hosts...).
            _floatRuntime.Runtime.Render(canvas, ctx)
            DRAVOLIOFrameDiagnostics.RecordRenderStage("FloatRuntime", stageStart)

            stageStart = DRAVOLIOFrameDiagnostics.Timestamp()
            ' 5) AfterOverlay: DPI panel, etc.
            _afterOverlay?.Invoke(canvas, info, ctx)
            DRAVOLIOFrameDiagnostics.RecordRenderStage("AfterOverlay", stageStart)
        End Sub

    End Class

End Namespace
