' Connects a WinForms Form and its SKGLControl to a ControlsLayer. Each Render first synchronizes
' native WinForms child controls through DRAVOLIOWinFormsNativeControlSync, and then lets the
' layer draw. The sync is skipped, with a diagnostics count, when nothing is registered and the
' layer reports that it cannot contain native hosts. Input methods fetch the context from the
' ThemeHost and forward pixel coordinates, keys or text to the layer, returning False when
' disposed or when no context is available. Disposal follows the SKGLControl's Disposed event and
' releases only the native sync and the event subscription, not the host or the layer.
Imports System
Imports System.Windows.Forms
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Host

    ''' <summary>
    ''' Optional WinForms-hosted owner of DRAVOLIO controls.
    ''' 
    ''' WHY THIS EXISTS:
    ''' ThemeHost, DPI, FontRegistry, ControlsLayer, and standalone TooltipLayer are
    ''' framework infrastructure. Only this class knows that the hosting form is a
    ''' WinForms Form + SKGLControl.
    ''' 
    ''' DO NOT DELETE:
    ''' Keep this as the single WinForms adapter while DRAVOLIO Platform can also be hosted
    ''' by CustomWin or WPF later.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaWinFormsControlsLayer
        Implements IDisposable

        ''' <summary>
        ''' The form is checked for disposal before each native sync.
        ''' </summary>
        Private ReadOnly _owner As Form
        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _host As ThemeHost
        Private ReadOnly _layer As ControlsLayer
        ''' <summary>
        ''' Created and owned here, and released in Dispose.
        ''' </summary>
        Private ReadOnly _nativeControlSync As DRAVOLIOWinFormsNativeControlSync

        ''' <summary>
        ''' Set once in Dispose. Every entry point checks it first, so calls after disposal become
        ''' no-ops returning False.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub New(owner As Form, sk As SKGLControl, sharedHost As ThemeHost, controlsLayer As ControlsLayer)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If sharedHost Is Nothing Then Throw New ArgumentNullException(NameOf(sharedHost))
            If controlsLayer Is Nothing Then Throw New ArgumentNullException(NameOf(controlsLayer))

            _owner = owner
            _sk = sk
            _host = sharedHost
            _layer = controlsLayer
            _nativeControlSync = New DRAVOLIOWinFormsNativeControlSync(_owner, _sk)

            ' Subscribing ties this adapter's lifetime to the surface control, so disposing the
            ' control tears the adapter down as well.
            AddHandler _sk.Disposed, AddressOf OnSkDisposed
        End Sub

        ''' <summary>
        ''' Returns the same instance that was passed to the constructor.
        ''' </summary>
        Friend ReadOnly Property Layer As ControlsLayer
            Get
                Return _layer
            End Get
        End Property

        '── Render ──

        Friend Sub Render(canvas As SKCanvas, ctx As JalriRexContext)
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return

            ' Native controls are positioned before the layer draws, so their layout matches the
            ' frame being rendered.
            EnsureNativeControlRegistrationAndLayout(ctx)
            Call _layer.Render(canvas, ctx)
        End Sub

        Private Sub EnsureNativeControlRegistrationAndLayout(ctx As JalriRexContext)
            If _disposed Then Return
            If ctx Is Nothing Then Return
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return
            ' This fast path avoids taking a snapshot on every frame when no native control has
            ' been registered and the layer reports that none can exist.
            If Not _nativeControlSync.HasRegisteredNativeControls AndAlso Not _layer.MayContainWinFormsNativeControlHostsInternal() Then
                DRAVOLIOFrameDiagnostics.RecordNativeControlSyncSkipped()
                Return
            End If

            ' The sync receives a snapshot of the root controls rather than the live collection.
            Dim roots As DRAVOLIOControlBase() = _layer.GetSnapshot()

            '   Bind native WinForms child controls hosted by DRAVOLIO custom controls, then
            '   let the segmented native-sync coordinator own native message gates and
            '   direct native layout.
            _nativeControlSync.SyncRoots(roots, ctx)

            ' Counted only when the sync actually ran, as the counterpart of the skipped counter
            ' above.
            DRAVOLIOFrameDiagnostics.RecordNativeControlSyncExecuted()
        End Sub

        '── UI Event Forwarding ──

        Friend Function ProcessMouseLeave() As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.MouseLeave(ctx)
        End Function

        Friend Function ProcessMouseMove(xPx As Integer, yPx As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            ' Integer pixel coordinates are passed as SKPoint floats without any DPI conversion.
            Return _layer.MouseMove(ctx, New SkiaSharp.SKPoint(CSng(xPx), CSng(yPx)))
        End Function

        Friend Function ProcessMouseDown(xPx As Integer, yPx As Integer, buttonWinForms As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            ' The WinForms button value is forwarded unchanged as an integer.
            Return _layer.MouseDown(ctx, New SkiaSharp.SKPoint(CSng(xPx), CSng(yPx)), buttonWinForms)
        End Function

        Friend Function ProcessMouseUp(xPx As Integer, yPx As Integer, buttonWinForms As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.MouseUp(ctx, New SkiaSharp.SKPoint(CSng(xPx), CSng(yPx)), buttonWinForms)
        End Function

        Friend Function ProcessMouseWheel(xPx As Integer, yPx As Integer, delta As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.MouseWheel(ctx, New SkiaSharp.SKPoint(CSng(xPx), CSng(yPx)), delta)
        End Function

        Friend Function ProcessKeyDown(keyCode As Keys) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.KeyDown(ctx, keyCode)
        End Function

        Friend Function ProcessKeyUp(keyCode As Keys) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.KeyUp(ctx, keyCode)
        End Function

        Friend Function ProcessTextInput(text As String) As Boolean
            If _disposed Then Return False
            ' Null or empty text is not forwarded and reports False.
            If String.IsNullOrEmpty(text) Then Return False

            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            Return _layer.TextInput(ctx, text)
        End Function

        Friend Function ProcessHostLostFocus() As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            ' Once a context exists, this reports True whatever the layer does with the lost
            ' focus.
            _layer.HostLostFocus(ctx)
            Return True
        End Function

        ''' <summary>
        ''' Exceptions from the host are swallowed as native interop failures and turned into
        ''' Nothing. Input handlers therefore return False instead of throwing into WinForms.
        ''' </summary>
        Private Function TryGetContext() As JalriRexContext
            If _disposed Then Return Nothing
            Try
                Return _host.TryGetContext()
            Catch ex As Exception
                Call ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, NameOf(TryGetContext))
                Return Nothing
            End Try
        End Function

        '── Lifecycle ──

        Private Sub OnSkDisposed(sender As Object, e As EventArgs)
            ' Dispose is idempotent, so an explicit Dispose followed by the control's Disposed
            ' event is harmless.
            Call Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Set before cleanup so that a re-entrant call returns at the guard above.
            _disposed = True

            Try
                ' The unsubscribe and the sync disposal are guarded separately, so a failure in
                ' the first still lets the second run.
                RemoveHandler _sk.Disposed, AddressOf OnSkDisposed
            Catch ex As Exception
                Call ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                Call _nativeControlSync.Dispose()
            Catch ex As Exception
                Call ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, NameOf(Dispose))
            End Try

        End Sub

    End Class

End Namespace
