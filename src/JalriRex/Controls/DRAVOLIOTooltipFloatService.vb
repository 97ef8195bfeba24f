' Owns the tooltip float for one root host and owner key. The content is created on the first
' ShowAt or ShowForRect, which also open a fullscreen passive float if none is open; the other
' calls do nothing until then. A soft hide leaves the float open, while an immediate hide or a
' clear also closes it. The OnClosed callback clears the handle, so the next show opens a new
' float around the same content instance. Each public call ends with a repaint request on the root
' host.
Imports SkiaSharp
Imports JalriRex.Diagnostics
Imports JalriRex.FloatRuntime
Imports JalriRex.Host

Namespace JalriRex.Controls

    ''' <summary>
    ''' Tooltip 唯一入口：惰性创建 DRAVOLIOTooltipFloatContent + DRAVOLIOFloatRuntimeCore 的
    ''' Passive 浮层，所有渲染、命中、动画、布局统一走 RootSurfaceComposer / FloatHitResolver。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipFloatService
        Implements IDisposable

        ''' <summary>
        ''' Used when the caller passes no owner key or a blank one.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.RootHost.Tooltip"

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _ownerKey As String
        Private _content As DRAVOLIOTooltipFloatContent
        Private _handle As DRAVOLIOFloatHandle
        Private _disposed As Boolean

        Public Sub New(rootHost As DRAVOLIOSkiaRootHost,
                       Optional ownerKey As String = DefaultOwnerKey)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
            ' A value such as Nothing or "   " falls back to the default, so the request always
            ' carries a non-blank owner key.
            _ownerKey = If(String.IsNullOrWhiteSpace(ownerKey), DefaultOwnerKey, ownerKey)
        End Sub

        ' -----------------------------------------------------------------
        Public ReadOnly Property IsOpen As Boolean
            Get
                ' Reflects whether the runtime still has the float open, which can differ from the
                ' tooltip's own open state reported by the content.
                Return _handle IsNot Nothing AndAlso _rootHost.FloatRuntimeCore.IsOpen(_handle)
            End Get
        End Property

        ' -----------------------------------------------------------------
        ' 外部唯一动作入口：与 DRAVOLIOTooltip 接口语义一致
        Public Sub ShowAt(clientX As Single, clientY As Single, Optional text As String = Nothing)
            ' The content is created first, then the float is opened around it, then the tooltip
            ' is shown; EnsureFloatOpen relies on _content already existing.
            If _disposed Then Return
            EnsureContent()
            EnsureFloatOpen()
            _content.ShowAt(clientX, clientY, text)
            _rootHost.RequestInvalidate()
        End Sub

        Public Sub ShowForRect(hoverRectClientPx As SKRect, clientX As Single, clientY As Single, Optional text As String = Nothing)
            If _disposed Then Return
            EnsureContent()
            EnsureFloatOpen()
            _content.ShowForRect(hoverRectClientPx, clientX, clientY, text)
            _rootHost.RequestInvalidate()
        End Sub

        Public Sub UpdatePointer(clientX As Single, clientY As Single)
            ' Before any show there is no content, so pointer updates and soft hides are ignored
            ' rather than creating it.
            If _disposed OrElse _content Is Nothing Then Return
            _content.UpdatePointer(clientX, clientY)
            _rootHost.RequestInvalidate()
        End Sub

        Public Sub HideTooltip()
            If _disposed OrElse _content Is Nothing Then Return
            ' Only the tooltip is asked to hide; the float stays open.
            _content.HideTooltip()
            _rootHost.RequestInvalidate()
        End Sub

        Public Sub HideTooltipImmediate()
            If _disposed OrElse _content Is Nothing Then Return
            ' The tooltip is hidden first and then the float is closed. A failure while closing is
            ' swallowed so the repaint still happens, and _handle is left for the OnClosed
            ' callback to clear.
            _content.HideTooltipImmediate()
            If _handle IsNot Nothing Then
                Try
                    _rootHost.FloatRuntimeCore.Close(_handle, DRAVOLIOFloatCloseReason.Programmatic)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If
            _rootHost.RequestInvalidate()
        End Sub

        Public Sub ClearTooltip()
            If _disposed OrElse _content Is Nothing Then Return
            ' Uses the same close sequence as HideTooltipImmediate, but clears the tooltip instead
            ' of hiding it.
            _content.ClearTooltip()
            If _handle IsNot Nothing Then
                Try
                    _rootHost.FloatRuntimeCore.Close(_handle, DRAVOLIOFloatCloseReason.Programmatic)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If
            _rootHost.RequestInvalidate()
        End Sub

        ' -----------------------------------------------------------------
        Private Sub EnsureContent()
            If _content IsNot Nothing Then Return
            _content = New DRAVOLIOTooltipFloatContent(Sub() _rootHost.RequestInvalidate())
        End Sub

        Private Sub EnsureFloatOpen()
            ' Reuses the float only while the runtime reports it open; otherwise it builds a new
            ' request.
            If _handle IsNot Nothing AndAlso _rootHost.FloatRuntimeCore.IsOpen(_handle) Then Return

            ' The viewport is read once and used for both the available and the initial bounds, so
            ' it reflects the surface size only at the moment the float opens.
            Dim bounds = _rootHost.GetSurfaceViewportPx(0.0F)
            ' Uses the tooltip slot and the configured owner key, with the same fullscreen,
            ' undimmed, 80 ms fade presentation as the toast float.
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.Tooltip",
                .Content = _content,
                .OwnerKey = _ownerKey,
                .RequestedSlot = DRAVOLIOFloatSlot.Tooltip,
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
                .AvailableBoundsPx = bounds,
                .InitialBoundsPx = bounds,
                .OnClosed = Sub(args)
                                ' Clearing the handle lets the next ShowAt or ShowForRect detect
                                ' the closed float and reopen it.
                                _handle = Nothing
                            End Sub
            }

            _handle = _rootHost.FloatRuntimeCore.Show(request)
        End Sub

        ' -----------------------------------------------------------------
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closes the float before disposing the content, each step in its own Try, then drops
            ' both references.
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
