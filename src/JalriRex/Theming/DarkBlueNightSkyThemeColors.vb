' Builds the night-sky ThemeColors by passing ThemeColorsFactory.Build the DarkBlueNightSky seed
' and the profile preset of the same name.
Option Strict On
Option Explicit On
Option Infer Off
Namespace JalriRex.Theming
    Public NotInheritable Class DarkBlueNightSkyThemeColors
        Private Sub New()
        End Sub
        Public Shared Function Create() As ThemeColors
            Return ThemeColorsFactory.Build(ThemeColorSeedPresets.DarkBlueNightSky(), ThemeProfilePresets.DarkBlueNightSky())
        End Function
    End Class
End Namespace
