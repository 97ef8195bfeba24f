' Produces the PremiumOffice ThemeColors from the same-named seed and profile presets via
' ThemeColorsFactory.Build; the class cannot be instantiated.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class PremiumOfficeThemeColors
        Private Sub New()
        End Sub

        Friend Shared Function Create() As ThemeColors
            Return ThemeColorsFactory.Build(
                ThemeColorSeedPresets.PremiumOffice(),
                ThemeProfilePresets.PremiumOffice())
        End Function

    End Class
End Namespace
