' Internal contract through which float content receives routed input. It covers hit testing;
' pointer move, down, up and wheel; key down and up; text; and raw Win32 IME messages. Every
' method receives the theme context, and pointer positions are given in pixels. Every method
' except PointerMoveFloat returns a Boolean.
Imports System.Windows.Forms
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime

  Friend Interface IMASFloatRoutedInputContent

    ''' <summary>
    ''' Takes the bounds as well as the point; the other pointer methods receive only the point.
    ''' </summary>
    Function HitTestFloat(ByVal ctx As Theming.JalriRexContext,
                          ByVal boundsPx As SKRect,
                          ByVal ptPx As SKPoint) As Boolean

    Sub PointerMoveFloat(ByVal ctx As Theming.JalriRexContext,
                         ByVal ptPx As SKPoint)

    Function PointerDownFloat(ByVal ctx As Theming.JalriRexContext,
                              ByVal ptPx As SKPoint,
                              ByVal button As MouseButtons) As Boolean

    Function PointerUpFloat(ByVal ctx As Theming.JalriRexContext,
                            ByVal ptPx As SKPoint,
                            ByVal button As MouseButtons) As Boolean

    Function PointerWheelFloat(ByVal ctx As Theming.JalriRexContext,
                               ByVal ptPx As SKPoint,
                               ByVal delta As Integer) As Boolean

    Function KeyDownFloat(ByVal ctx As Theming.JalriRexContext,
                          ByVal keyCode As Keys) As Boolean

    Function KeyUpFloat(ByVal ctx As Theming.JalriRexContext,
                        ByVal keyCode As Keys) As Boolean

    Function TextInputFloat(ByVal ctx As Theming.JalriRexContext,
                            ByVal text As String) As Boolean

    Function Win32ImeMessageFloat(ByVal ctx As Theming.JalriRexContext,
                                  ByVal hwnd As IntPtr,
                                  ByVal message As Integer,
                                  ByVal wParam As IntPtr,
                                  ByVal lParam As IntPtr) As Boolean

  End Interface

End Namespace
