Imports System.Runtime.InteropServices


Namespace JalriRex.Components

  ''' Applies Windows DWM (Desktop Window Manager) shadow effect to windows.
  ''' This creates beautiful, professional shadows around windows.


  ''' Simple class to add Windows shadow effect to any form

  Friend NotInheritable Class DwmShadow

    Private Sub New()
    End Sub


    ''' Shadow rendering mode - choose based on your window type.

    Friend Enum ShadowMode


      ''' Uses Windows DWM composition for modern, soft shadows.
      ''' Best for regular windows like Settings, About, help dialogs.
      ''' Can cause artifacts on popup/dropdown windows.

      SystemDwm = 0


      ''' Uses classic Windows NC area shadow (CS_DROPSHADOW).
      ''' Best for popup menus, dropdowns, autocomplete lists.
      ''' No compositor artifacts, rounded corners work correctly.

      Classic = 1


      ''' Minimal shadow mode - only uses system shadow without any animation or issues.
      ''' Perfect for popup/dropdown windows to avoid hover effects and artifacts.

      PopupSafe = 2

    End Enum


    ''' DWM shadow attribute constant

    Private Const DWMWA_NCRENDERING_POLICY As Integer = 2

    ''' DWM shadow enabled value
    Private Const DWMNCRP_ENABLED As Integer = 2


    ''' Structure for client area margins

    <StructLayout(LayoutKind.Sequential)>
    Private Structure MARGINS
      Public cxLeftWidth As Integer
      Public cxRightWidth As Integer
      Public cyTopHeight As Integer
      Public cyBottomHeight As Integer

      Public Sub New(l As Integer, r As Integer, t As Integer, b As Integer)
        cxLeftWidth = l
        cxRightWidth = r
        cyTopHeight = t
        cyBottomHeight = b
      End Sub

    End Structure


    ''' Windows API Declarations

    <DllImport("dwmapi.dll", EntryPoint:="DwmIsCompositionEnabled")>
    Private Shared Function DwmIsCompositionEnabled(ByRef pfEnabled As Boolean) As Integer
    End Function

    <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute")>
    Private Shared Function DwmSetWindowAttribute(hWnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
    End Function

    <DllImport("dwmapi.dll", EntryPoint:="DwmExtendFrameIntoClientArea")>
    Private Shared Function DwmExtendFrameIntoClientArea(hWnd As IntPtr, ByRef pMarInset As MARGINS) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr,
                                         X As Integer, Y As Integer, cx As Integer, cy As Integer,
                                         uFlags As UInteger) As Boolean
    End Function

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


    ''' Public: Enable shadow for a WinForms Form - delay-safe version
    ''' Uses current ApplyDelayMs setting for delayed application if needed

    Public Shared Sub Enable(form As Form)
      ' The lambda below captures this local. The timer callback checks the form again because it
      ' may be closed or disposed before the tick.
      Dim wForm = form
      If wForm Is Nothing OrElse wForm.IsDisposed OrElse Not wForm.IsHandleCreated Then Exit Sub

      ' Only this Form overload uses ApplyDelayMs. The IntPtr overloads apply the shadow at once.
      If ApplyDelayMs > 0 Then
        ' The timer disposes itself on its first tick, so it fires only once.
        Dim timerItem As New Timer With {.Interval = Math.Max(1, ApplyDelayMs)}
        AddHandler timerItem.Tick, Sub()
                                     timerItem.Stop()
                                     timerItem.Dispose()
                                     If wForm Is Nothing OrElse wForm.IsDisposed OrElse Not wForm.IsHandleCreated Then Exit Sub
                                     ' Mode is read when the tick runs, not when Enable was
                                     ' called. A change made during the delay therefore takes
                                     ' effect.
                                     Enable(wForm.Handle, DwmShadow.Mode)
                                   End Sub
        timerItem.Start()
      Else
        Enable(wForm.Handle, Mode)
      End If
    End Sub

    ''' Public: Enable shadow for a WinForms Form with custom delay and pulse fix
    ''' Convenient overload for specific shadow configurations

    Public Shared Sub Enable(form As Form, delayMs As Integer, enablePulseFix As Boolean)
      ' These are shared settings. They stay in force for every later Enable call in the process,
      ' not just this one.
      ApplyDelayMs = Math.Max(0, delayMs)
      UsePulseFix = enablePulseFix
      Enable(form)
    End Sub

    ''' Public: Enable shadow for any HWND using default mode


    Public Shared Sub Enable(hwnd As IntPtr)
      Enable(hwnd, Mode)
    End Sub

    ''' Public: Dedicated popup route that keeps shadow visual stack popup-safe.

    Public Shared Sub EnablePopup(form As Form)
      If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Exit Sub
      Enable(form.Handle, ShadowMode.PopupSafe)
    End Sub

    ''' Public: Popup-safe shadow for hwnd.

    Public Shared Sub EnablePopup(hwnd As IntPtr)
      If hwnd = IntPtr.Zero Then Exit Sub
      Enable(hwnd, ShadowMode.PopupSafe)
    End Sub


    ''' Public: Enable shadow with declared mode for an arbitrary HWND
    ''' Choose appropriate ShadowMode based on window type

    Public Shared Sub Enable(hwnd As IntPtr, mode As ShadowMode)
      If hwnd = IntPtr.Zero Then Return

      Select Case mode
        ' The enum value picks the shadow route. Any other value falls through to the DWM path.
        Case ShadowMode.Classic
          ' Use classic Windows class shadow (CS_DROPSHADOW)
          EnableClassicClassShadow(hwnd)

        Case ShadowMode.PopupSafe
          ' Minimal approach - only class shadow, no DWM compositing
          ' Best for popup/dropdown windows to avoid any artifacts or animations
          EnableClassicClassShadow(hwnd)
          ApplySystemRoundedCorners(hwnd)

        ' A DWM route that falls back to the class shadow is also used when composition is off.
        Case Else
          ' Use DWM composition for modern shadows
          ' Auto-fallback to classic shadow if composition is not available
          If Not IsDwmCompositionEnabled() Then
            EnableClassicClassShadow(hwnd)
            Return
          End If

          ' Enable DWM shadow rendering
          Dim policy = DWMNCRP_ENABLED
          ' Marshal.SizeOf(Integer) is 4, the byte size of the attribute value. The returned
          ' HRESULT is ignored.
          DwmSetWindowAttribute(hwnd, DWMWA_NCRENDERING_POLICY, policy, Marshal.SizeOf(GetType(Integer)))

          ' Extend frame by 1px on all edges - tricks DWM into drawing shadow
          Dim margins As New MARGINS(1, 1, 1, 1)
          DwmExtendFrameIntoClientArea(hwnd, margins)

          ' Optional: pulse NC area for stubborn windows
          If UsePulseFix Then PulseNCArea(hwnd)

          ' Additional tips for better shadow rendering on some drivers
          Dim keepRounded As Integer = 1
          TrySetAttr(hwnd, 1029, keepRounded)
          TrySetAttr(hwnd, 1030, keepRounded)


          ' Always add classic class shadow bit too (works fine with DWM as well)
          EnableClassicClassShadow(hwnd)
      End Select
    End Sub

    ''' Public: Allow system DWM rounded corners on the window (Win11+).
    ''' Safe to call on any window. Use where you want native rounded corners.

    Public Shared Sub ApplySystemRoundedCorners(form As Form)
      If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Exit Sub
      ApplySystemRoundedCorners(form.Handle)
    End Sub

    Public Shared Sub ApplySystemRoundedCorners(hwnd As IntPtr)
      If hwnd = IntPtr.Zero OrElse Not IsDwmCompositionEnabled() Then Exit Sub
      Try
        Dim DWMWCP_ROUND As Integer = 2
        ' The HRESULT is ignored. Where Windows does not support this attribute the call has no
        ' effect and raises nothing.
        DwmSetWindowAttribute(hwnd, 33, DWMWCP_ROUND, Marshal.SizeOf(GetType(Integer)))  ' DWMWA_WINDOW_CORNER_PREFERENCE
      Catch ex As Exception
        JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ApplySystemRoundedCorners")
      End Try
    End Sub


    ''' Helper: Check if DWM composition is enabled


    Private Shared Function IsDwmCompositionEnabled() As Boolean
      Try
        Dim enabled As Boolean = False
        ' A result of 0 is S_OK. If dwmapi.dll cannot be loaded, the call throws and composition
        ' is reported as off.
        Return (DwmIsCompositionEnabled(enabled) = 0) AndAlso enabled
      Catch
        Return False
      End Try
    End Function

    Private Shared Sub TrySetAttr(hwnd As IntPtr, attr As Integer, value As Integer)
      Try
        DwmSetWindowAttribute(hwnd, attr, value, Marshal.SizeOf(GetType(Integer)))
      Catch ex As Exception
        JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "TrySetAttr")
      End Try
    End Sub

    ''' Helper: Enable classic Windows shadow (CS_DROPSHADOW)
    ''' This provides guaranteed system shadow without DWM compositing


    Private Shared Sub EnableClassicClassShadow(hwnd As IntPtr)
      Try
        ' GCL_STYLE is the class style. Setting CS_DROPSHADOW on it affects every window of the
        ' same window class, not just this hwnd.
        Dim classStyle = GetClassLongPtr(hwnd, -26) ' GCL_STYLE
        Dim s = classStyle.ToInt64()
        Const CS_DROPSHADOW As Long = &H20000
        ' This writes only when the bit is missing, so repeat calls make no change.
        If (s And CS_DROPSHADOW) = 0 Then
          SetClassLongPtr(hwnd, -26, New IntPtr(s Or CS_DROPSHADOW))
        End If
      Catch ex As Exception
        JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "EnableClassicClassShadow")
      End Try
    End Sub

    ''' Helper: Force NC paint to recalc frame
    ''' Useful for stubborn windows after style changes

    Private Shared Sub PulseNCArea(hwnd As IntPtr)
      Const SWP_NOSIZE As UInteger = &H1
      Const SWP_NOMOVE As UInteger = &H2
      Const SWP_NOZORDER As UInteger = &H4
      Const SWP_FRAMECHANGED As UInteger = &H20
      Const SWP_NOACTIVATE As UInteger = &H10

      Try
        ' SWP_FRAMECHANGED makes Windows recompute the non-client frame. The other flags leave
        ' position, size, Z-order and activation as they are.
        SetWindowPos(hwnd, IntPtr.Zero, 0, 0, 0, 0,
                     SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOZORDER Or
                     SWP_FRAMECHANGED Or SWP_NOACTIVATE)
      Catch ex As Exception
        JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "PulseNCArea")
      End Try
    End Sub

    ''' Cross-compatible GetClassLongPtr wrapper


    Private Shared Function GetClassLongPtr(hWnd As IntPtr, nIndex As Integer) As IntPtr
      ' user32 exports GetClassLongPtr only in 64-bit builds. 32-bit processes must call
      ' GetClassLong.
      If IntPtr.Size = 8 Then
        Return GetClassLongPtr64(hWnd, nIndex)
      Else
        Return New IntPtr(GetClassLong32(hWnd, nIndex))
      End If
    End Function

    ''' Cross-compatible SetClassLongPtr wrapper

    Private Shared Sub SetClassLongPtr(hWnd As IntPtr, nIndex As Integer, dwNewLong As IntPtr)
      If IntPtr.Size = 8 Then
        SetClassLongPtr64(hWnd, nIndex, dwNewLong)
      Else
        ' In 32-bit processes IntPtr holds 32 bits, so ToInt32 loses nothing.
        SetClassLong32(hWnd, nIndex, dwNewLong.ToInt32())
      End If
    End Sub

    ''' Optional: milliseconds to delay shadow application (helps some GPUs/themes)

    Public Shared Property ApplyDelayMs As Integer = 0

    ''' Optional: pulse NC area after enabling (some drivers need this)

    Public Shared Property UsePulseFix As Boolean = False

    ''' Global default shadow mode; change this once to affect all subsequent Enable calls

    Public Shared Property Mode As ShadowMode = ShadowMode.SystemDwm

    ''' <summary>
    ''' This is a second name for Mode. Both read and write the same value.
    ''' </summary>
    Public Shared Property ShadowModeValue As ShadowMode
      Get
        Return Mode
      End Get
      Set(value As ShadowMode)
        Mode = value
      End Set
    End Property

  End Class

End Namespace
