' Carries one pointer event as an immutable value: client coordinates in pixels, the mouse button,
' the wheel delta and the screen position. Each field is set once in a constructor and only read
' back through properties, so one instance can be passed through the top-bar participant's
' handlers without being changed.
Imports System.Drawing
Imports System.Windows.Forms

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOSkiaPointerInputArgs
        Private ReadOnly _XPx As Integer
        Private ReadOnly _YPx As Integer
        Private ReadOnly _Button As MouseButtons
        Private ReadOnly _WheelDelta As Integer
        Private ReadOnly _ScreenPoint As Point

        ''' <summary>
        ''' Short form for plain position events: no button, zero wheel delta and Point.Empty as the
        ''' screen position, so a handler reading ScreenPoint gets the origin (0, 0).
        ''' </summary>
        Friend Sub New(xPx As Integer, yPx As Integer)
            Me.New(xPx, yPx, MouseButtons.None, 0, Point.Empty)
        End Sub

        ''' <summary>
        ''' Stores the values as given with no range checks, so negative coordinates and any wheel
        ''' delta pass through unchanged.
        ''' </summary>
        Friend Sub New(xPx As Integer, yPx As Integer, button As MouseButtons, wheelDelta As Integer, screenPoint As Point)
            _XPx = xPx
            _YPx = yPx
            _Button = button
            _WheelDelta = wheelDelta
            _ScreenPoint = screenPoint
        End Sub

        Friend ReadOnly Property XPx As Integer
            Get
                Return _XPx
            End Get
        End Property

        Friend ReadOnly Property YPx As Integer
            Get
                Return _YPx
            End Get
        End Property

        Friend ReadOnly Property Button As MouseButtons
            Get
                Return _Button
            End Get
        End Property

        Friend ReadOnly Property WheelDelta As Integer
            Get
                Return _WheelDelta
            End Get
        End Property

        Friend ReadOnly Property ScreenPoint As Point
            Get
                Return _ScreenPoint
            End Get
        End Property
    End Class
End Namespace
