' Opens one popup menu at a time through a float runtime. Show either runs a configuration
' callback on a fresh DropDownMenuBuilder and compiles it into a model and command executor, or
' takes a prebuilt model. It then checks the anchor, theme context and viewport before handing a
' float request to the runtime. The current content, runtime handle and open flag are shared state
' that Show, Close, IsOpen and the request's OnClosed callback read or clear together, and a later
' Show closes any menu still open first. SetViewportBounds pushes fresh bounds to the runtime, or
' closes the menu when the viewport becomes unusable.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.FloatRuntime
Imports JalriRex.Theming

Namespace JalriRex.Components.DropDownMenu
    ''' <summary>统一的下拉菜单弹窗服务，负责桥接 Builder、运行时和右键菜单容器。</summary>
    ''' <remarks>
    ''' Layer: Component / DropDownMenu / Service
    '''
    ''' Responsibility:
    ''' - 在“右键菜单”和“下拉按钮菜单”之间共享同一套弹窗转接逻辑；
    ''' - 保持调用方只需要提供 Builder、锚点矩形和命令分发回调即可；
    ''' - 不承载 Builder 结构定义，也不替代运行时。
    ''' </remarks>
    Friend NotInheritable Class DropDownMenuPopupService
        ''' <summary>
        ''' Used whenever the caller's ownerKey is Nothing, empty or only whitespace.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.DropDownMenu.PopupService"

        Private ReadOnly _runtime As DRAVOLIOFloatRuntime
        Private ReadOnly _getContext As Func(Of ThemeContext)
        ''' <summary>
        ''' Called on every Show and SetViewportBounds; a rectangle whose width or height is 1 or
        ''' less counts as no viewport.
        ''' </summary>
        Private ReadOnly _getViewportBoundsPx As Func(Of SKRect)
        Private ReadOnly _ownerKey As String
        Private ReadOnly _floatKey As String
        ''' <summary>
        ''' Together with _content and _isOpen, this tracks only the menu this instance opened; all
        ''' three are cleared together on close or failure.
        ''' </summary>
        Private _handle As DRAVOLIOFloatHandle
        ''' <summary>
        ''' Compared by reference in OnClosed to tell whether a close notification belongs to the
        ''' current menu or to one already replaced.
        ''' </summary>
        Private _content As DropDownMenuFloatContent
        Private _isOpen As Boolean

        ''' <summary>初始化统一的下拉菜单弹窗服务。</summary>
        Public Sub New(runtime As DRAVOLIOFloatRuntime,
                       getContext As Func(Of ThemeContext),
                       getViewportBoundsPx As Func(Of SKRect),
                       Optional ownerKey As String = Nothing,
                       Optional floatKey As String = Nothing)
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            If getContext Is Nothing Then Throw New ArgumentNullException(NameOf(getContext))
            If getViewportBoundsPx Is Nothing Then
                Throw New ArgumentNullException(NameOf(getViewportBoundsPx))
            End If

            _runtime = runtime
            _getContext = getContext
            _getViewportBoundsPx = getViewportBoundsPx
            ' Keys are trimmed first, so a value of spaces falls back to the default just as
            ' Nothing does.
            _ownerKey = NormalizeOwnerKey(ownerKey)
            _floatKey = NormalizeFloatKey(floatKey)
        End Sub

        ''' <summary>获取当前是否存在一个已经打开并仍可操作的同类菜单。</summary>
        Public ReadOnly Property IsOpen As Boolean
            Get
                ' Both the local flag and a handle are required before the runtime is asked; a
                ' runtime failure reads as closed rather than throwing.
                If Not _isOpen OrElse _handle Is Nothing Then Return False

                Try
                    Return _runtime.IsOpen(_handle)
                Catch ex As Exception
                    JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(
                        ex,
                        Nothing,
                        NameOf(IsOpen),
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\Reusable\Services\DropDownMenuPopupService.vb",
                        53
                    )
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>在指定锚点下显示由 Builder 构建出的下拉菜单。</summary>
        ''' <remarks>
        ''' Responsibility:
        ''' - 先由配置回调把静态结构声明到 <see cref="DropDownMenuBuilder"/> 中，再统一编译为模型；
        ''' - 避免右键菜单和下拉菜单分别手写一份近似的弹窗拉起逻辑；
        ''' - 调用方仍然只需要提供锚点、配置回调和命令分发器。
        ''' </remarks>
        Public Sub Show(ByVal anchorRectPx As SKRect,
                        ByVal configure As Action(Of DropDownMenuBuilder),
                        Optional ByVal fallbackCommand As Action(Of String) = Nothing,
                        Optional ByVal presentation As DRAVOLIOFloatPresentation = Nothing)
            If configure Is Nothing Then Throw New ArgumentNullException(NameOf(configure))

            ' A new builder per call keeps structure from one menu out of the next.
            Dim builder = New DropDownMenuBuilder()
            configure(builder)
            Dim model = builder.Build()
            Show(
                anchorRectPx,
                model,
                builder.CreateCommandExecutor(fallbackCommand),
                presentation
            )
        End Sub

        ''' <summary>在指定锚点下显示一个已构建的下拉菜单模型。</summary>
        Public Sub Show(ByVal anchorRectPx As SKRect,
                        ByVal model As DropDownMenuModel,
                        ByVal executeCommand As Action(Of String),
                        Optional ByVal presentation As DRAVOLIOFloatPresentation = Nothing)
            If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
            If executeCommand Is Nothing Then Throw New ArgumentNullException(NameOf(executeCommand))
            ' These early returns happen before Close, so a degenerate request leaves any open
            ' menu untouched. For example, an anchor 1 pixel wide shows nothing and closes
            ' nothing.
            If model.IsEmpty OrElse anchorRectPx.IsEmpty OrElse
               anchorRectPx.Width <= 1.0F OrElse
               anchorRectPx.Height <= 1.0F Then
                Return
            End If

            ' A failing or Nothing context also returns silently without closing the current menu.
            Dim context As ThemeContext = Nothing
            Try
                context = _getContext()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(
                    ex,
                    Nothing,
                    NameOf(Show),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\Reusable\Services\DropDownMenuPopupService.vb",
                    102
                )
                Return
            End Try
            If context Is Nothing Then Return

            Dim viewportBoundsPx As SKRect
            Try
                viewportBoundsPx = _getViewportBoundsPx()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(
                    ex,
                    Nothing,
                    NameOf(Show),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\Reusable\Services\DropDownMenuPopupService.vb",
                    113
                )
                Return
            End Try
            If viewportBoundsPx.IsEmpty OrElse
               viewportBoundsPx.Width <= 1.0F OrElse
               viewportBoundsPx.Height <= 1.0F Then
                Return
            End If

            ' Close clears _content first, so an OnClosed for the old menu sees no current content
            ' and still resets the flag and raises Closed.
            If IsOpen Then Close()

            Dim content = New DropDownMenuFloatContent(
                context,
                model,
                anchorRectPx,
                executeCommand,
                _getContext
            )

            Dim request = New DRAVOLIOFloatRequest() With {
                .FloatKey = _floatKey,
                .OwnerKey = _ownerKey,
                .Content = content,
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .RequestedPresentation = If(presentation,
                                            CreateMenuPresentation()),
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .AnchorRectPx = anchorRectPx,
                .AvailableBoundsPx = viewportBoundsPx,
                .InitialBoundsPx = viewportBoundsPx,
                .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                                ' A later Show may already have replaced _content and _handle. In
                                ' that case the newer menu's state is left as it is and Closed is
                                ' not raised for it.
                                If _content IsNot Nothing AndAlso
                                   Not ReferenceEquals(_content, content) Then
                                    Return
                                End If
                                ' Content is cleared only for the menu this callback was created
                                ' for. The handle is cleared only when the closing args carry that
                                ' same handle.
                                If ReferenceEquals(_content, content) Then _content = Nothing
                                If _handle IsNot Nothing AndAlso
                                   args IsNot Nothing AndAlso
                                   ReferenceEquals(_handle, args.Handle) Then
                                    _handle = Nothing
                                End If
                                _isOpen = False
                                RaiseClosedSafe()
                            End Sub
            }

            Try
                ' The runtime receives the current viewport before the request is shown.
                _runtime.SetAvailableBoundsPx(viewportBoundsPx)
                ' State is set before runtime.Show so that the OnClosed reference check already
                ' matches this content whenever it runs.
                _content = content
                _isOpen = True
                _handle = _runtime.Show(request)
                ' A Nothing handle means the runtime did not show the menu, so the service reports
                ' closed.
                If _handle Is Nothing Then
                    _content = Nothing
                    _isOpen = False
                End If
            Catch
                _content = Nothing
                _handle = Nothing
                _isOpen = False
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Subscriber exceptions are swallowed so they cannot escape from the runtime's close
        ''' callback.
        ''' </summary>
        Private Sub RaiseClosedSafe()
            Try
                RaiseEvent Closed(Me, EventArgs.Empty)
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(
                    ex,
                    "DropDownMenuPopupService.Closed",
                    "RaiseClosedSafe",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\Reusable\Services\DropDownMenuPopupService.vb",
                    187
                )
            End Try
        End Sub

        ''' <summary>
        ''' Raised only from the request's OnClosed callback, after the service state has been
        ''' cleared.
        ''' </summary>
        Public Event Closed As EventHandler

        Public Sub Close()
            ' The handle is copied and the fields are cleared before the runtime is called, so a
            ' close notification raised during runtime.Close finds no current content. With no
            ' handle, Close only resets the fields.
            Dim handle As DRAVOLIOFloatHandle = _handle
            _content = Nothing
            _handle = Nothing
            _isOpen = False

            If handle IsNot Nothing Then
                Try
                    ' The Programmatic reason marks this close as requested by the service rather
                    ' than by user interaction with the float.
                    _runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
                Catch ex As Exception
                    JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(
                        ex,
                        Nothing,
                        NameOf(Close),
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\Reusable\Services\DropDownMenuPopupService.vb",
                        205
                    )
                End Try
            End If
        End Sub

        ''' <summary>刷新菜单浮层使用的最新视口边界。</summary>
        ''' <remarks>
        ''' Responsibility:
        ''' - 在宿主视口变化后立刻把最新可见区域回写到运行时；
        ''' - 当宿主已无可用视口时主动关闭现有菜单，避免残留在过期位置。
        ''' </remarks>
        Public Sub SetViewportBounds()
            ' Unlike Show, this method never opens a menu; it only updates the runtime or closes
            ' the current one.
            Dim bounds As SKRect
            Try
                bounds = _getViewportBoundsPx()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(
                    ex,
                    Nothing,
                    NameOf(SetViewportBounds),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\Reusable\Services\DropDownMenuPopupService.vb",
                    215
                )
                ' A failing viewport callback is treated the same as an unusable viewport, so the
                ' open menu is closed.
                If IsOpen Then Close()
                Return
            End Try

            ' Same threshold as Show: a width or height of 1 pixel or less closes the open menu.
            If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                If IsOpen Then Close()
                Return
            End If

            Try
                ' A runtime failure here is swallowed and leaves any open menu as it is.
                _runtime.SetAvailableBoundsPx(bounds)
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(
                    ex,
                    Nothing,
                    NameOf(SetViewportBounds),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\Reusable\Services\DropDownMenuPopupService.vb",
                    229
                )
            End Try
        End Sub

        ''' <summary>
        ''' Builds a new default presentation on each call: fullscreen placement, fade plus scale on
        ''' open, fade on close over 120 ms, and no background dimming.
        ''' </summary>
        Private Shared Function CreateMenuPresentation() As DRAVOLIOFloatPresentation
            Return New DRAVOLIOFloatPresentation() With {
                .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                .Transition = DRAVOLIOFloatTransitionKind.Fade Or
                              DRAVOLIOFloatTransitionKind.Scale,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                .DurationMs = 120,
                .Easing = DRAVOLIOFloatEasing.Standard,
                .DimBackground = False,
                .DimOpacity = 0.0F
            }
        End Function

        Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
            ' Nothing becomes an empty string before trimming, so blank and missing keys take the
            ' same path.
            Dim normalized As String = If(ownerKey, String.Empty).Trim()
            Return If(normalized.Length = 0, DefaultOwnerKey, normalized)
        End Function

        Private Shared Function NormalizeFloatKey(floatKey As String) As String
            Dim normalized As String = If(floatKey, String.Empty).Trim()
            ' Float keys follow the same trim-and-fallback rule as owner keys, with their own
            ' default literal.
            Return If(normalized.Length = 0, "DRAVOLIO.DropDownMenu", normalized)
        End Function
    End Class
End Namespace
