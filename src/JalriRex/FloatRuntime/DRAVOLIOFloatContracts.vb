' Defines the contracts between float content and the session that hosts it. Content and
' session-aware objects receive an IMASFloatSession on attach and drop it on detach. The session
' ends the float by accepting, cancelling, failing or closing with a reason, and it sets or
' releases its shield. Optional interfaces let content draw itself and take routed pointer, wheel,
' keyboard, text and IME input, all in pixel coordinates with a theme context.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp
Imports System.Windows.Forms
Imports JalriRex.Theming

Namespace JalriRex.FloatRuntime
Friend Interface IMASFloatContent
    ReadOnly Property Name As String

    Sub AttachSession(session As IMASFloatSession)
    Sub DetachSession()
End Interface

Friend Interface IMASFloatSessionAware
    Sub AttachFloatSession(session As IMASFloatSession)
    Sub DetachFloatSession()
End Interface

''' <summary>
''' Accept carries an Object result and Fail carries a message string; Close takes an explicit
''' DRAVOLIOFloatCloseReason.
''' </summary>
Friend Interface IMASFloatSession
    ReadOnly Property Handle As DRAVOLIOFloatHandle
    Sub Accept(result As Object)
    Sub Cancel()
    Sub Fail(errorMessage As String)
    Sub Close(reason As DRAVOLIOFloatCloseReason)
    ''' <summary>
    ''' SetShield takes an options value, while ReleaseShield takes none.
    ''' </summary>
    Sub ReleaseShield()
    Sub SetShield(options As DRAVOLIOFloatShieldOptions)
End Interface

''' <summary>
''' Draws float content on an SKCanvas inside boundsPx, in pixels, using the theme context.
''' </summary>
Friend Interface IMASFloatRenderableContent
    Sub RenderFloat(canvas As SKCanvas,
                    ctx As ThemeContext,
                    boundsPx As SKRect)
End Interface

''' <summary>
''' Only HitTestFloat receives the float bounds; the pointer, wheel, key, text and IME methods get
''' just the point, key, text or message with the theme context.
''' </summary>
Friend Interface IMASFloatRoutedInputContent
    Function HitTestFloat(ctx As ThemeContext,
                          boundsPx As SKRect,
                          ptPx As SKPoint) As Boolean

    Sub PointerMoveFloat(ctx As ThemeContext,
                         ptPx As SKPoint)

    Function PointerDownFloat(ctx As ThemeContext,
                              ptPx As SKPoint,
                              button As MouseButtons) As Boolean

    Function PointerUpFloat(ctx As ThemeContext,
                            ptPx As SKPoint,
                            button As MouseButtons) As Boolean

    Function PointerWheelFloat(ctx As ThemeContext,
                               ptPx As SKPoint,
                               delta As Integer) As Boolean

    Function KeyDownFloat(ctx As ThemeContext,
                          keyCode As Keys) As Boolean

    Function KeyUpFloat(ctx As ThemeContext,
                        keyCode As Keys) As Boolean

    Function TextInputFloat(ctx As ThemeContext,
                            text As String) As Boolean

    Function Win32ImeMessageFloat(ctx As ThemeContext,
                                  hwnd As IntPtr,
                                  message As Integer,
                                  wParam As IntPtr,
                                  lParam As IntPtr) As Boolean
End Interface
End Namespace
