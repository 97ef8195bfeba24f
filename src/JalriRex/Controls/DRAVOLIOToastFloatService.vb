' Owns the single toast float for one root host. It creates the toast content on the first Show,
' opens a fullscreen passive float around that content, and reopens the float whenever the runtime
' has closed it. Show adds the toast to the content before making sure the float is open, and the
' content's repaint callback is routed to the root host. The float's OnClosed callback clears the
' stored handle, which lets the next Show detect a closed float and open a new one.
Imports SkiaSharp
Imports JalriRex.Diagnostics
Imports JalriRex.FloatRuntime
Imports JalriRex.Host

Namespace JalriRex.Controls

    ''' <summary>
    ''' Toast 唯一入口：通过 DRAVOLIOSkiaRootHost.FloatRuntimeCore 把 DRAVOLIOToastFloatContent
    ''' 以 Passive 层挂载到根表面，统一进入 RootSurfaceComposer / FloatHitResolver /
    ''' FloatInputRouter，不存在旁路命中或旁路绘制。
    '''
    ''' 生命周期：
    '''   - 第一次 ShowToast 时惰性创建 content + 打开浮层（ReuseIfSameOwner）
    '''   - content 自身负责：队列 / 动画 / 自动关闭倒计时 / 命中 / 点击关闭
    '''   - 外部唯一动作入口：Info / Success / Warning / Danger / Show / Dismiss / ClearAll
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastFloatService
        Implements IDisposable

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private _content As DRAVOLIOToastFloatContent
        Private _handle As DRAVOLIOFloatHandle
        Private _disposed As Boolean

        Public Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        ' -----------------------------------------------------------------
        ' 对外 API
        Public Function Show(options As DRAVOLIOToastOptions) As Integer
            ' After disposal this returns 0 without creating anything; null options throw before
            ' any content is created.
            If _disposed Then Return 0
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            ' The content must exist before EnsureFloatOpen, which places _content into the
            ' request.
            EnsureContent()
            Dim id = _content.ShowToast(options)
            EnsureFloatOpen()
            _rootHost.RequestInvalidate()
            Return id
        End Function

        ''' <summary>
        ''' The four shorthand methods only build preset options and share Show's lazy creation and
        ''' float handling.
        ''' </summary>
        Public Function Info(message As String, Optional title As String = "") As Integer
            Return Show(DRAVOLIOToastOptions.Info(message, title))
        End Function

        Public Function Success(message As String, Optional title As String = "") As Integer
            Return Show(DRAVOLIOToastOptions.Success(message, title))
        End Function

        Public Function Warning(message As String, Optional title As String = "") As Integer
            Return Show(DRAVOLIOToastOptions.Warning(message, title))
        End Function

        Public Function Danger(message As String, Optional title As String = "") As Integer
            Return Show(DRAVOLIOToastOptions.Danger(message, title))
        End Function

        Public Function Dismiss(toastId As Integer) As Boolean
            ' Before the first Show, and after Dispose clears _content, these return False or do
            ' nothing.
            If _content Is Nothing Then Return False
            Return _content.Dismiss(toastId)
        End Function

        Public Sub ClearAll()
            If _content Is Nothing Then Return
            _content.ClearAll()
        End Sub

        ' -----------------------------------------------------------------
        ' 内部：保证 content + float 存在
        Private Sub EnsureContent()
            If _content IsNot Nothing Then Return
            ' The lambda calls _rootHost when it fires, so repaint requests from the content go to
            ' this service's host.
            _content = New DRAVOLIOToastFloatContent(
                Sub()
                    _rootHost.RequestInvalidate()
                End Sub)
        End Sub

        Private Sub EnsureFloatOpen()
            ' A stored handle alone is not enough, because the runtime may have closed the float,
            ' so IsOpen is checked before reusing it.
            If _handle IsNot Nothing AndAlso _rootHost.FloatRuntimeCore.IsOpen(_handle) Then Return

            ' Fullscreen placement over the viewport, with no dimming, lets toasts be drawn
            ' anywhere on the surface. The viewport is read only when the float opens, not on
            ' later shows.
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.Toast",
                .Content = _content,
                .OwnerKey = "DRAVOLIO.RootHost.Toast",
                .RequestedSlot = DRAVOLIOFloatSlot.System,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Passive,
                .RequestedPresentation = New DRAVOLIOFloatPresentation() With {
                    .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 80,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = False,
                    .DimOpacity = 0.0F
                },
                .ShowPolicy = DRAVOLIOFloatShowPolicy.ReuseIfSameOwner,
                .AvailableBoundsPx = _rootHost.GetSurfaceViewportPx(0.0F),
                .InitialBoundsPx = _rootHost.GetSurfaceViewportPx(0.0F),
                .OnClosed = Sub(args)
                                ' Clearing the handle here makes the next EnsureFloatOpen build a
                                ' fresh request.
                                _handle = Nothing
                            End Sub
            }

            _handle = _rootHost.FloatRuntimeCore.Show(request)
        End Sub

        ' -----------------------------------------------------------------
        Public ReadOnly Property HasAnyToast As Boolean
            Get
                ' False until the first Show creates the content.
                Return _content IsNot Nothing AndAlso _content.HasAnyToast
            End Get
        End Property

        ''' <summary>
        ''' The float is closed before the content is disposed, each step in its own Try so a
        ''' failure in one does not skip the other. Both references are then dropped.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            Try
                If _handle IsNot Nothing Then
                    _rootHost.FloatRuntimeCore.Close(_handle, DRAVOLIOFloatCloseReason.Programmatic)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
            Try
                If _content IsNot Nothing Then _content.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
            _handle = Nothing
            _content = Nothing
        End Sub

    End Class

End Namespace
