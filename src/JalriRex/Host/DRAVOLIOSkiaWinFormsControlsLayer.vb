' Adapts a ControlsLayer of custom-drawn controls to a WinForms form that hosts an SKGLControl.
' Drawing and every pointer, key, text and focus event are forwarded to the layer together with
' the ThemeContext currently obtainable from the ThemeHost. When this object is disposed or no
' context is available, the event is dropped and the method returns False. It owns a
' DRAVOLIOWinFormsNativeControlSync built for the form and surface, and it ties its own disposal
' to the surface's Disposed event, so the sync is released when the control goes away even if
' nobody calls Dispose.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.Theming
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace JalriRex.Host

    Friend NotInheritable Class DRAVOLIOSkiaWinFormsControlsLayer
        Implements IDisposable

        Private ReadOnly _owner As Form
        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _host As ThemeHost
        Private ReadOnly _layer As ControlsLayer
        ''' <summary>
        ''' Created in the constructor and disposed in Dispose, so this class owns it.
        ''' </summary>
        Private ReadOnly _nativeControlSync As DRAVOLIOWinFormsNativeControlSync

        ''' <summary>
        ''' Set once by Dispose. Render and each Process method check it first, so calls made after
        ''' disposal do nothing.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' All four arguments are required. Neither the host nor the layer is disposed by this
        ''' class.
        ''' </summary>
        Public Sub New(owner As Form,
                       sk As SKGLControl,
                       sharedHost As ThemeHost,
                       controlsLayer As ControlsLayer)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If sharedHost Is Nothing Then Throw New ArgumentNullException(NameOf(sharedHost))
            If controlsLayer Is Nothing Then Throw New ArgumentNullException(NameOf(controlsLayer))

            _owner = owner
            _sk = sk
            _host = sharedHost
            _layer = controlsLayer
            _nativeControlSync = New DRAVOLIOWinFormsNativeControlSync(_owner, _sk)

            ' Subscribing to the surface's Disposed event makes this object dispose itself
            ' together with the control. Dispose removes the handler again.
            AddHandler DirectCast(_sk, Component).Disposed, AddressOf OnSkDisposed
        End Sub

        Friend ReadOnly Property Layer As ControlsLayer
            Get
                Return _layer
            End Get
        End Property

        Friend Sub Render(canvas As SKCanvas,
                          ctx As ThemeContext)
            ' Draws nothing when disposed or when the canvas or context is missing.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            _layer.Render(canvas, ctx)
        End Sub

        ''' <summary>
        ''' Pushes the layer's current snapshot to the native-control sync. It is skipped when
        ''' disposed, when there is no context, or once the owning form is gone.
        ''' </summary>
        Private Sub EnsureNativeControlRegistrationAndLayout(ctx As ThemeContext)
            If _disposed OrElse ctx Is Nothing Then Return
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return

            Dim snapshot = _layer.GetSnapshot()
            _nativeControlSync.SyncRoots(snapshot, ctx)
        End Sub

        ''' <summary>
        ''' Returns True when the event reached the layer, not whether the layer acted on it. The
        ''' other pointer and focus methods follow the same pattern.
        ''' </summary>
        Public Function ProcessMouseLeave() As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            _layer.MouseLeave(ctx)
            Return True
        End Function

        Public Function ProcessMouseMove(xPx As Integer, yPx As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            ' Pixel coordinates are passed through as floats with no DPI conversion here, e.g.
            ' (120, 45) becomes SKPoint(120, 45).
            _layer.MouseMove(ctx, New SKPoint(CSng(xPx), CSng(yPx)))
            Return True
        End Function

        Public Function ProcessMouseDown(xPx As Integer, yPx As Integer, buttonWinForms As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            ' The WinForms button value is forwarded unchanged as a raw Integer.
            _layer.MouseDown(ctx, New SKPoint(CSng(xPx), CSng(yPx)), buttonWinForms)
            Return True
        End Function

        Public Function ProcessMouseUp(xPx As Integer, yPx As Integer, buttonWinForms As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            _layer.MouseUp(ctx, New SKPoint(CSng(xPx), CSng(yPx)), buttonWinForms)
            Return True
        End Function

        Public Function ProcessMouseWheel(xPx As Integer, yPx As Integer, delta As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            _layer.MouseWheel(ctx, New SKPoint(CSng(xPx), CSng(yPx)), delta)
            Return True
        End Function

        Public Function ProcessKeyDown(keyCode As Keys) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            ' Key and text handlers instead return the layer's own Boolean, so the result reflects
            ' the layer's answer rather than mere delivery.
            Return _layer.KeyDown(ctx, keyCode)
        End Function

        Public Function ProcessKeyUp(keyCode As Keys) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.KeyUp(ctx, keyCode)
        End Function

        Public Function ProcessTextInput(text As String) As Boolean
            ' Nothing or empty text is rejected before any context is fetched.
            If _disposed OrElse String.IsNullOrEmpty(text) Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.TextInput(ctx, text)
        End Function

        Public Function ProcessHostLostFocus() As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            _layer.HostLostFocus(ctx)
            Return True
        End Function

        ''' <summary>
        ''' Any exception from the host is converted to Nothing, which every caller treats as a
        ''' reason to drop the event.
        ''' </summary>
        Private Function TryGetContext() As ThemeContext
            If _disposed Then Return Nothing
            Try
                Return _host.TryGetContext()
            Catch
                Return Nothing
            End Try
        End Function

        Private Sub OnSkDisposed(sender As Object, e As EventArgs)
            Dispose()
        End Sub

        ''' <summary>
        ''' Repeated calls, including the one that can arrive through OnSkDisposed, do nothing after
        ''' the first. Each cleanup step has its own Try, so a failure while removing the handler
        ''' still lets the sync be disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                RemoveHandler DirectCast(_sk, Component).Disposed, AddressOf OnSkDisposed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _nativeControlSync.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub
    End Class
End Namespace
