' Public layered-scene host that forwards control registration, focus, mouse and keyboard input,
' and render requests to an inner DRAVOLIOLayeredSceneHost. Scene code supplies a
' DrawSceneCallback. The inner host's draw callback is wrapped so that each render reaches the
' scene as a fresh DRAVOLIOApplicationLayeredSceneContext. After Dispose, Add and FocusControl
' throw, but the input and render calls quietly do nothing. This lets late window events arrive
' after teardown without faulting.
Imports System.Windows.Forms
Imports SkiaSharp
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.Theming

Namespace JalriRex.Application
    ''' <summary>
    ''' Wraps DRAVOLIOLayeredSceneHost and adapts its callback, so scene code receives a
    ''' DRAVOLIOApplicationLayeredSceneContext instead of the raw ThemeContext.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationLayeredSceneHost
        Implements IDisposable

        Private ReadOnly _inner As DRAVOLIOLayeredSceneHost
        Private _disposed As Boolean

        Public Delegate Sub DrawSceneCallback(canvas As SKCanvas,
                                             width As Integer,
                                             height As Integer,
                                             context As DRAVOLIOApplicationLayeredSceneContext)

        Friend Sub New(owner As Form,
                       drawScene As DrawSceneCallback,
                       renderPadding As Integer,
                       supersampleScale As Integer)
            If owner Is Nothing Then Throw New ArgumentNullException("owner")
            If drawScene Is Nothing Then Throw New ArgumentNullException("drawScene")
            ' The padding and supersample values go to the inner host unchanged.
            _inner = New DRAVOLIOLayeredSceneHost(
                owner,
                Sub(canvas As SKCanvas, width As Integer, height As Integer, themeContext As ThemeContext)
                    ' A new context is built on every render. The width, height and theme context
                    ' that the scene sees always belong to the current render.
                    Dim context = New DRAVOLIOApplicationLayeredSceneContext(themeContext, width, height)
                    drawScene(canvas, width, height, context)
                End Sub,
                renderPadding,
                supersampleScale)
        End Sub

        Public ReadOnly Property Dpi As Single
            Get
                ' After disposal the host reports a DPI of 1.0 instead of throwing, so layout code
                ' running during teardown still gets a usable value.
                If _disposed OrElse _inner Is Nothing Then Return 1.0F
                Return _inner.Dpi
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public Sub Add(control As ControlsBase)
            ' Registration and focus are treated as errors after disposal, unlike input and render
            ' calls, which are ignored.
            ThrowIfDisposed()
            If control Is Nothing Then Throw New ArgumentNullException("control")
            _inner.Add(control)
        End Sub

        Public Sub FocusControl(control As ControlsBase)
            ThrowIfDisposed()
            ' A null control is ignored here, whereas Add throws for one.
            If control Is Nothing Then Return
            _inner.FocusControl(control)
        End Sub

        Public Sub MouseMove(e As MouseEventArgs)
            ' Null event args are dropped instead of being passed to the inner host. The same rule
            ' holds for every mouse method below.
            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseMove(e)
        End Sub

        Public Sub MouseLeave()
            If _disposed Then Return
            _inner.MouseLeave()
        End Sub

        Public Sub MouseDown(e As MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseDown(e)
        End Sub

        Public Sub MouseUp(e As MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseUp(e)
        End Sub

        Public Sub MouseWheel(e As MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseWheel(e)
        End Sub

        Public Function KeyDown(e As KeyEventArgs) As Boolean
            ' Returns False, meaning the key was not handled, both after disposal and for null
            ' args. A caller's own key handling therefore still runs.
            If _disposed Then Return False
            If e Is Nothing Then Return False
            Return _inner.KeyDown(e)
        End Function

        Public Function KeyUp(e As KeyEventArgs) As Boolean
            If _disposed Then Return False
            If e Is Nothing Then Return False
            Return _inner.KeyUp(e)
        End Function

        Public Sub Render()
            If _disposed Then Return
            _inner.Render()
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException("DRAVOLIOApplicationLayeredSceneHost")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set before the inner host is disposed, so a second Dispose call returns
            ' at once. Any exception from the inner Dispose is discarded and does not escape.
            _disposed = True
            Try
                If _inner IsNot Nothing Then _inner.Dispose()
            Catch
            End Try
        End Sub
    End Class
End Namespace
