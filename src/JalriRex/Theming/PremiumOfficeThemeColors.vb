' Builds the office-blue ThemeColors by pairing the PremiumOffice seed and profile presets in
' ThemeColorsFactory.Build.
Option Strict On
Option Explicit On
Option Infer Off

Namespace JalriRex.Theming
    Public NotInheritable Class PremiumOfficeThemeColors
        Private Sub New()
        End Sub

        Public Shared Function Create() As ThemeColors
            Return ThemeColorsFactory.Build(ThemeColorSeedPresets.PremiumOffice(), ThemeProfilePresets.PremiumOffice())
        End Function
    End Class
End Namespace
