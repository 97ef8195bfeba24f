' Drives caret blinking by flipping a visible flag once at least BLINK_MS milliseconds of
' Environment.TickCount have passed since the last flip or Reset. Callers poll Update with the
' focus state and repaint when it returns True. Reset starts a fresh visible phase, Hide turns the
' caret off without restarting the timer, and losing focus forces it hidden.
Namespace JalriRex.TextInput

    ''' <summary>
    ''' Deterministic caret blink engine.
    ''' Uses monotonic tick time and blink phase reset on input mutations.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCaretEngine

        Private Const BLINK_MS As Integer = 530

        Private _visible As Boolean = True
        Private _lastTick As Integer

        Public ReadOnly Property IsVisible As Boolean
            Get
                Return _visible
            End Get
        End Property

        Public Sub Reset()
            _visible = True
            _lastTick = Environment.TickCount
        End Sub

        Public Sub Hide()
            _visible = False
        End Sub

        Public Function Update(hasFocus As Boolean) As Boolean

            If Not hasFocus Then
                ' Reports a change only if the caret was visible before it is forced off.
                Dim changed = _visible
                _visible = False
                Return changed
            End If

            Dim t = Environment.TickCount
            ' The subtraction is widened to Long so it cannot overflow. When TickCount wraps to
            ' negative values, dt becomes negative and the phase restarts visible.
            Dim dt As Long = CLng(t) - _lastTick
            If dt < 0 Then
                _lastTick = t
                _visible = True
                Return True
            End If

            If dt >= BLINK_MS Then
                _visible = Not _visible
                _lastTick = t
                Return True
            End If

            Return False
        End Function

    End Class

End Namespace
