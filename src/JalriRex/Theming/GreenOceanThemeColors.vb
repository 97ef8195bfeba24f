' Builds the ocean-green ThemeColors from the GreenOcean seed preset and the matching profile
' preset, through ThemeColorsFactory.Build.
Option Strict On
Option Explicit On
Option Infer Off

Namespace JalriRex.Theming
    Public NotInheritable Class GreenOceanThemeColors
        Private Sub New()
        End Sub

        Public Shared Function Create() As ThemeColors
            Return ThemeColorsFactory.Build(ThemeColorSeedPresets.GreenOcean(), ThemeProfilePresets.GreenOcean())
        End Function
    End Class
End Namespace
