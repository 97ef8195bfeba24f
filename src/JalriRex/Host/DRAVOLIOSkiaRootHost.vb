' Hosts a SkiaSharp GL surface inside a WinForms form and wires the theme host, controls layer,
' input coordinator, composition runtime, float runtime, tooltips and render driver around it.
' Pointer input reaches the composition runtime through router callbacks that turn client pixels
' into logical points by dividing by the DPI scale. Each paint goes from the control's
' PaintSurface event to the render driver, which calls back in a fixed order: input sync, surface
' measurement, before-controls hooks, WinForms-layer content and scroll indicators, then the float
' overlay. Invalidation requests from the theme, floats, controls layer and top bar all go through
' RequestInvalidate to the host runtime. Setup must be called once after construction to run the
' first rebuild, and Dispose unhooks and releases parts in a set order.
Imports System.ComponentModel
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Imports JalriRex.Components
Imports JalriRex.Components.DropDownMenu
Imports JalriRex.Controls
Imports JalriRex.Composition
Imports JalriRex.Diagnostics
Imports JalriRex.FloatRuntime
Imports JalriRex.Theming

Namespace JalriRex.Host
''' <summary>
''' Owns the SKGLControl it creates and adds to the owner form, and removes and disposes it again in
''' Dispose; the form itself is only borrowed.
''' </summary>
Friend NotInheritable Class DRAVOLIOSkiaRootHost
    Implements IDisposable

    ''' <summary>
    ''' Raised from the render driver's first callback before anything is drawn, so subscribers can
    ''' push pending input state into the frame; it is skipped once disposed.
    ''' </summary>
    Public Event SyncInputBeforeRender()
    ''' <summary>
    ''' The four render events fire in this order on every frame: RenderBeforeControls, then the
    ''' WinForms controls layer and scroll indicators, RenderAfterControls, RenderBeforeOverlay,
    ''' then the floats, and RenderAfterOverlay last, so handlers of the last event draw above
    ''' message boxes and menus.
    ''' </summary>
    Friend Event RenderBeforeControls(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
    Friend Event RenderAfterControls(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
    Friend Event RenderBeforeOverlay(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
    Friend Event RenderAfterOverlay(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
    ''' <summary>
    ''' Raised after _surfaceSizePx has been stored and the float runtime's available bounds
    ''' refreshed, so handlers can already read the new size through SurfaceSizePx and
    ''' GetSurfaceViewportPx.
    ''' </summary>
    Public Event SurfaceMeasured(sizePx As SKSizeI)
    ''' <summary>
    ''' Relayed from the host runtime through OnResizeBeginCore when it reports the start of a
    ''' resize.
    ''' </summary>
    Public Event ResizeBegin()

    Private ReadOnly _form As Form
    Private ReadOnly _sk As SKGLControl
    Private ReadOnly _services As DRAVOLIOSkiaHostServices
    Private ReadOnly _renderDriver As DRAVOLIOSkiaHostRenderDriver
    Private ReadOnly _rootInput As DRAVOLIOSkiaRootInputCoordinator
    ''' <summary>
    ''' Optional application rebuild hook; RebuildCore calls it before the composition runtime
    ''' rebuilds its current content.
    ''' </summary>
    Private ReadOnly _rebuildCallback As Action
    Private ReadOnly _compositionRuntime As DRAVOLIOCompositionHostRuntime
    Private ReadOnly _floatRuntime As DRAVOLIOFloatRuntime
    Private ReadOnly _tooltips As DRAVOLIOTooltips
    ''' <summary>
    ''' At most one top bar is attached at a time; AttachTopBar detaches a different previous one
    ''' before storing the new one.
    ''' </summary>
    Private _attachedTopBar As TopBarComponent
    Private _disposed As Boolean
    ''' <summary>
    ''' Stays empty until the render driver reports a measured surface; while either side is zero,
    ''' EnsureThemeContextForComposition falls back to a DPI-only context.
    ''' </summary>
    Private _surfaceSizePx As SKSizeI = SKSizeI.Empty
    ''' <summary>
    ''' Makes Setup run its initial rebuild only once, even if it is called again.
    ''' </summary>
    Private _isSetup As Boolean


    ''' <summary>
    ''' Builds the parts in dependency order: the GL control first, then the theme host and controls
    ''' layer, the WinForms layer and runtime that need both, the input coordinator, the services
    ''' bundle, and the composition and float runtimes. Host events are hooked last, so no paint or
    ''' resize handler can run against fields that are still unset.
    ''' </summary>
    Public Sub New(owner As Form,
                   Optional dockStyle As DockStyle = DockStyle.Fill,
                   Optional autoHookPointerInput As Boolean = True,
                   Optional rebuildCallback As Action = Nothing)
        If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
        _form = owner
        _rebuildCallback = rebuildCallback
        ' TabStop lets the surface take focus, so keyboard input reaches it and Sk_PreviewKeyDown
        ' can claim navigation keys.
        _sk = New SKGLControl() With {.Dock = dockStyle, .TabStop = True}
        _form.Controls.Add(_sk)
        ' Under WinForms docking, the control at the front of the z-order is laid out last, so a
        ' Fill-docked surface fills whatever space other docked controls leave.
        _sk.BringToFront()

        Dim th As New ThemeHost()
        ' The controls layer gets RequestInvalidate as its redraw callback, so its changes reach
        ' the same invalidation path as everything else.
        Dim canvas As New JalriRex.Controls.ControlsLayer(AddressOf RequestInvalidate)
        canvas.SetHost(th)
        Dim themeDrivenSystemControls = New DRAVOLIOSkiaWinFormsControlsLayer(_form, _sk, th, canvas)
        ' The runtime calls back into RebuildCore, RequestInvalidate and OnResizeBeginCore, which
        ' lets it drive rebuilds, redraws and the ResizeBegin event without knowing about this
        ' class.
        Dim runtime As New DRAVOLIOSkiaHostRuntime(_sk, AddressOf RebuildCore, AddressOf RequestInvalidate, AddressOf OnResizeBeginCore)
        _rootInput = New DRAVOLIOSkiaRootInputCoordinator(
            _sk,
            th,
            themeDrivenSystemControls,
            Function() runtime.ResizePulse,
            AddressOf RequestInvalidate)
        _services = New DRAVOLIOSkiaHostServices(th, canvas, themeDrivenSystemControls, runtime, _rootInput)
        _compositionRuntime = New DRAVOLIOCompositionHostRuntime(Me)
        ' The router is attached after _compositionRuntime is assigned; each route function also
        ' returns False while that field is Nothing or the host is disposed.
        _rootInput.AttachCompositionPointerRouter(
            AddressOf RouteCompositionPointerDownPx,
            AddressOf RouteCompositionPointerMovePx,
            AddressOf RouteCompositionPointerUpPx,
            AddressOf RouteCompositionPointerWheelPx,
            AddressOf RouteCompositionPointerLeave)
        AddHandler th.Invalidated, AddressOf ThemeHost_Invalidated

        _floatRuntime = New DRAVOLIOFloatRuntime()
        ' Default floats are registered before the Invalidated handler and input coordinator are
        ' attached, so any later float change both redraws the surface and can receive input.
        _floatRuntime.RegisterDefaultFloats()
        AddHandler _floatRuntime.Invalidated, AddressOf FloatRuntime_Invalidated
        _rootInput.AttachFloatRuntime(_floatRuntime)

        _tooltips = New DRAVOLIOTooltips(Me)
        ' The render driver receives the theme host and five callbacks. The ordering of input
        ' sync, measurement and the three render stages described on the render events depends on
        ' these delegates.
        _renderDriver = New DRAVOLIOSkiaHostRenderDriver(
            _sk,
            th,
            AddressOf RaiseSyncInputBeforeRender,
            AddressOf OnSurfaceMeasuredCore,
            AddressOf RenderBeforeCore,
            AddressOf RenderContentCore,
            AddressOf RenderAfterCore)
        ' Hooked only after every ReadOnly field is set, because the paint and resize handlers use
        ' _renderDriver and _services directly.
        AttachHostEvents()
    End Sub


    ''' <summary>
    ''' The Core properties return the same instances as their Obsolete twins; the attributes pass
    ''' False, so using the twins gives compiler warnings, not errors.
    ''' </summary>
    Friend ReadOnly Property FloatRuntimeCore As DRAVOLIOFloatRuntime
        Get
            Return _floatRuntime
        End Get
    End Property

    <Obsolete("FloatRuntime is raw RootHost runtime access. Prefer DRAVOLIOApplicationWindow.Services/Shell/Rendering facades for SDK code.", False)>
    Friend ReadOnly Property FloatRuntime As DRAVOLIOFloatRuntime
        Get
            Return _floatRuntime
        End Get
    End Property

    Friend ReadOnly Property TooltipsCore As DRAVOLIOTooltips
        Get
            Return _tooltips
        End Get
    End Property

    <Obsolete("Tooltips is raw RootHost tooltip access. Prefer DRAVOLIOApplicationWindow.Services.Tooltips for SDK code.", False)>
    Public ReadOnly Property Tooltips As DRAVOLIOTooltips
        Get
            Return _tooltips
        End Get
    End Property


    Private Sub FloatRuntime_Invalidated(sender As Object, e As EventArgs)
        RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Returns the composition runtime's answer on whether it handled the move; False after dispose
    ''' tells the input coordinator to treat the event as unhandled.
    ''' </summary>
    Private Function RouteCompositionPointerMovePx(clientX As Integer, clientY As Integer) As Boolean
        If _disposed Then Return False
        If _compositionRuntime Is Nothing Then Return False
        Dim pLogical = ClientPxToLogical(clientX, clientY)
        Return _compositionRuntime.RoutePointerMove(pLogical)
    End Function

    ''' <summary>
    ''' Only the left button is routed to composition; any other button returns False without a hit
    ''' test, so the input coordinator deals with it.
    ''' </summary>
    Private Function RouteCompositionPointerDownPx(clientX As Integer, clientY As Integer, button As MouseButtons) As Boolean
        If _disposed Then Return False
        If _compositionRuntime Is Nothing Then Return False
        If button <> MouseButtons.Left Then Return False
        Dim pLogical = ClientPxToLogical(clientX, clientY)
        Return _compositionRuntime.RoutePointerDown(pLogical)
    End Function

    ''' <summary>
    ''' Mirrors the down router: only left-button releases reach the composition runtime, so a press
    ''' and its release take the same route.
    ''' </summary>
    Private Function RouteCompositionPointerUpPx(clientX As Integer, clientY As Integer, button As MouseButtons) As Boolean
        If _disposed Then Return False
        If _compositionRuntime Is Nothing Then Return False
        If button <> MouseButtons.Left Then Return False
        Dim pLogical = ClientPxToLogical(clientX, clientY)
        Return _compositionRuntime.RoutePointerUp(pLogical)
    End Function

    ''' <summary>
    ''' The wheel delta is passed through unscaled; only the position is converted to logical units.
    ''' </summary>
    Private Function RouteCompositionPointerWheelPx(clientX As Integer, clientY As Integer, delta As Integer) As Boolean
        If _disposed Then Return False
        If _compositionRuntime Is Nothing Then Return False
        Dim pLogical = ClientPxToLogical(clientX, clientY)
        Return _compositionRuntime.RoutePointerWheel(pLogical, delta)
    End Function

    ''' <summary>
    ''' Leave has no position, so it goes to the composition runtime without any DPI conversion.
    ''' </summary>
    Private Function RouteCompositionPointerLeave() As Boolean
        If _disposed Then Return False
        If _compositionRuntime Is Nothing Then Return False
        Return _compositionRuntime.RoutePointerLeave()
    End Function

    ''' <summary>
    ''' Divides client pixels by the DPI scale; with a scale of 1.5, client point (300, 150) becomes
    ''' logical (200, 100). Callers pass Integers, which widen to Single here.
    ''' </summary>
    Private Function ClientPxToLogical(clientX As Single, clientY As Single) As SKPoint
        Dim dpi = GetDpi()
        ' A NaN, infinite, zero or negative scale is treated as 1.0, so the division never yields
        ' infinity or NaN and pixels then map one-to-one.
        If Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) OrElse dpi <= 0 Then dpi = 1.0F
        Return New SKPoint(clientX / dpi, clientY / dpi)
    End Function


    Private Sub ThemeHost_Invalidated(sender As Object, e As EventArgs)
        RequestInvalidate()
    End Sub


    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return _disposed
        End Get
    End Property

    Public ReadOnly Property OwnerForm As Form
        Get
            Return _form
        End Get
    End Property


    <Obsolete("SkControl is raw native-host access. Prefer DRAVOLIOApplicationWindow.Geometry/Input/Rendering facades for SDK code.", False)>
    Public ReadOnly Property SkControl As SKGLControl
        Get
            Return _sk
        End Get
    End Property

    Friend ReadOnly Property ServicesCore As DRAVOLIOSkiaHostServices
        Get
            Return _services
        End Get
    End Property

    <Obsolete("Services is raw host-services access. Prefer DRAVOLIOApplicationWindow typed facades for SDK code.", False)>
    Friend ReadOnly Property Services As DRAVOLIOSkiaHostServices
        Get
            Return _services
        End Get
    End Property

    Friend ReadOnly Property ThemeHostCore As ThemeHost
        Get
            Return _services.ThemeHost
        End Get
    End Property


    <Obsolete("Advanced raw ThemeHost access. Prefer DRAVOLIOApplicationWindow.Theme for SDK code and use AdvancedRootHost.ThemeHost only for deep framework extensions.", False)>
    Friend ReadOnly Property ThemeHost As ThemeHost
        Get
            Return ThemeHostCore
        End Get
    End Property

    Friend ReadOnly Property ControlsLayerCore As ControlsLayer
        Get
            Return _services.ControlsLayer
        End Get
    End Property

    <Obsolete("ControlsLayer is raw RootHost controls access. Prefer DRAVOLIOApplicationWindow.Controls for SDK code.", False)>
    Friend ReadOnly Property ControlsLayer As ControlsLayer
        Get
            Return _services.ControlsLayer
        End Get
    End Property

    Friend ReadOnly Property ControlsWinFormsCore As DRAVOLIOSkiaWinFormsControlsLayer
        Get
            Return _services.ControlsWinForms
        End Get
    End Property

    <Obsolete("ControlsWinForms is raw host integration access. Prefer DRAVOLIOApplicationWindow.Controls for SDK code.", False)>
    Friend ReadOnly Property ControlsWinForms As DRAVOLIOSkiaWinFormsControlsLayer
        Get
            Return _services.ControlsWinForms
        End Get
    End Property

    Friend ReadOnly Property Composition As DRAVOLIOCompositionHostRuntime
        Get
            Return _compositionRuntime
        End Get
    End Property

    Public ReadOnly Property Layout As DRAVOLIOHostLayoutFacade
        Get
            Return _compositionRuntime.Layout
        End Get
    End Property

    Public ReadOnly Property Page As DRAVOLIOHostPageFacade
        Get
            Return _compositionRuntime.Page
        End Get
    End Property

    Public ReadOnly Property Screen As DRAVOLIOHostScreenFacade
        Get
            Return _compositionRuntime.Screen
        End Get
    End Property

    Friend ReadOnly Property RuntimeCore As DRAVOLIOSkiaHostRuntime
        Get
            Return _services.Runtime
        End Get
    End Property

    <Obsolete("Runtime is raw host runtime access. Prefer DRAVOLIOApplicationWindow.Rendering/Geometry and Refresh for SDK code.", False)>
    Friend ReadOnly Property Runtime As DRAVOLIOSkiaHostRuntime
        Get
            Return _services.Runtime
        End Get
    End Property

    Friend ReadOnly Property InputCore As DRAVOLIOSkiaRootInputCoordinator
        Get
            Return _rootInput
        End Get
    End Property

    <Obsolete("Input is raw RootHost input coordinator access. Prefer DRAVOLIOApplicationWindow.Input for SDK code.", False)>
    Friend ReadOnly Property Input As DRAVOLIOSkiaRootInputCoordinator
        Get
            Return _rootInput
        End Get
    End Property


    Public ReadOnly Property SurfaceSizePx As SKSizeI
        Get
            Return _surfaceSizePx
        End Get
    End Property

    Public ReadOnly Property AttachedTopBar As TopBarComponent
        Get
            Return _attachedTopBar
        End Get
    End Property

    ''' <summary>
    ''' Makes sure the theme host has a context before composition lays out or draws. Exceptions are
    ''' swallowed, so a failure here leaves the previous context in place instead of breaking the
    ''' caller.
    ''' </summary>
    Friend Sub EnsureThemeContextForComposition()
        If _disposed Then Return
        If _services Is Nothing OrElse _services.ThemeHost Is Nothing Then Return

        Try
            Dim surfaceWidthLogical = If(_sk IsNot Nothing, _sk.Width, 0)
            Dim surfaceHeightLogical = If(_sk IsNot Nothing, _sk.Height, 0)
            Dim surfaceWidthPx = _surfaceSizePx.Width
            Dim surfaceHeightPx = _surfaceSizePx.Height
            ' The surface-based path is used only when all four sizes are positive. For example, a
            ' 1000x600 control with a measured 1500x900 surface uses EnsureFromSurface, while a
            ' surface not yet measured (0x0) falls back to Ensure with the current DPI.
            If surfaceWidthLogical > 0 AndAlso surfaceHeightLogical > 0 AndAlso surfaceWidthPx > 0 AndAlso surfaceHeightPx > 0 Then
                _services.ThemeHost.EnsureFromSurface(surfaceWidthLogical, surfaceHeightLogical, surfaceWidthPx, surfaceHeightPx)
            Else
                _services.ThemeHost.Ensure(GetDpi())
            End If
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "EnsureThemeContextForComposition")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the viewport in surface pixels from the control, the measured size and a top inset
    ''' given in logical units. Negative insets are clamped to zero, and an inset of 40 at scale
    ''' 1.25 becomes 50 px.
    ''' </summary>
    Public Function GetSurfaceViewportPx(Optional topInsetLogical As Single = 0.0F) As SKRect
        Dim dpi = GetDpi()
        Dim topInsetPx = Math.Max(0.0F, topInsetLogical) * dpi
        Return DRAVOLIOSkiaViewportTools.SurfaceViewportPx(
            _sk,
            _surfaceSizePx,
            topInsetPx)
    End Function

    ''' <summary>
    ''' Reads the scale from the theme host's current context through SafeDpi; any exception, such
    ''' as no theme host, gives 1.0, so callers always get a number.
    ''' </summary>
    Public Function GetDpi() As Single
        Try
            Return DRAVOLIOSkiaViewportTools.SafeDpi(ThemeHostCore.TryGetContext())
        Catch
            Return 1.0F
        End Try
    End Function

    ''' <summary>
    ''' Both conversions use the DPI read at call time, so results taken before and after a DPI
    ''' change cannot be mixed.
    ''' </summary>
    Public Function LogicalToPx(boundsLogical As SKRect) As SKRect
        Return DRAVOLIOSkiaViewportTools.LogicalToPx(boundsLogical, GetDpi())
    End Function

    Public Function PxToLogical(boundsPx As SKRect) As SKRect
        Return DRAVOLIOSkiaViewportTools.PxToLogical(boundsPx, GetDpi())
    End Function

    ''' <summary>
    ''' Returns Point.Empty, the origin, when the control is missing or disposed, so callers cannot
    ''' tell that case from a real point at (0, 0).
    ''' </summary>
    Public Function ScreenToClientPx(screenPoint As Point) As Point
        If _sk Is Nothing OrElse _sk.IsDisposed Then Return Point.Empty
        Return _sk.PointToClient(screenPoint)
    End Function

    ''' <summary>
    ''' Creates a new drop-down popup service on the shared float runtime, giving it the theme
    ''' context and a viewport provider as lazy callbacks that are read each time they are needed.
    ''' </summary>
    Friend Function CreateDropDownMenuPopupServiceCore(Optional viewportProvider As Func(Of SKRect) = Nothing) As DropDownMenuPopupService
        Return New DropDownMenuPopupService(
            FloatRuntimeCore,
            Function() ThemeHostCore.TryGetContext(),
            Function()
                If viewportProvider IsNot Nothing Then
                    Dim provided As SKRect
                    Try
                        provided = viewportProvider()
                        ' A provided rectangle is used only if it is non-empty and larger than 1
                        ' px in both directions; a 0.5-wide result or a throwing provider falls
                        ' through to the full surface viewport with no inset.
                        If Not provided.IsEmpty AndAlso provided.Width > 1.0F AndAlso provided.Height > 1.0F Then Return provided
                    Catch ex As Exception
                         DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "CreateDropDownMenuPopupServiceCore")
                    End Try
                End If
                Return GetSurfaceViewportPx(0F)
            End Function,
            "DRAVOLIO.RootHost.DropDownMenu",
            "DRAVOLIO.DropDownMenu")
    End Function

    ''' <summary>
    ''' Message box requests queue behind the currently open one by default, whereas file explorer
    ''' requests close any float of the same owner first.
    ''' </summary>
    Friend Function CreateMessageBoxFloatRequest(
        ownerKey As String,
        messageBox As MessageBoxRequest,
        Optional initialBoundsPx As SKRect = Nothing,
        Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
        Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
        Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

        Return DRAVOLIOMessageBoxFloatRequestBuilder.CreateRequest(Me, ownerKey, messageBox, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
    End Function

    ''' <summary>
    ''' Builds the request with the same defaults as CreateMessageBoxFloatRequest and hands it to
    ''' the float runtime; the returned handle is whatever Show gives back.
    ''' </summary>
    Friend Function ShowMessageBoxFloat(
        ownerKey As String,
        messageBox As MessageBoxRequest,
        Optional initialBoundsPx As SKRect = Nothing,
        Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
        Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
        Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

        Dim request = CreateMessageBoxFloatRequest(
            ownerKey,
            messageBox,
            initialBoundsPx,
            showPolicy,
            shield,
            onOpened,
            onClosed)

        Return FloatRuntimeCore.Show(request)
    End Function

    ''' <summary>
    ''' The typed message box helpers differ only in which builder method they call and their
    ''' default title; each builds a request and shows it on the float runtime at once.
    ''' </summary>
    Public Function ShowInformationMessageBox(
        ownerKey As String,
        message As String,
        Optional title As String = "Information",
        Optional detail As String = "",
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

        Dim request = DRAVOLIOMessageBoxFloatRequestBuilder.Information(
            Me,
            ownerKey,
            message,
            title,
            detail,
            onClosed)

        Return FloatRuntimeCore.Show(request)
    End Function

    Public Function ShowSuccessMessageBox(
        ownerKey As String,
        message As String,
        Optional title As String = "Success",
        Optional detail As String = "",
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

        Dim request = DRAVOLIOMessageBoxFloatRequestBuilder.Success(
            Me,
            ownerKey,
            message,
            title,
            detail,
            onClosed)

        Return FloatRuntimeCore.Show(request)
    End Function

    Public Function ShowWarningMessageBox(
        ownerKey As String,
        message As String,
        Optional title As String = "Warning",
        Optional detail As String = "",
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

        Dim request = DRAVOLIOMessageBoxFloatRequestBuilder.Warning(
            Me,
            ownerKey,
            message,
            title,
            detail,
            onClosed)

        Return FloatRuntimeCore.Show(request)
    End Function

    Public Function ShowErrorMessageBox(
        ownerKey As String,
        message As String,
        Optional title As String = "Error",
        Optional detail As String = "",
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

        Dim request = DRAVOLIOMessageBoxFloatRequestBuilder.[Error](
            Me,
            ownerKey,
            message,
            title,
            detail,
            onClosed)

        Return FloatRuntimeCore.Show(request)
    End Function

    ''' <summary>
    ''' Question and Confirm take the title before the message and have no default title, unlike
    ''' Information, Success, Warning and Error, where message comes first; swapping the arguments
    ''' moves the text without any compile error.
    ''' </summary>
    Public Function ShowQuestionMessageBox(
        ownerKey As String,
        title As String,
        message As String,
        Optional detail As String = "",
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

        Dim request = DRAVOLIOMessageBoxFloatRequestBuilder.Question(
            Me,
            ownerKey,
            title,
            message,
            detail,
            onClosed)

        Return FloatRuntimeCore.Show(request)
    End Function

    Public Function ShowConfirmMessageBox(
        ownerKey As String,
        title As String,
        message As String,
        Optional detail As String = "",
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

        Dim request = DRAVOLIOMessageBoxFloatRequestBuilder.Confirm(
            Me,
            ownerKey,
            title,
            message,
            detail,
            onClosed)

        Return FloatRuntimeCore.Show(request)
    End Function

    ''' <summary>
    ''' The default policy closes any float already shown for the same ownerKey before showing this
    ''' one, so repeated calls with one key leave a single explorer open.
    ''' </summary>
    Friend Function CreateFileExplorerFloatRequest(
        ownerKey As String,
        Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
        Optional initialBoundsPx As SKRect = Nothing,
        Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
        Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
        Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

        Return DRAVOLIOFileExplorerFloatRequestBuilder.CreateRequest(Me, ownerKey, options, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
    End Function

    Friend Function ShowFileExplorerFloat(
        ownerKey As String,
        Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
        Optional initialBoundsPx As SKRect = Nothing,
        Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
        Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
        Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
        ' Builds the request with the caller's options and policy, then shows it on the shared
        ' float runtime and returns the handle.
        Dim request = CreateFileExplorerFloatRequest(ownerKey, options, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
        Return FloatRuntimeCore.Show(request)
    End Function

    ''' <summary>
    ''' Each call creates a new toast service bound to this host; callers keep the instance if they
    ''' need a single one.
    ''' </summary>
    Friend Function CreateToastFloatServiceCore() As DRAVOLIOToastFloatService
        Return New DRAVOLIOToastFloatService(Me)
    End Function

    ''' <summary>
    ''' Returns silently after dispose, before the null checks, so a disposed host never throws
    ''' here. Re-attaching the same instance skips the detach but redoes every wiring step.
    ''' </summary>
    Public Sub AttachTopBar(topBar As TopBarComponent, getTopBarLogicalRect As Func(Of SKRect), Optional attachWindow As Boolean = True)
        If _disposed Then Return
        If topBar Is Nothing Then Throw New ArgumentNullException(NameOf(topBar))
        If getTopBarLogicalRect Is Nothing Then Throw New ArgumentNullException(NameOf(getTopBarLogicalRect))

        If _attachedTopBar IsNot Nothing AndAlso Not Object.ReferenceEquals(_attachedTopBar, topBar) Then
            DetachTopBar()
        End If

        _attachedTopBar = topBar
        ' The top bar gets the shared float runtime and a lazy theme-context provider, so it
        ' always reads the host's current context.
        _attachedTopBar.FloatRuntime = FloatRuntimeCore
        _attachedTopBar.SetThemeContextProvider(Function() ThemeHostCore.TryGetContext())

        If attachWindow Then
            ' A failure while attaching to the form window is swallowed, so the top bar is still
            ' wired for input and redraws without it.
            Try
                _attachedTopBar.AttachWindow(_form)
            Catch ex As Exception
                 DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "AttachTopBar")
            End Try
        End If

        Try
            ' Removing before adding keeps exactly one subscription when the same top bar is
            ' attached more than once.
            RemoveHandler _attachedTopBar.RequestInvalidate, AddressOf AttachedTopBar_RequestInvalidate
            AddHandler _attachedTopBar.RequestInvalidate, AddressOf AttachedTopBar_RequestInvalidate
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "AttachTopBar")
        End Try

        ' The input coordinator gets the rectangle callback, not a fixed rectangle, so hit testing
        ' follows the top bar's current layout.
        _rootInput.AttachTopBar(_attachedTopBar, getTopBarLogicalRect)
        RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Each unwiring step has its own Try, so a failure in one still lets the others run and the
    ''' field is always cleared. A no-op when nothing is attached.
    ''' </summary>
    Public Sub DetachTopBar()
        If _attachedTopBar Is Nothing Then Return

        Try
            RemoveHandler _attachedTopBar.RequestInvalidate, AddressOf AttachedTopBar_RequestInvalidate
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DetachTopBar")
        End Try

        Try
            _rootInput.DetachTopBar(_attachedTopBar)
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DetachTopBar")
        End Try

        Try
            _attachedTopBar.SetThemeContextProvider(Nothing)
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DetachTopBar")
        End Try

        _attachedTopBar = Nothing
        RequestInvalidate()
    End Sub

    Private Sub AttachedTopBar_RequestInvalidate(sender As Object, e As EventArgs)
        RequestInvalidate()
    End Sub


    ''' <summary>
    ''' Must be called once after construction: it forces the first runtime rebuild (True argument)
    ''' and queues a redraw. Later calls, or calls after dispose, return at once.
    ''' </summary>
    Public Sub Setup()
        If _disposed Then Return
        If _isSetup Then Return

        _isSetup = True

        ' Explicit initial runtime pass.
        ' Must not wait for first layout/resize/paint/input event.
        _services.Runtime.RebuildIfNeeded(True)

        ' Explicit redraw request after initial setup. Platform timers/input may call this later.
        RequestInvalidate()
    End Sub


    ''' <summary>
    ''' AttachHostEvents and DetachHostEvents must stay paired, handler for handler, so Dispose
    ''' leaves no handler on the control.
    ''' </summary>
    Private Sub AttachHostEvents()
        AddHandler _sk.PaintSurface, AddressOf Sk_PaintSurface
        AddHandler _sk.Resize, AddressOf Sk_Resize
        AddHandler _sk.PreviewKeyDown, AddressOf Sk_PreviewKeyDown
    End Sub

    ''' <summary>
    ''' Each removal is wrapped on its own, so one failure does not leave the other handlers
    ''' attached.
    ''' </summary>
    Private Sub DetachHostEvents()
        Try
            RemoveHandler _sk.PaintSurface, AddressOf Sk_PaintSurface
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DetachHostEvents")
        End Try

        Try
            RemoveHandler _sk.Resize, AddressOf Sk_Resize
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DetachHostEvents")
        End Try

        Try
            RemoveHandler _sk.PreviewKeyDown, AddressOf Sk_PreviewKeyDown
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DetachHostEvents")
        End Try
    End Sub

    ''' <summary>
    ''' All drawing goes through the render driver, which calls back into the Raise, Measured and
    ''' Render methods below.
    ''' </summary>
    Private Sub Sk_PaintSurface(sender As Object, e As SKPaintGLSurfaceEventArgs)
        If _disposed Then Return
        _renderDriver.OnPaintSurface(e)
    End Sub

    Private Sub Sk_Resize(sender As Object, e As EventArgs)
        If _disposed Then Return
        ' Resizes go to the host runtime, which may start a rebuild through RebuildCore and raise
        ' ResizeBegin through OnResizeBeginCore.
        _services.Runtime.OnResize()
    End Sub

    ''' <summary>
    ''' Marking these keys as input keys makes WinForms deliver them to the surface as normal key
    ''' events instead of using them for dialog navigation such as Tab focus moves or arrow-key
    ''' selection; other keys keep the default handling.
    ''' </summary>
    Private Sub Sk_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        If _disposed OrElse e Is Nothing Then Return

        Select Case e.KeyCode
            Case Keys.Tab,
                 Keys.Enter,
                 Keys.Space,
                 Keys.Right,
                 Keys.Left,
                 Keys.Up,
                 Keys.Down,
                 Keys.Escape,
                 Keys.Home,
                 Keys.End,
                 Keys.PageUp,
                 Keys.PageDown
                e.IsInputKey = True
        End Select
    End Sub

    Private Sub RaiseSyncInputBeforeRender()
        If _disposed Then Return
        RaiseEvent SyncInputBeforeRender()
    End Sub

    ''' <summary>
    ''' The size is stored before the float bounds are updated, because GetSurfaceViewportPx reads
    ''' _surfaceSizePx.
    ''' </summary>
    Private Sub OnSurfaceMeasuredCore(sizePx As SKSizeI)
        _surfaceSizePx = sizePx
        If _floatRuntime IsNot Nothing Then
            _floatRuntime.SetAvailableBoundsPx(GetSurfaceViewportPx())
        End If

        RaiseEvent SurfaceMeasured(sizePx)
    End Sub

    Private Sub RenderBeforeCore(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
        RaiseEvent RenderBeforeControls(canvas, info, ctx)
    End Sub

    ''' <summary>
    ''' Controls are drawn first, then composition scroll indicators on top of them, then
    ''' RenderAfterControls handlers.
    ''' </summary>
    Private Sub RenderContentCore(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
        _services.ControlsWinForms.Render(canvas, ctx)

        If _compositionRuntime IsNot Nothing Then
            _compositionRuntime.RenderScrollIndicators(canvas, ctx)
        End If

        RaiseEvent RenderAfterControls(canvas, info, ctx)
    End Sub

    ''' <summary>
    ''' Float bounds are refreshed every frame, not only on measurement, so floats always lay out
    ''' against the current viewport before they are drawn above all content.
    ''' </summary>
    Private Sub RenderAfterCore(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
        RaiseEvent RenderBeforeOverlay(canvas, info, ctx)

        If _floatRuntime IsNot Nothing Then
            _floatRuntime.SetAvailableBoundsPx(GetSurfaceViewportPx())
            _floatRuntime.Render(canvas, ctx)
        End If

        RaiseEvent RenderAfterOverlay(canvas, info, ctx)
    End Sub


    ''' <summary>
    ''' The application callback runs before the composition runtime rebuilds, so composition sees
    ''' any state the callback changed; either part is skipped when absent.
    ''' </summary>
    Private Sub RebuildCore()
        If _rebuildCallback IsNot Nothing Then
            _rebuildCallback()
        End If

        If _compositionRuntime IsNot Nothing Then
            _compositionRuntime.RebuildCurrent()
        End If
    End Sub


    Private Sub OnResizeBeginCore()
        RaiseEvent ResizeBegin()
    End Sub


    ''' <summary>
    ''' Goes through the host runtime when it exists and otherwise invalidates the control directly.
    ''' It is a no-op after dispose, which also silences the many handlers that call it during
    ''' teardown.
    ''' </summary>
    Public Sub RequestInvalidate()
        If _disposed Then Return
        If _services IsNot Nothing AndAlso _services.Runtime IsNot Nothing Then
            _services.Runtime.RequestInvalidate(False)
        Else
            Try
                If _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then
                    _sk.Invalidate()
                End If
            Catch ex As Exception
                 DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "RequestInvalidate")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses the runtime's InvalidateNow in place of RequestInvalidate, with the same direct
    ''' fallback to the control when no runtime exists.
    ''' </summary>
    Public Sub InvalidateNow()
        If _disposed Then Return
        If _services IsNot Nothing AndAlso _services.Runtime IsNot Nothing Then
            _services.Runtime.InvalidateNow()
        Else
            Try
                If _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then
                    _sk.Invalidate()
                End If
            Catch ex As Exception
                 DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "InvalidateNow")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' _disposed is set first, so paint, resize, routing and invalidation callbacks fired during
    ''' teardown return early. Teardown then runs in order: top bar, control events, float and theme
    ''' handlers, tooltips, composition runtime, services, and finally the GL control. Each step has
    ''' its own Try, so one failure does not stop the rest.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        Try
            DetachTopBar()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
        End Try

        Try
            DetachHostEvents()
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
        End Try

        Try
            If _floatRuntime IsNot Nothing Then
                RemoveHandler _floatRuntime.Invalidated, AddressOf FloatRuntime_Invalidated
            End If
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
        End Try

        Try
            If _rootInput Is Nothing Then
                ' Runtime already disposed by service layer.
            End If
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
        End Try

        Try
            If _services IsNot Nothing AndAlso _services.ThemeHost IsNot Nothing Then
                RemoveHandler _services.ThemeHost.Invalidated, AddressOf ThemeHost_Invalidated
            End If
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
        End Try

        Try
            If _tooltips IsNot Nothing Then _tooltips.Dispose()
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
        End Try

        Try
            If _compositionRuntime IsNot Nothing Then _compositionRuntime.Dispose()
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
        End Try

        Try
            ' Services are disposed after the composition runtime and tooltips, which were built
            ' on top of them.
            _services.Dispose()
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
        End Try

        Try
            ' Removal is attempted only while both the form and control are alive and the form
            ' still holds the control, so a form that is already closing is left alone.
            If _form IsNot Nothing AndAlso Not _form.IsDisposed AndAlso _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then
                If _form.Controls.Contains(_sk) Then
                    _form.Controls.Remove(_sk)
                End If
            End If
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
        End Try

        Try
            If _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then
                ' The control is disposed last, after every handler has been removed and it has
                ' left the form's control collection.
                CType(_sk, IComponent).Dispose()
            End If
        Catch ex As Exception
             DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
        End Try
    End Sub
End Class
End Namespace
