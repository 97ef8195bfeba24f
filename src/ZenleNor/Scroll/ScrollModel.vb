' Keeps the state of one scroll axis: the content and viewport sizes, both held at zero or above,
' and a position clamped to the range from 0 to content minus viewport. MaxPosition starts at 0,
' so until Update is called any Position value is clamped to 0.
Imports System.Math

Namespace ZenleNor.Scroll
Friend NotInheritable Class ScrollModel
    Friend Property ContentSize As Integer
        Get
            Return _contentSize
        End Get
        Private Set(value As Integer)
            _contentSize = Max(0, value)
        End Set
    End Property

    Friend Property ViewportSize As Integer
        Get
            Return _viewportSize
        End Get
        Private Set(value As Integer)
            _viewportSize = Max(0, value)
        End Set
    End Property

    Friend Property Position As Integer
        Get
            Return _position
        End Get
        Set(value As Integer)
            ' The clamp uses the last maximum computed by Update, not the current sizes directly.
            _position = Clamp(value, 0, _maxPosition)
        End Set
    End Property

    Friend ReadOnly Property MaxPosition As Integer
        Get
            Return _maxPosition
        End Get
    End Property

    Private _contentSize As Integer
    Private _viewportSize As Integer
    Private _position As Integer

    Private _maxPosition As Integer

    Friend Sub Update(content As Integer, viewport As Integer)
        ContentSize = content
        ViewportSize = viewport

        ' For example, content 1000 and viewport 300 give a maximum of 700. A viewport of 1200
        ' gives 0, because negative results are raised to 0.
        _maxPosition = Max(0, ContentSize - ViewportSize)
        ' The existing position is clamped again to the new range, so a position of 700 falls to
        ' 200 when the content shrinks to 500 with viewport 300.
        Position = _position
    End Sub

    Friend Sub ScrollBy(delta As Integer)
        ' The sum goes through the Position setter, so scrolling past either end stops at 0 or at
        ' MaxPosition.
        Position += delta
    End Sub

    Private Shared Function Clamp(value As Integer, minValue As Integer, maxValue As Integer) As Integer
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function
End Class
End Namespace
