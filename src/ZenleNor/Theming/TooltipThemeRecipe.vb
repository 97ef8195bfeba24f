' Pairs the tooltip surface and text color sets for TooltipTheme. It refuses Nothing for either,
' so the theme can copy both references without checking them.
Namespace ZenleNor.Theming
Friend NotInheritable Class TooltipThemeRecipe
    Friend Sub New(surface As DRAVOLIOTooltipSurfaceTheme, text As DRAVOLIOTooltipTextTheme)
        ' The surface is checked first, so with both Nothing the exception names surface.
        If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
        If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))

        _surface = surface
        _text = text
    End Sub

    Private ReadOnly _surface As DRAVOLIOTooltipSurfaceTheme
    Private ReadOnly _text As DRAVOLIOTooltipTextTheme

    Friend ReadOnly Property Surface As DRAVOLIOTooltipSurfaceTheme
        Get
            Return _surface
        End Get
    End Property

    Friend ReadOnly Property Text As DRAVOLIOTooltipTextTheme
        Get
            Return _text
        End Get
    End Property
End Class
End Namespace
