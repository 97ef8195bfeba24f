' Adapts a single tooltip object into float content that draws but takes no input. Every show,
' move and hide call is forwarded to the wrapped tooltip and followed by a repaint request, and
' the tooltip's own repaint requests go through the same callback. Drawing is delegated entirely
' to the tooltip, and detaching the session hides it immediately. After disposal the forwarding
' methods return without effect and IsOpen reports False.
Imports SkiaSharp
Imports JalriRex.FloatRuntime
Imports JalriRex.Theming
Imports JalriRex.Diagnostics

Namespace JalriRex.Controls

    ''' <summary>
    ''' 把 DRAVOLIOTooltip（既有的单实例状态机）挂到 FloatRuntime 的 Passive 层作为浮层内容。
    ''' 不改 DRAVOLIOTooltip 本体对外接口，只通过 Adapter 调用：
    '''   ShowAt / UpdatePointer / HideTooltip / HideTooltipImmediate / ClearTooltip
    ''' 渲染路径：RootSurfaceComposer -> IMASFloatRenderableContent.RenderFloat -> DRAVOLIOTooltip.RenderAsFloat。
    ''' Tooltip 不接收指针事件。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipFloatContent
        Implements IMASFloatContent
        Implements IMASFloatRenderableContent
        Implements IMASFloatInputPolicy
        Implements IDisposable

        ''' <summary>
        ''' Wraps a single DRAVOLIOTooltip. Its own repaint requests are routed through _invalidate.
        ''' </summary>
        Private ReadOnly _tooltip As DRAVOLIOTooltip
        ''' <summary>
        ''' Set from the constructor argument or a no-op; the tooltip's callback reads this field
        ''' each time it fires.
        ''' </summary>
        Private ReadOnly _invalidate As Action
        Private _session As IMASFloatSession
        Private _disposed As Boolean

        Public Sub New(Optional invalidate As Action = Nothing)
            ' Assigned before the tooltip is constructed, so the callback handed to the tooltip
            ' never finds a null action.
            _invalidate = If(invalidate, Sub() Return)
            _tooltip = New DRAVOLIOTooltip(Sub()
                                          _invalidate()
                                      End Sub)
        End Sub

        Public ReadOnly Property Name As String Implements IMASFloatContent.Name
            Get
                Return "DRAVOLIO.Tooltip.FloatContent"
            End Get
        End Property

        ''' <summary>
        ''' Exposes the wrapped instance directly; calls made on it skip this class's disposed check
        ''' and its repaint request.
        ''' </summary>
        Friend ReadOnly Property Tooltip As DRAVOLIOTooltip
            Get
                Return _tooltip
            End Get
        End Property

        Public ReadOnly Property IsOpen As Boolean
            Get
                ' Reports the tooltip's own open state, not whether a float is currently showing
                ' it.
                Return Not _disposed AndAlso _tooltip IsNot Nothing AndAlso _tooltip.IsOpen
            End Get
        End Property

        Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            _session = session
        End Sub

        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            _session = Nothing
            ' Hiding immediately on detach keeps the tooltip from staying open once its session
            ' ends.
            If Not _disposed AndAlso _tooltip IsNot Nothing Then
                _tooltip.HideTooltipImmediate()
            End If
        End Sub

        ''' <summary>
        ''' Each forwarding method below follows the same pattern. It returns after disposal,
        ''' forwards its arguments unchanged, and then requests a repaint whether or not the tooltip
        ''' changed.
        ''' </summary>
        Public Sub ShowAt(clientX As Single, clientY As Single, Optional text As String = Nothing)
            If _disposed Then Return
            _tooltip.ShowAt(clientX, clientY, text)
            _invalidate()
        End Sub

        Public Sub ShowForRect(hoverRectClientPx As SKRect, clientX As Single, clientY As Single, Optional text As String = Nothing)
            If _disposed Then Return
            _tooltip.ShowForRect(hoverRectClientPx, clientX, clientY, text)
            _invalidate()
        End Sub

        Public Sub UpdatePointer(clientX As Single, clientY As Single)
            If _disposed Then Return
            _tooltip.UpdatePointer(clientX, clientY)
            _invalidate()
        End Sub

        Public Sub HideTooltip()
            If _disposed Then Return
            _tooltip.HideTooltip()
            _invalidate()
        End Sub

        Public Sub HideTooltipImmediate()
            If _disposed Then Return
            _tooltip.HideTooltipImmediate()
            _invalidate()
        End Sub

        Public Sub ClearTooltip()
            If _disposed Then Return
            _tooltip.ClearTooltip()
            _invalidate()
        End Sub

        Public Sub RenderFloat(canvas As SKCanvas, ctx As ThemeContext, boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
            ' Disposed content, or a missing canvas or theme context, draws nothing for that
            ' frame.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Tooltip 自己维护位置逻辑（锚定光标 / MouseRect），boundsPx 作为画布可用范围传入即可。
            _tooltip.RenderAsFloat(canvas, ctx, boundsPx)
        End Sub

        ' -----------------------------------------------------------------
        ' Tooltip 不消费任何指针事件。
        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                ' Pointer input is refused, and the class implements no routed-input interface, so
                ' it has no pointer handlers at all.
                Return False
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

        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The disposed flag is set first so repeated calls return at once. A failing tooltip
        ''' Dispose is swallowed so the session reference is still cleared.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            Try
                _tooltip?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
            _session = Nothing
        End Sub

    End Class

End Namespace
