' Wraps an optionally attached float runtime so host input code can ask it about pointer ownership
' and hand it pointer, key, text and IME input without handling failures itself. Each routing call
' follows one pattern: no runtime, or no context from the ThemeHost, means not handled; otherwise
' the runtime is called with that context, and any exception is logged as a diagnostic and turned
' into False or NotHandled. AttachRuntime and ClearRuntime swap the runtime between calls, and the
' context is fetched fresh for every call instead of being cached.
Option Strict On
Option Explicit On

Imports ZenleNor.FloatRuntime
Imports ZenleNor.Theming
Imports System.Windows.Forms
Imports SkiaSharp

Namespace ZenleNor.Host

    Friend NotInheritable Class DRAVOLIOSkiaFloatInputBridge

        ''' <summary>
        ''' Supplies the context each routing call passes to the runtime; set once in the
        ''' constructor and never Nothing afterwards.
        ''' </summary>
        Private ReadOnly _host As ThemeHost
        ''' <summary>
        ''' Nothing until AttachRuntime runs and again after ClearRuntime; every method treats
        ''' Nothing as nothing to do.
        ''' </summary>
        Private _runtime As DRAVOLIOFloatRuntime

        Friend Sub New(host As ThemeHost)
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            _host = host
        End Sub

        ''' <summary>
        ''' Passing Nothing behaves the same as ClearRuntime.
        ''' </summary>
        Friend Sub AttachRuntime(runtime As DRAVOLIOFloatRuntime)
            ' 中文说明：
            ' Float 输入桥只消费已经附加到宿主上的 Runtime，不在输入阶段自行解析 Assembly 或触发 Reload。
            _runtime = runtime
        End Sub

        Friend Sub ClearRuntime()
            _runtime = Nothing
        End Sub

        ''' <summary>
        ''' With no runtime this does nothing; runtime errors are logged and swallowed so the host's
        ''' focus-loss handling carries on.
        ''' </summary>
        Friend Sub HostLostFocus()
            If _runtime Is Nothing Then Return
            Try
                _runtime.HostLostFocus()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.HostLostFocus", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "HostLostFocus")
            End Try
        End Sub

        ''' <summary>
        ''' No runtime and a throwing runtime both report False, the same answer as having no
        ''' interactive float.
        ''' </summary>
        Friend Function HasInteractiveFloat() As Boolean
            ' 中文说明：
            ' 非阻塞交互层只在可见且允许输入时生效；常驻空壳不应提前改变 Composition 指针策略。
            Try
                Return _runtime IsNot Nothing AndAlso _runtime.HasInteractiveFloat()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.HasInteractiveFloat", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "HasInteractiveFloat")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same contract as HasInteractiveFloat: no runtime or an exception yields False, and
        ''' unlike the routing methods it needs no context.
        ''' </summary>
        Friend Function HasBlockingFloat() As Boolean
            Try
                Return _runtime IsNot Nothing AndAlso _runtime.HasBlockingFloat()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.HasBlockingFloat", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "HasBlockingFloat")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' No runtime, no context and an exception all answer False, so every failure reads as the
        ''' pointer not being owned by a float.
        ''' </summary>
        Friend Function IsPointerOwnedByFloat(ptPx As SKPoint) As Boolean
            If _runtime Is Nothing Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            Try
                Return _runtime.IsPointerOwnedByFloat(ctx, ptPx)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.IsPointerOwnedByFloat", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "IsPointerOwnedByFloat")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns a structured result instead of a Boolean; every failure path maps to NotHandled,
        ''' so callers see one shape for input that was not consumed.
        ''' </summary>
        Friend Function RoutePointerMove(ptPx As SKPoint) As DRAVOLIOFloatPointerMoveRoutingResult
            If _runtime Is Nothing Then Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()

            Try
                Return _runtime.RoutePointerMove(ctx, ptPx)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.PointerMove", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RoutePointerMove")
                Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
            End Try
        End Function

        ''' <summary>
        ''' True means the runtime consumed the press; for example, with a runtime attached but
        ''' TryGetContext returning Nothing, this returns False without calling the runtime.
        ''' </summary>
        Friend Function RoutePointerDown(ptPx As SKPoint, button As MouseButtons) As Boolean
            If _runtime Is Nothing Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            Try
                Return _runtime.RoutePointerDown(ctx, ptPx, button)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.PointerDown", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RoutePointerDown")
                Return False
            End Try
        End Function

        Friend Function RoutePointerUp(ptPx As SKPoint, button As MouseButtons) As Boolean
            If _runtime Is Nothing Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            Try
                Return _runtime.RoutePointerUp(ctx, ptPx, button)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.PointerUp", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RoutePointerUp")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The wheel delta is passed to the runtime exactly as received.
        ''' </summary>
        Friend Function RoutePointerWheel(ptPx As SKPoint, delta As Integer) As Boolean
            If _runtime Is Nothing Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            Try
                Return _runtime.RoutePointerWheel(ctx, ptPx, delta)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.PointerWheel", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RoutePointerWheel")
                Return False
            End Try
        End Function

        Friend Function RouteKeyDown(keyCode As Keys) As Boolean
            If _runtime Is Nothing Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            Try
                Return _runtime.RouteKeyDown(ctx, keyCode)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.KeyDown", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RouteKeyDown")
                Return False
            End Try
        End Function

        Friend Function RouteKeyUp(keyCode As Keys) As Boolean
            If _runtime Is Nothing Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            Try
                Return _runtime.RouteKeyUp(ctx, keyCode)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.KeyUp", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RouteKeyUp")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A Nothing text is passed on as an empty string, so the runtime never receives Nothing
        ''' from here.
        ''' </summary>
        Friend Function RouteTextInput(text As String) As Boolean
            If _runtime Is Nothing Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            Try
                Return _runtime.RouteTextInput(ctx, If(text, String.Empty))
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.TextInput", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RouteTextInput")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The Message is split into its window handle, message id and two parameters, so the
        ''' runtime receives plain values; this bridge does not filter by message id.
        ''' </summary>
        Friend Function RouteWin32ImeMessage(m As Message) As Boolean
            If _runtime Is Nothing Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            Try
                Return _runtime.RouteWin32ImeMessage(ctx, m.HWnd, m.Msg, m.WParam, m.LParam)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.Win32ImeMessage", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RouteWin32ImeMessage")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Asks the host for its current context on every call; an exception from the host is
        ''' swallowed and treated like no context, which makes the caller return its not-handled
        ''' value.
        ''' </summary>
        Private Function TryGetContext() As JalriRexContext
            Try
                Return _host.TryGetContext()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.TryGetContext", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "TryGetContext")
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
