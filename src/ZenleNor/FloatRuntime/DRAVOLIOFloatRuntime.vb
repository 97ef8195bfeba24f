' Builds the float subsystem's components once and then forwards calls to them. The constructor
' creates the registry, state, policy engine, host, presenter, transition engine and focus
' manager. It then hands them to the coordinator and input router, which share the same state,
' host and focus manager instances. Show, ShowEx, Close, CloseByOwner and IsOpen go to the
' coordinator, and Render goes to the presenter with the host. Pointer, key, text, IME, focus-loss
' and outside-click routing go to the input router, and host invalidation is re-raised as this
' object's Invalidated event.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports SkiaSharp
Imports System.Windows.Forms
Imports ZenleNor.Diagnostics
Imports ZenleNor.Performance
Imports ZenleNor.Theming

Namespace ZenleNor.FloatRuntime

''' <summary>
'''
''' DRAVOLIOFloatRuntime
''' 浮窗运行时总装对象。
'''
''' 职责：
''' 1. 聚合 Registry / Runtime / Policy / Presenter / Focus / Coordinator / InputRouter；
''' 2. 作为浮窗模块除 Host 宿主之外的唯一总入口；
''' 3. 对控件层提供统一的初始化、显示、关闭、查询、渲染、热路由能力；
''' 4. 避免下游直接理解内部组件装配次序。
'''
''' 说明：
''' - 本类型归入 FloatRuntime 体系，不放入 UI 层；
''' - 本类型不直接持有全局宿主，不实现 Host；
''' - 本类型面向模块其他控件或页面使用，是浮窗系统的统一运行时门面；
''' - 本类型只负责装配与转发，不承载具体布局、输入或焦点实现细节；
''' - InputRouter 统一处理 Win32 IME 消息，避免 Host 提前吞噬 IME 或方向键事件。
'''
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatRuntime

    ''' <summary>
    ''' 浮窗模板注册表。
    ''' </summary>
    Private ReadOnly _registry As DRAVOLIOFloatRegistry

    ''' <summary>
    ''' 全局运行期状态。
    ''' </summary>
    Private ReadOnly _state As DRAVOLIOFloatRuntimeState

    ''' <summary>
    ''' 策略引擎。
    ''' </summary>
    Private ReadOnly _policy As DRAVOLIOFloatPolicyEngine

    ''' <summary>
    ''' 全局唯一宿主。
    ''' </summary>
    Private ReadOnly _host As DRAVOLIOFloatHost

    ''' <summary>
    ''' Host 呈现器。
    ''' </summary>
    Private ReadOnly _presenter As DRAVOLIOFloatHostPresenter

    ''' <summary>
    ''' Built with the host's RequestInvalidate as its callback; the constructor gives it only that
    ''' delegate, not the host.
    ''' </summary>
    Private ReadOnly _transitionEngine As DRAVOLIOFloatTransitionEngine

    ''' <summary>
    ''' 焦点协调器。
    ''' </summary>
    Private ReadOnly _focusManager As DRAVOLIOFloatFocusManager

    ''' <summary>
    ''' 运行期协调器。
    ''' </summary>
    Private ReadOnly _coordinator As DRAVOLIOFloatCoordinator

    ''' <summary>
    ''' 浮窗输入路由器。
    ''' </summary>
    Private ReadOnly _inputRouter As DRAVOLIOFloatInputRouter

    ''' <summary>
    ''' Host 失效请求时向已包裹兼容控件层转发，触发宿主重绘和内部控件刷新。
    ''' </summary>
    Friend Event Invalidated As EventHandler

    ' 装配顺序固定为底层注册表、状态、策略、Host、Presenter、过渡、
    ' Focus、Coordinator、InputRouter，保持与依赖方向一致。
    ''' <summary>
    ''' 创建浮窗运行时，并完成所有内部组件装配。
    ''' </summary>
    Friend Sub New()

        ' The order matters because later constructors take earlier instances: the transition
        ' engine needs the host, the coordinator needs six components, and the input router needs
        ' the coordinator.
        _registry = New DRAVOLIOFloatRegistry()
        _state = New DRAVOLIOFloatRuntimeState()
        _policy = New DRAVOLIOFloatPolicyEngine()
        _host = New DRAVOLIOFloatHost()
        _presenter = New DRAVOLIOFloatHostPresenter()
        _transitionEngine = New DRAVOLIOFloatTransitionEngine(AddressOf _host.RequestInvalidate)
        _focusManager = New DRAVOLIOFloatFocusManager()

        ' The coordinator and input router get the same _state, _host and _focusManager, so both
        ' work on one shared runtime state; the presenter is passed to neither and is used only by
        ' Render.
        _coordinator = New DRAVOLIOFloatCoordinator(_registry,
                                               _state,
                                               _policy,
                                               _host,
                                               _transitionEngine,
                                               _focusManager)

        _inputRouter = New DRAVOLIOFloatInputRouter(_coordinator, _state, _host, _focusManager)


        ' Subscribed after every component exists, so host invalidations raised during the earlier
        ' constructor calls are not forwarded.
        AddHandler _host.Invalidated, AddressOf OnHostInvalidated

    End Sub

    Friend ReadOnly Property Registry As DRAVOLIOFloatRegistry
        Get
            Return _registry
        End Get
    End Property

    ''' <summary>
    ''' Both this getter and SetAvailableBoundsPx go through the host rather than a field of this
    ''' class.
    ''' </summary>
    Friend ReadOnly Property AvailableBoundsPx As SKRect
        Get
            Return _host.AvailableBoundsPx
        End Get
    End Property

    Friend ReadOnly Property InputRouter As DRAVOLIOFloatInputRouter
        Get
            Return _inputRouter
        End Get
    End Property

    Friend ReadOnly Property Host As DRAVOLIOFloatHost
        Get
            Return _host
        End Get
    End Property


    Friend ReadOnly Property FocusManager As DRAVOLIOFloatFocusManager
        Get
            Return _focusManager
        End Get
    End Property

    ''' <summary>
    ''' 设置可用内容区边界，供预置浮窗布局使用。
    ''' </summary>
    ''' <param name="availableBoundsPx">当前宿主可下沉到浮窗面内的内容区边界。</param>
    Friend Sub SetAvailableBoundsPx(availableBoundsPx As SKRect)
        _host.SetAvailableBoundsPx(availableBoundsPx)
    End Sub

    ''' <summary>
    ''' 注册默认浮窗模板。
    ''' </summary>
    Friend Sub RegisterDefaultFloats()
        ' Registers into the registry instance that was also passed to the coordinator.
        DRAVOLIOFloatBootstrap.RegisterDefaultFloats(_registry)
    End Sub

    ''' <summary>
    ''' 打开一个浮窗。
    ''' </summary>
    ''' <param name="request">打开请求。</param>
    Friend Function Show(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle

        ' Records a consumer state refresh for performance tracking before delegating; Show,
        ' ShowEx and Close do this, while CloseByOwner and IsOpen delegate directly.
        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(
            DRAVOLIOPerformanceConsumerKind.FloatRuntime,
            NameOf(DRAVOLIOFloatRuntime) & "." & NameOf(Show))

        Return _coordinator.Show(request)
    End Function

    ''' <summary>
    ''' 打开一个浮窗，并返回完整结果对象。
    ''' </summary>
    ''' <param name="request">打开请求。</param>
    Friend Function ShowEx(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatShowResult

        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(
            DRAVOLIOPerformanceConsumerKind.FloatRuntime,
            NameOf(DRAVOLIOFloatRuntime) & "." & NameOf(ShowEx))

        Return _coordinator.ShowEx(request)
    End Function

    ''' <summary>
    ''' 关闭一个指定浮窗。
    ''' </summary>
    ''' <param name="handle">目标句柄。</param>
    ''' <param name="reason">关闭原因。</param>
    Friend Function Close(handle As DRAVOLIOFloatHandle,
                          Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic) As Boolean

        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(
            DRAVOLIOPerformanceConsumerKind.FloatRuntime,
            NameOf(DRAVOLIOFloatRuntime) & "." & NameOf(Close))

        ' Forwards the caller's reason unchanged, with Programmatic as the default, and passes
        ' False as the coordinator's third argument.
        Return _coordinator.Close(handle, reason, False)
    End Function

    ''' <summary>
    ''' 关闭指定 Owner 下的浮窗。
    ''' </summary>
    ''' <param name="ownerKey">Owner 标识。</param>
    ''' <param name="reason">关闭原因。</param>
    Friend Function CloseByOwner(ownerKey As String,
                                 Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic) As Integer

        Return _coordinator.CloseByOwner(ownerKey, reason)
    End Function

    ''' <summary>
    ''' 查询指定浮窗是否仍然存活。
    ''' </summary>
    ''' <param name="handle">目标句柄。</param>
    Friend Function IsOpen(handle As DRAVOLIOFloatHandle) As Boolean
        Return _coordinator.IsOpen(handle)
    End Function

    ''' <summary>
    ''' 执行 Host 渲染。
    ''' </summary>
    ''' <param name="canvas">当前画布。</param>
    ''' <param name="ctx">主题上下文。</param>
    Friend Sub Render(canvas As SKCanvas, ctx As JalriRexContext)
        ' The presenter is handed the host on each call; this class keeps no render state of its
        ' own.
        _presenter.Render(_host, canvas, ctx)
    End Sub

    ''' <summary>
    ''' This and the following Has and IsPointerOwned queries return the input router's answer with
    ''' no performance recording.
    ''' </summary>
    Friend Function HasAnyFloatVisual() As Boolean
        Return _inputRouter.HasAnyFloatVisual()
    End Function

    ''' <summary>
    ''' 代理输入路由器结果，保持“外部查询统一从 Runtime 发起”的门面契约。
    ''' </summary>
    ''' <returns>是否存在交互浮窗。</returns>
    Friend Function HasInteractiveFloat() As Boolean
        Return _inputRouter.HasInteractiveFloat()
    End Function

    Friend Function HasBlockingFloat() As Boolean
        Return _inputRouter.HasBlockingFloat()
    End Function

    Friend Function IsPointerOwnedByFloat(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
        Return _inputRouter.IsPointerOwnedByFloat(ctx, ptPx)
    End Function

    Friend Function RoutePointerMove(ctx As JalriRexContext, ptPx As SKPoint) As DRAVOLIOFloatPointerMoveRoutingResult

        ' Pointer move, down and wheel record consumer input before routing; pointer up, key, text
        ' and IME routing go straight to the router.
        DRAVOLIOPerformanceSystem.RecordConsumerInput(
            DRAVOLIOPerformanceConsumerKind.FloatRuntime,
            NameOf(DRAVOLIOFloatRuntime) & "." & NameOf(RoutePointerMove))

        Return _inputRouter.RoutePointerMove(ctx, ptPx)
    End Function

    Friend Function RoutePointerDown(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean

        DRAVOLIOPerformanceSystem.RecordConsumerInput(
            DRAVOLIOPerformanceConsumerKind.FloatRuntime,
            NameOf(DRAVOLIOFloatRuntime) & "." & NameOf(RoutePointerDown))

        Return _inputRouter.RoutePointerDown(ctx, ptPx, button)
    End Function

    Friend Function RoutePointerUp(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean
        Return _inputRouter.RoutePointerUp(ctx, ptPx, button)
    End Function

    Friend Function RoutePointerWheel(ctx As JalriRexContext, ptPx As SKPoint, delta As Integer) As Boolean

        DRAVOLIOPerformanceSystem.RecordConsumerInput(
            DRAVOLIOPerformanceConsumerKind.FloatRuntime,
            NameOf(DRAVOLIOFloatRuntime) & "." & NameOf(RoutePointerWheel))

        Return _inputRouter.RoutePointerWheel(ctx, ptPx, delta)
    End Function

    ''' <summary>
    ''' 路由键盘按下事件。
    ''' </summary>
    ''' <param name="ctx">主题上下文。</param>
    ''' <param name="keyCode">按键枚举值。</param>
    Friend Function RouteKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
        Return _inputRouter.RouteKeyDown(ctx, keyCode)
    End Function

    ''' <summary>
    ''' 路由键盘释放事件。
    ''' </summary>
    ''' <param name="ctx">主题上下文。</param>
    ''' <param name="keyCode">按键枚举值。</param>
    Friend Function RouteKeyUp(ctx As JalriRexContext, keyCode As Keys) As Boolean
        Return _inputRouter.RouteKeyUp(ctx, keyCode)
    End Function

    Friend Function RouteTextInput(ctx As JalriRexContext, text As String) As Boolean
        Return _inputRouter.RouteTextInput(ctx, text)
    End Function

    ''' <summary>
    ''' The raw Win32 message parts are passed through unchanged, and the router's Boolean is
    ''' returned as is.
    ''' </summary>
    Friend Function RouteWin32ImeMessage(ctx As JalriRexContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
        Return _inputRouter.RouteWin32ImeMessage(ctx, hwnd, message, wParam, lParam)
    End Function

    Friend Sub HostLostFocus()
        _inputRouter.HostLostFocus()
    End Sub

    ''' <summary>
    ''' 路由 ESC 关闭请求。
    ''' </summary>
    Friend Function RouteEscapeKey() As Boolean
        Return _inputRouter.RouteEscapeKey()
    End Function

    ''' <summary>
    ''' 路由指定槽位的外部点击关闭请求。
    ''' </summary>
    ''' <param name="slot">浮窗槽位。</param>
    Friend Function RouteOutsidePointerForSlot(slot As DRAVOLIOFloatSlot) As Boolean
        Return _inputRouter.RouteOutsidePointerForSlot(slot)
    End Function

    ''' <summary>
    ''' 路由指定浮窗句柄的外部点击关闭请求。
    ''' </summary>
    ''' <param name="handle">目标浮窗句柄。</param>
    Friend Function RouteOutsidePointerToHandle(handle As DRAVOLIOFloatHandle) As Boolean
        Return _inputRouter.RouteOutsidePointerToHandle(handle)
    End Function

    ''' <summary>
    ''' Re-raises host invalidation with this runtime as the sender; an exception thrown by a
    ''' subscriber is caught and handed to SwallowDiagnosticOnly, with the event and handler names
    ''' as context.
    ''' </summary>
    Private Sub OnHostInvalidated(sender As Object, e As EventArgs)

        Try
            RaiseEvent Invalidated(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                NameOf(DRAVOLIOFloatRuntime) & "." & NameOf(Invalidated),
                NameOf(OnHostInvalidated))
        End Try

    End Sub

End Class

End Namespace
