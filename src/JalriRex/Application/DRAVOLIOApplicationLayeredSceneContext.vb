' Read-only snapshot given to scene drawing code for one render. It carries the render size and a
' clamped DPI, and keeps the raw ThemeContext reachable only inside the assembly, for the chrome
' painter.
Imports JalriRex.Theming

Namespace JalriRex.Application
    Public NotInheritable Class DRAVOLIOApplicationLayeredSceneContext
        Private ReadOnly _themeContext As ThemeContext
        Private ReadOnly _width As Integer
        Private ReadOnly _height As Integer

        Friend Sub New(themeContext As ThemeContext, width As Integer, height As Integer)
            If themeContext Is Nothing Then Throw New ArgumentNullException(NameOf(themeContext))
            _themeContext = themeContext
            ' Negative sizes are stored as 0, so WidthPx and HeightPx are never negative.
            _width = Math.Max(0, width)
            _height = Math.Max(0, height)
        End Sub

        Public ReadOnly Property Dpi As Single
            Get
                ' DPI is floored at 1.0. A theme DPI of 0.8 reports 1.0, while 1.5 passes through
                ' unchanged.
                Return Math.Max(1.0F, _themeContext.Dpi)
            End Get
        End Property

        Public ReadOnly Property WidthPx As Integer
            Get
                Return _width
            End Get
        End Property

        Public ReadOnly Property HeightPx As Integer
            Get
                Return _height
            End Get
        End Property

        Friend ReadOnly Property ThemeContextCore As ThemeContext
            Get
                Return _themeContext
            End Get
        End Property
    End Class
End Namespace
