' Internal contract that passes raw Win32 IME messages to a control. The window handle, message
' id, wParam and lParam are passed unchanged, and the control returns a Boolean.
Imports System.ComponentModel

Namespace ZenleNor.Controls

  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Interface IMASTextInputControl

    Function ProcessWin32ImeMessage(ByVal hwnd As IntPtr,
                                    ByVal message As Integer,
                                    ByVal wParam As IntPtr,
                                    ByVal lParam As IntPtr) As Boolean

  End Interface

End Namespace
