' Contract for a text input control that receives raw Win32 IME messages as window handle, message
' id, wParam and lParam, returning a Boolean.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Public Interface IMASTextInputControl
    Function ProcessWin32ImeMessage(hwnd As IntPtr,
                                    message As Integer,
                                    wParam As IntPtr,
                                    lParam As IntPtr) As Boolean
End Interface
End Namespace
