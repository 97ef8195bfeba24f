' Adds a drop shadow, and optionally rounded corners, to native windows through DWM and user32
' calls. The Enable and EnablePopup overloads validate a Form or handle and then pass through
' Enable(hwnd, mode), which picks a path by mode. All paths set the class drop-shadow bit, and
' only the default path also changes DWM rendering settings. Mode, ApplyDelayMs and UsePulseFix
' are shared process-wide state. Only the Form overload reads the delay, so changing these values
' changes what later calls do. Failures in the wrapped native calls are handed to the exception
' silencer instead of being thrown.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIODwmShadow
        Private Const DWMWA_NCRENDERING_POLICY As Integer = 2
        Private Const DWMNCRP_ENABLED As Integer = 2

        ''' <summary>
        ''' Sequential layout keeps the four fields in the left, right, top, bottom order that the
        ''' native call reads.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Private Structure MARGINS
            Friend cxLeftWidth As Integer
            Friend cxRightWidth As Integer
            Friend cyTopHeight As Integer
            Friend cyBottomHeight As Integer

            Friend Sub New(l As Integer, r As Integer, t As Integer, b As Integer)
                cxLeftWidth = l
                cxRightWidth = r
                cyTopHeight = t
                cyBottomHeight = b
            End Sub
        End Structure

        <DllImport("dwmapi.dll")>
        Private Shared Function DwmIsCompositionEnabled(ByRef pfEnabled As Boolean) As Integer
        End Function

        <DllImport("dwmapi.dll")>
        Private Shared Function DwmSetWindowAttribute(
        hWnd As IntPtr,
        dwAttribute As Integer,
        ByRef pvAttribute As Integer,
        cbAttribute As Integer) As Integer
        End Function

        <DllImport("dwmapi.dll")>
        Private Shared Function DwmExtendFrameIntoClientArea(
        hWnd As IntPtr,
        ByRef pMarInset As MARGINS) As Integer
        End Function

        <DllImport("user32.dll")>
        Private Shared Function SetWindowPos(
        hWnd As IntPtr,
        hWndInsertAfter As IntPtr,
        X As Integer,
        Y As Integer,
        cx As Integer,
        cy As Integer,
        uFlags As UInteger) As Boolean
        End Function

        ''' <summary>
        ''' On 64-bit the Ptr entry points are called, while 32-bit user32 exports only the non-Ptr
        ''' forms. The helpers at the end pick between them by IntPtr.Size.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="GetClassLong")>
        Private Shared Function GetClassLong32(hWnd As IntPtr, nIndex As Integer) As Integer
        End Function

        <DllImport("user32.dll", EntryPoint:="GetClassLongPtr")>
        Private Shared Function GetClassLongPtr64(hWnd As IntPtr, nIndex As Integer) As IntPtr
        End Function

        <DllImport("user32.dll", EntryPoint:="SetClassLong")>
        Private Shared Function SetClassLong32(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
        End Function

        <DllImport("user32.dll", EntryPoint:="SetClassLongPtr")>
        Private Shared Function SetClassLongPtr64(hWnd As IntPtr, nIndex As Integer, dwNewLong As IntPtr) As IntPtr
        End Function

        Private Sub New()
        End Sub

        ''' <summary>
        ''' These are process-wide. DRAVOLIODwmShadowHost.Apply overwrites them, which changes later
        ''' Enable(form) calls.
        ''' </summary>
        Friend Shared Property ApplyDelayMs As Integer = 0
        ''' <summary>
        ''' Read only on the default DWM path in Enable(hwnd, mode).
        ''' </summary>
        Friend Shared Property UsePulseFix As Boolean = False
        Friend Enum ShadowMode
            SystemDwm = 0
            Classic = 1
            ''' <summary>
            ''' Dành cho Popup/Overlay cần shadow cổ điển ổn định nhưng vẫn giữ bo góc chuẩn.
            ''' </summary>
            PopupSafe = 2
        End Enum
        ''' <summary>
        ''' The default used by Enable(form) and Enable(hwnd). Enable(hwnd, mode) ignores it in
        ''' favor of its own parameter.
        ''' </summary>
        Friend Shared Property Mode As ShadowMode = ShadowMode.SystemDwm
        Friend Shared Property ShadowModeValue As ShadowMode
            Get
                Return Mode
            End Get
            Set(value As ShadowMode)
                Mode = value
            End Set
        End Property

        ''' <summary>
        ''' With a positive delay, a timer fires once, because it stops and disposes itself on its
        ''' first tick. The form is then checked again, since it may have closed in the meantime.
        ''' Mode is read when the timer fires, not when Enable is called, so a change made during
        ''' the delay takes effect.
        ''' </summary>
        Friend Shared Sub Enable(form As Form)
            If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Return

            If ApplyDelayMs > 0 Then

                Dim timer As New Timer With {.Interval = Math.Max(1, ApplyDelayMs)}
                AddHandler timer.Tick, Sub(s, e)
                                           timer.Stop()
                                           timer.Dispose()

                                           If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Return

                                           Enable(form.Handle, Mode)
                                       End Sub
                timer.Start()
            Else
                Enable(form.Handle, Mode)
            End If
        End Sub

        ''' <summary>
        ''' Overwrites the shared delay and pulse settings before applying, so these values also
        ''' stay in effect for every later Enable call.
        ''' </summary>
        Friend Shared Sub Enable(form As Form, delayMs As Integer, enablePulseFix As Boolean)
            ApplyDelayMs = Math.Max(0, delayMs)
            UsePulseFix = enablePulseFix
            Enable(form)
        End Sub

        Friend Shared Sub Enable(hwnd As IntPtr)
            Enable(hwnd, Mode)
        End Sub

        Friend Shared Sub EnablePopup(form As Form)
            If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Return
            Enable(form.Handle, ShadowMode.PopupSafe)
        End Sub

        Friend Shared Sub EnablePopup(hwnd As IntPtr)
            If hwnd = IntPtr.Zero Then Return
            Enable(hwnd, ShadowMode.PopupSafe)
        End Sub

        ''' <summary>
        ''' Classic sets only the class shadow bit. PopupSafe adds rounded corners on top of that.
        ''' The default path falls back to Classic when composition is off; otherwise it sets the
        ''' rendering policy, extends the frame and sets further attributes.
        ''' </summary>
        Friend Shared Sub Enable(hwnd As IntPtr, mode As ShadowMode)
            If hwnd = IntPtr.Zero Then Return

            Select Case mode
                Case ShadowMode.Classic
                    EnableClassicClassShadow(hwnd)

                Case ShadowMode.PopupSafe
                    EnableClassicClassShadow(hwnd)
                    ApplySystemRoundedCorners(hwnd)

                Case Else
                    If Not IsDwmCompositionEnabled() Then
                        EnableClassicClassShadow(hwnd)
                        Return
                    End If

                    Dim pol As Integer = DWMNCRP_ENABLED
                    DwmSetWindowAttribute(hwnd, DWMWA_NCRENDERING_POLICY, pol, Marshal.SizeOf(GetType(Integer)))

                    ' Extends the DWM frame by one pixel on each side.
                    Dim mar As New MARGINS(1, 1, 1, 1)
                    DwmExtendFrameIntoClientArea(hwnd, mar)

                    If UsePulseFix Then
                        PulseNCArea(hwnd)
                    End If

                    ' Set through TrySetAttr, so a failure on either attribute is swallowed
                    ' without stopping the rest of the path.
                    Dim enabled As Integer = 1
                    TrySetAttr(hwnd, 1029, enabled)
                    TrySetAttr(hwnd, 1030, enabled)
                    ' The DWM path still ends by setting the class shadow bit, so both shadow
                    ' sources are requested.
                    EnableClassicClassShadow(hwnd)
            End Select

        End Sub

        Friend Shared Sub ApplySystemRoundedCorners(form As Form)
            If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Return
            ApplySystemRoundedCorners(form.Handle)
        End Sub

        ''' <summary>
        ''' Does nothing when composition is unavailable. A failed native call returns an error code
        ''' that is ignored, and only thrown exceptions reach the silencer.
        ''' </summary>
        Friend Shared Sub ApplySystemRoundedCorners(hwnd As IntPtr)
            If hwnd = IntPtr.Zero OrElse Not IsDwmCompositionEnabled() Then Return

            Try

                Dim rounded As Integer = 2
                DwmSetWindowAttribute(
                    hwnd,
                    33,
                    rounded,
                    Marshal.SizeOf(GetType(Integer)))

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try
        End Sub

        ''' <summary>
        ''' True only when the call succeeds with a zero result and reports composition as on. An
        ''' exception, such as a missing dwmapi.dll, counts as disabled.
        ''' </summary>
        Private Shared Function IsDwmCompositionEnabled() As Boolean
            Try
                Dim enabled As Boolean = False
                Return (DwmIsCompositionEnabled(enabled) = 0) AndAlso enabled

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
                Return False
            End Try
        End Function

        Private Shared Sub TrySetAttr(hwnd As IntPtr, attr As Integer, value As Integer)
            Try
                DwmSetWindowAttribute(hwnd, attr, value, Marshal.SizeOf(GetType(Integer)))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Writes only when the bit is clear, so repeated calls leave the value untouched. Class
        ''' values belong to the window class, so the change reaches every window of that class.
        ''' </summary>
        Private Shared Sub EnableClassicClassShadow(hwnd As IntPtr)
            ' CS_DROPSHADOW
            Try
                Dim style As Long = GetClassLongPtr(hwnd, -26).ToInt64()
                If (style And 131072L) = 0 Then
                    SetClassLongPtr(hwnd, -26, New IntPtr(style Or 131072L))
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try
        End Sub

        Private Shared Sub PulseNCArea(hwnd As IntPtr)
            Try
                ' A zero-size, zero-position call whose flag set &H37 is passed as is, used to
                ' make the window's non-client area refresh.
                SetWindowPos(hwnd, IntPtr.Zero, 0, 0, 0, 0, &H37UI)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The 32-bit result is widened into an IntPtr, so the caller's ToInt64 works the same on
        ''' both bitnesses.
        ''' </summary>
        Private Shared Function GetClassLongPtr(hWnd As IntPtr, nIndex As Integer) As IntPtr
            If IntPtr.Size = 8 Then
                Return GetClassLongPtr64(hWnd, nIndex)
            Else
                Return New IntPtr(GetClassLong32(hWnd, nIndex))
            End If
        End Function

        Private Shared Sub SetClassLongPtr(hWnd As IntPtr, nIndex As Integer, dwNewLong As IntPtr)
            If IntPtr.Size = 8 Then
                SetClassLongPtr64(hWnd, nIndex, dwNewLong)
            Else
                SetClassLong32(hWnd, nIndex, dwNewLong.ToInt32())
            End If
        End Sub

    End Class


End Namespace
