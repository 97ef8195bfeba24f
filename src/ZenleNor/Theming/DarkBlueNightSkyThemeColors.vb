' Produces the DarkBlueNightSky ThemeColors by passing the same-named seed preset and profile
' preset to ThemeColorsFactory.Build; the private constructor prevents instances.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DarkBlueNightSkyThemeColors
        Private Sub New()
        End Sub

        Friend Shared Function Create() As ThemeColors
            Return ThemeColorsFactory.Build(
                ThemeColorSeedPresets.DarkBlueNightSky(),
                ThemeProfilePresets.DarkBlueNightSky())
        End Function

    End Class
End Namespace
