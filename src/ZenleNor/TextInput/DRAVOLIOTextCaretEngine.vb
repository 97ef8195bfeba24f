Option Strict On
Option Explicit On

Imports System.Environment

Namespace ZenleNor.TextInput

    ''' <summary>
    ''' Gestisce il blink e la visibilită del caret.
    ''' Non crea timer UI: la cadenza resta nel tick del widget.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCaretEngine
        ''' <summary>
        ''' _lastTick is Integer so it can be compared directly with TickCount, a signed 32-bit
        ''' millisecond counter.
        ''' </summary>
        Private _visible As Boolean = True
        Private _lastTick As Integer
        Private Const BLINK_MS As Integer = 530

        Public Sub New()
        End Sub

        Friend ReadOnly Property IsVisible As Boolean
            Get
                Return _visible
            End Get
        End Property

        Friend Sub Reset()
            _visible = True
            _lastTick = TickCount
        End Sub

        Friend Sub Hide()
            _visible = False
        End Sub

        ''' <returns>
        ''' True se lo stato caret č cambiato (on/off o ripristino visibile dopo focus).
        ''' </returns>
        Friend Function Update(ByVal hasFocus As Boolean) As Boolean
            If Not hasFocus Then
                Dim changed As Boolean = _visible
                _visible = False
                Return changed
            End If

            Dim now As Integer = TickCount
            ' Widened to Long so the subtraction cannot overflow when TickCount has wrapped from
            ' Integer.MaxValue to a negative value.
            Dim delta As Long = CLng(now) - _lastTick

            ' A negative delta means the tick counter wrapped. Restart the blink cycle visible
            ' instead of staying stuck until the counter catches up.
            If delta < 0 Then
                _lastTick = now
                _visible = True
                Return True
            End If

            ' Toggles at most once per call. If several periods were missed, the phase restarts
            ' from now rather than from the missed deadline.
            If delta >= BLINK_MS Then
                _visible = Not _visible
                _lastTick = now
                Return True
            End If

            Return False
        End Function

    End Class

End Namespace
