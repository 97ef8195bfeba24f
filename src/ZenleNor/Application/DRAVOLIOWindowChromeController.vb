' Manages window chrome: a soft shadow and optional edge resizing for borderless forms. The public
' wrapper and the internal wrapper both delegate every call to one controller per form. The
' controller creates its shadow host lazily and sets its mode, delay and pulse flag before
' attaching it. It then either creates and attaches a resize helper or removes the existing one.
' The resize helper subclasses the form's window and, for borderless non-maximized forms, replaces
' WM_NCHITTEST client results in the edge bands with resize codes. The options class supplies the
' presets, and Clear and Dispose release the shadow host and the resize helper.
Imports System
Imports System.Windows.Forms
Imports ZenleNor.Components

Namespace ZenleNor.Application

    ''' <summary>
    ''' Application-facing soft window chrome owner. It exposes shadow semantics and
    ''' stable window presets instead of the lower-level DRAVOLIODwmShadowHost.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowChrome
        Implements IDisposable

        Private ReadOnly _controller As DRAVOLIOWindowChromeController

        Friend Sub New(ByVal owner As Form)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            ' The class name is passed in so that an ObjectDisposedException names this wrapper.
            _controller = New DRAVOLIOWindowChromeController(owner, NameOf(DRAVOLIOApplicationWindowChrome))
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _controller.IsDisposed
            End Get
        End Property

        Public ReadOnly Property HasShadow As Boolean
            Get
                Return _controller.HasShadow
            End Get
        End Property

        ''' <summary>
        ''' Options built here keep their defaults for the settings not listed: borderless resize
        ''' on, with an 8 px grip.
        ''' </summary>
        Public Function UseSoftShadow(Optional ByVal mode As DRAVOLIOWindowShadowMode = DRAVOLIOWindowShadowMode.PopupSafe,
                                      Optional ByVal applyDelayMs As Integer = 0,
                                      Optional ByVal usePulseFix As Boolean = False) As DRAVOLIOApplicationWindowChrome
            Dim options As DRAVOLIOWindowChromeOptions = New DRAVOLIOWindowChromeOptions() With
            {
                .ShadowMode = mode,
                .ApplyDelayMs = applyDelayMs,
                .UsePulseFix = usePulseFix
            }
            Return UseSoftShadow(options)
        End Function

        Friend Function UseSoftShadow(ByVal options As DRAVOLIOWindowChromeOptions) As DRAVOLIOApplicationWindowChrome
            _controller.UseSoftShadow(options)
            ' Returns itself so calls can be chained, as in chrome.UseSoftShadow().Apply().
            Return Me
        End Function

        Public Sub Apply()
            ' Does nothing once the chrome is disposed, or before UseSoftShadow has created a
            ' shadow host.
            _controller.Apply()
        End Sub

        Public Sub Clear()
            ' Clear removes the shadow and the resize helper without disposing the chrome. A later
            ' UseSoftShadow builds both again.
            _controller.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _controller.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Internal single owner for window-level chrome. It hides the concrete shadow
    ''' component and configure/clear lifecycle from service and view code.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowChrome
        Implements IDisposable

        Private ReadOnly _controller As DRAVOLIOWindowChromeController

        ''' <summary>
        ''' The constructor is private, so instances come only from Attach, which always configures
        ''' the shadow right away.
        ''' </summary>
        Private Sub New(ByVal owner As Form)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _controller = New DRAVOLIOWindowChromeController(owner, NameOf(DRAVOLIOWindowChrome))
        End Sub

        Friend Shared Function Attach(ByVal owner As Form, Optional ByVal options As DRAVOLIOWindowChromeOptions = Nothing) As DRAVOLIOWindowChrome
            Dim chrome As DRAVOLIOWindowChrome = New DRAVOLIOWindowChrome(owner)
            ' When no options are given, the SoftRounded preset is used.
            chrome.UseSoftShadow(If(options, DRAVOLIOWindowChromeOptions.SoftRounded()))
            Return chrome
        End Function

        Friend Shared Sub Apply(ByVal owner As Form, Optional ByVal options As DRAVOLIOWindowChromeOptions = Nothing)
            ' Attaches with the given or default options but does not return the chrome.
            ' GC.KeepAlive keeps the reference reachable up to this statement.
            GC.KeepAlive(Attach(owner, options))
        End Sub

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return _controller.IsDisposed
            End Get
        End Property

        Friend ReadOnly Property HasShadow As Boolean
            Get
                Return _controller.HasShadow
            End Get
        End Property

        Friend Function UseSoftShadow(Optional ByVal mode As DRAVOLIOWindowShadowMode = DRAVOLIOWindowShadowMode.PopupSafe,
                                      Optional ByVal applyDelayMs As Integer = 0,
                                      Optional ByVal usePulseFix As Boolean = False) As DRAVOLIOWindowChrome
            Dim options As DRAVOLIOWindowChromeOptions = New DRAVOLIOWindowChromeOptions() With
                {
                    .ShadowMode = mode,
                    .ApplyDelayMs = applyDelayMs,
                    .UsePulseFix = usePulseFix
                }
            Return UseSoftShadow(options)
        End Function

        Friend Function UseSoftShadow(ByVal options As DRAVOLIOWindowChromeOptions) As DRAVOLIOWindowChrome
            _controller.UseSoftShadow(options)
            Return Me
        End Function

        Friend Sub Apply()
            _controller.Apply()
        End Sub

        Friend Sub Clear()
            _controller.Clear()
        End Sub

        Friend Shared Function ToInternalShadowMode(ByVal mode As DRAVOLIOWindowShadowMode) As DRAVOLIODwmShadow.ShadowMode
            ' Uses the controller's mapping, so the internal and public paths translate shadow
            ' modes the same way.
            Return DRAVOLIOWindowChromeController.ToInternalShadowMode(mode)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _controller.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Single owner of one form's shadow host and resize helper. Only UseSoftShadow throws after
    ''' disposal. Apply returns quietly, Clear still runs its cleanup, and a second Dispose does
    ''' nothing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowChromeController
        Implements IDisposable

        Private ReadOnly _owner As Form
        ''' <summary>
        ''' Used only as the object name in ObjectDisposedException. A blank name falls back to the
        ''' controller's own class name.
        ''' </summary>
        Private ReadOnly _disposedOwnerName As String
        ''' <summary>
        ''' Created on first use and set back to Nothing by Clear. The next UseSoftShadow then
        ''' creates a new host.
        ''' </summary>
        Private _shadowHost As DRAVOLIODwmShadowHost
        Private _borderlessResize As DRAVOLIOBorderlessResizeController
        Private _disposed As Boolean

        Friend Sub New(ByVal owner As Form, ByVal disposedOwnerName As String)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _owner = owner
            _disposedOwnerName = If(String.IsNullOrWhiteSpace(disposedOwnerName),
                                    NameOf(DRAVOLIOWindowChromeController),
                                    disposedOwnerName)
        End Sub

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Friend ReadOnly Property HasShadow As Boolean
            Get
                ' Reports a shadow only when a host exists and that host says it is attached.
                Return _shadowHost IsNot Nothing AndAlso _shadowHost.IsAttached
            End Get
        End Property

        Friend Sub UseSoftShadow(ByVal options As DRAVOLIOWindowChromeOptions)
            ThrowIfDisposed()
            ' Null options mean the SoftRounded preset.
            Dim resolvedOptions As DRAVOLIOWindowChromeOptions = If(options, DRAVOLIOWindowChromeOptions.SoftRounded())
            EnsureShadowHost()
            _shadowHost.Mode = ToInternalShadowMode(resolvedOptions.ShadowMode)
            ' A negative delay is clamped to zero, so -50 becomes 0. Repeated calls reuse the same
            ' host and only update its settings before attaching again.
            _shadowHost.ApplyDelayMs = Math.Max(0, resolvedOptions.ApplyDelayMs)
            _shadowHost.UsePulseFix = resolvedOptions.UsePulseFix
            _shadowHost.Attach()
            ' Resize setup runs after the shadow is attached and uses the same resolved options.
            ConfigureBorderlessResize(resolvedOptions)
        End Sub

        Friend Sub Apply()
            If _disposed OrElse _shadowHost Is Nothing Then Exit Sub
            _shadowHost.Apply()
        End Sub

        Friend Sub Clear()
            ' Any exception from disposing the host is swallowed as diagnostic-only. The Finally
            ' block still clears the field, so a host that failed to dispose is never reused.
            If _shadowHost IsNot Nothing Then
                Try
                    _shadowHost.Dispose()
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                                                   category:=ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                Finally
                    _shadowHost = Nothing
                End Try
            End If

            ' The resize helper is cleared whether or not a shadow host existed.
            ClearBorderlessResize()
        End Sub

        Private Sub ConfigureBorderlessResize(ByVal options As DRAVOLIOWindowChromeOptions)
            ' Resize is removed when it is disabled. The next check removes it when the form has a
            ' border, so only forms whose border style is None get resize hit-testing.
            If options Is Nothing OrElse Not options.EnableBorderlessResize Then
                ClearBorderlessResize()
                Exit Sub
            End If

            If _owner.FormBorderStyle <> FormBorderStyle.None Then
                ClearBorderlessResize()
                Exit Sub
            End If

            ' A helper that is no longer attached is replaced, not reused. This covers one that
            ' disposed itself when the form closed, since Attach on a disposed helper does
            ' nothing.
            If _borderlessResize Is Nothing OrElse Not _borderlessResize.IsAttached Then
                _borderlessResize = New DRAVOLIOBorderlessResizeController(_owner, options.BorderlessResizeGripPx)
            Else
                _borderlessResize.GripPx = options.BorderlessResizeGripPx
            End If
            ' Attach returns early on a helper that is already attached, so calling it again after
            ' a grip update is harmless.
            _borderlessResize.Attach()
        End Sub

        Private Sub ClearBorderlessResize()
            If _borderlessResize Is Nothing Then Exit Sub
            Try
                _borderlessResize.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                                               category:=ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Finally
                _borderlessResize = Nothing
            End Try
        End Sub

        Private Sub EnsureShadowHost()
            If _shadowHost Is Nothing Then
                _shadowHost = New DRAVOLIODwmShadowHost(_owner)
            End If
        End Sub

        ' Translates app-facing chrome mode into the internal DWM shadow component enum.
        Friend Shared Function ToInternalShadowMode(ByVal mode As DRAVOLIOWindowShadowMode) As DRAVOLIODwmShadow.ShadowMode
            Select Case mode
                Case DRAVOLIOWindowShadowMode.SystemDwm
                    Return DRAVOLIODwmShadow.ShadowMode.SystemDwm
                Case DRAVOLIOWindowShadowMode.Classic
                    Return DRAVOLIODwmShadow.ShadowMode.Classic
                ' Any value other than SystemDwm or Classic, including PopupSafe itself, maps to
                ' PopupSafe.
                Case Else
                    Return DRAVOLIODwmShadow.ShadowMode.PopupSafe
            End Select
        End Function

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(_disposedOwnerName)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            ' The flag is set before Clear runs, so a second Dispose returns at once and any later
            ' UseSoftShadow throws.
            _disposed = True
            Clear()
        End Sub
    End Class

    ''' <summary>
    ''' Subclasses a form's window handle to turn its client-area edges into resize areas. It
    ''' follows handle re-creation through form events and disposes itself when the form closes.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOBorderlessResizeController
        Inherits NativeWindow
        Implements IDisposable

        ''' <summary>
        ''' These are the Win32 WM_NCHITTEST message id and the hit-test result codes it can return.
        ''' </summary>
        Private Const WM_NCHITTEST As Integer = &H84
        Private Const HTCLIENT As Integer = 1
        Private Const HTLEFT As Integer = 10
        Private Const HTRIGHT As Integer = 11
        Private Const HTTOP As Integer = 12
        Private Const HTTOPLEFT As Integer = 13
        Private Const HTTOPRIGHT As Integer = 14
        Private Const HTBOTTOM As Integer = 15
        Private Const HTBOTTOMLEFT As Integer = 16
        Private Const HTBOTTOMRIGHT As Integer = 17

        Private ReadOnly _form As Form
        ''' <summary>
        ''' Always kept between 4 and 24 by NormalizeGrip.
        ''' </summary>
        Private _gripPx As Integer
        Private _attached As Boolean
        Private _disposed As Boolean

        Friend Sub New(ByVal form As Form, ByVal gripPx As Integer)
            If form Is Nothing Then Throw New ArgumentNullException(NameOf(form))
            _form = form
            _gripPx = NormalizeGrip(gripPx)
        End Sub

        Friend ReadOnly Property IsAttached As Boolean
            Get
                ' Reads False after Dispose, even though Detach has already cleared _attached.
                Return _attached AndAlso Not _disposed
            End Get
        End Property

        Friend Property GripPx As Integer
            Get
                Return _gripPx
            End Get
            Set(ByVal value As Integer)
                _gripPx = NormalizeGrip(value)
            End Set
        End Property

        Friend Sub Attach()
            If _disposed OrElse _attached Then Exit Sub
            ' The flag is set before hooking, so a second Attach call cannot subscribe the
            ' handlers twice.
            _attached = True
            AddHandler _form.HandleCreated, AddressOf OnHandleCreated
            AddHandler _form.HandleDestroyed, AddressOf OnHandleDestroyed
            AddHandler _form.FormClosed, AddressOf OnFormClosed
            ' If the form has no handle yet, the handle is assigned later by OnHandleCreated.
            If _form.IsHandleCreated AndAlso Not _form.IsDisposed Then AssignHandle(_form.Handle)
        End Sub

        Friend Sub Detach()
            If Not _attached Then Exit Sub
            _attached = False

            Try
                ' The handle is released first so that no more messages reach WndProc. Each event
                ' is then unhooked in its own Try, so one failure does not leave the other
                ' handlers subscribed.
                ReleaseHandle()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                ' Handle can already be detached during shutdown.
            End Try

            Try
                RemoveHandler _form.HandleCreated, AddressOf OnHandleCreated
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try
            Try
                RemoveHandler _form.HandleDestroyed, AddressOf OnHandleDestroyed
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try
            Try
                RemoveHandler _form.FormClosed, AddressOf OnFormClosed
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If _disposed OrElse m.Msg <> WM_NCHITTEST Then
                MyBase.WndProc(m)
                Exit Sub
            End If

            ' Default processing runs first. Only a plain HTCLIENT answer is replaced, so codes
            ' the default handler already produced, such as caption or border areas, are kept.
            MyBase.WndProc(m)
            If m.Result.ToInt64() <> HTCLIENT Then Exit Sub
            If Not ShouldProvideResizeHitTest() Then Exit Sub

            ' The message's LParam packs the cursor's screen coordinates. They are converted to
            ' client coordinates before the edge bands are tested.
            Dim screenPoint As Point = DecodeScreenPoint(m.LParam)
            Dim clientPoint As Point = _form.PointToClient(screenPoint)
            Dim hit As Integer = ResolveHitTest(clientPoint)
            If hit <> HTCLIENT Then m.Result = New IntPtr(hit)
        End Sub

        Private Function ShouldProvideResizeHitTest() As Boolean
            If _form Is Nothing OrElse _form.IsDisposed Then Return False
            If _form.FormBorderStyle <> FormBorderStyle.None Then Return False
            ' Maximized, disabled or zero-size forms keep the default hit-test result.
            If _form.WindowState = FormWindowState.Maximized Then Return False
            If Not _form.Enabled Then Return False
            If _form.ClientSize.Width <= 0 OrElse _form.ClientSize.Height <= 0 Then Return False
            Return True
        End Function

        Private Function ResolveHitTest(ByVal clientPoint As Point) As Integer
            Dim width As Integer = _form.ClientSize.Width
            Dim height As Integer = _form.ClientSize.Height
            ' The grip is limited to half of the smaller client side, but never below 1. For a
            ' 10x10 client with an 8 px grip, the grip becomes 5. For a 1x1 client, it becomes 1.
            Dim grip As Integer = Math.Min(_gripPx, Math.Max(1, Math.Min(width, height) \ 2))
            Dim left As Boolean = clientPoint.X >= 0 AndAlso clientPoint.X < grip
            ' With a width of 400 and a grip of 8, the right band covers X from 392 to 400. The
            ' left band covers X from 0 to 7.
            Dim right As Boolean = clientPoint.X <= width AndAlso clientPoint.X >= width - grip
            Dim top As Boolean = clientPoint.Y >= 0 AndAlso clientPoint.Y < grip
            Dim bottom As Boolean = clientPoint.Y <= height AndAlso clientPoint.Y >= height - grip

            ' Corners are checked before single edges, so a point in two bands gets the diagonal
            ' resize code.
            If top AndAlso left Then Return HTTOPLEFT
            If top AndAlso right Then Return HTTOPRIGHT
            If bottom AndAlso left Then Return HTBOTTOMLEFT
            If bottom AndAlso right Then Return HTBOTTOMRIGHT
            If left Then Return HTLEFT
            If right Then Return HTRIGHT
            If top Then Return HTTOP
            If bottom Then Return HTBOTTOM
            Return HTCLIENT
        End Function

        Private Sub OnHandleCreated(ByVal sender As Object, ByVal e As EventArgs)
            If _disposed OrElse Not _attached OrElse _form Is Nothing OrElse _form.IsDisposed Then Exit Sub
            ' Re-subclasses the new handle whenever the form recreates its window, as long as the
            ' helper is still attached and not disposed.
            AssignHandle(_form.Handle)
        End Sub

        Private Sub OnHandleDestroyed(ByVal sender As Object, ByVal e As EventArgs)
            Try
                ' Drops the subclass when the handle goes away. Exceptions are swallowed as
                ' native-interop errors.
                ReleaseHandle()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try
        End Sub

        Private Sub OnFormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
            ' A closed form disposes the helper. Its IsAttached then reads False, so the
            ' controller builds a new helper the next time it configures resize.
            Dispose()
        End Sub

        Private Shared Function NormalizeGrip(ByVal value As Integer) As Integer
            ' Zero or a negative grip means the default of 8. Other values are clamped to 4..24,
            ' so 2 becomes 4 and 30 becomes 24.
            If value <= 0 Then Return 8
            Return Math.Max(4, Math.Min(24, value))
        End Function

        Private Shared Function DecodeScreenPoint(ByVal lParam As IntPtr) As Point
            Dim raw As Long = lParam.ToInt64()
            Dim x As Integer = ToSignedWord(raw And &HFFFF)
            ' The low 16 bits hold X and the next 16 bits hold Y. Each is read as a signed value,
            ' because screen coordinates can be negative on multi-monitor layouts.
            Dim y As Integer = ToSignedWord((raw >> 16) And &HFFFF)
            Return New Point(x, y)
        End Function

        Private Shared Function ToSignedWord(ByVal value As Long) As Integer
            Dim raw As Integer = CInt(value And &HFFFF)
            ' Values of 0x8000 and above are wrapped to negative numbers. For example, 0xFFFF
            ' becomes -1 and 0xFFF6 becomes -10.
            If raw >= &H8000 Then raw -= &H10000
            Return raw
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            ' Marking the helper disposed first makes WndProc pass every message straight through
            ' while Detach runs.
            _disposed = True
            Detach()
        End Sub
    End Class

    ''' <summary>
    ''' The property defaults match the SoftRounded preset.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowChromeOptions
        Friend Property ShadowMode As DRAVOLIOWindowShadowMode = DRAVOLIOWindowShadowMode.PopupSafe
        Friend Property ApplyDelayMs As Integer = 0
        Friend Property UsePulseFix As Boolean = False
        Friend Property EnableBorderlessResize As Boolean = True
        Friend Property BorderlessResizeGripPx As Integer = 8

        Friend Shared Function SoftRounded() As DRAVOLIOWindowChromeOptions
            Return New DRAVOLIOWindowChromeOptions() With
                {
                    .ShadowMode = DRAVOLIOWindowShadowMode.PopupSafe,
                    .ApplyDelayMs = 0,
                    .UsePulseFix = False,
                    .EnableBorderlessResize = True,
                    .BorderlessResizeGripPx = 8
                }
        End Function

        ''' <summary>
        ''' Same as SoftRounded except that it uses the SystemDwm shadow mode.
        ''' </summary>
        Friend Shared Function SystemDwm() As DRAVOLIOWindowChromeOptions
            Return New DRAVOLIOWindowChromeOptions() With
                {
                    .ShadowMode = DRAVOLIOWindowShadowMode.SystemDwm,
                    .ApplyDelayMs = 0,
                    .UsePulseFix = False,
                    .EnableBorderlessResize = True,
                    .BorderlessResizeGripPx = 8
                }
        End Function

        Friend Shared Function LayeredDialog() As DRAVOLIOWindowChromeOptions
            Dim options As DRAVOLIOWindowChromeOptions = SoftRounded()
            ' Same as SoftRounded except that borderless resize is disabled. UseSoftShadow with
            ' this preset removes any resize helper that is already attached.
            options.EnableBorderlessResize = False
            Return options
        End Function
    End Class

End Namespace
