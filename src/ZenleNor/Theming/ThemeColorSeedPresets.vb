' Supplies three hard-coded seeds, PremiumOffice, DarkBlueNightSky and GreenOcean, each used by
' the ThemeColors class of the same name. Every call parses the hex strings with SKColor.Parse and
' builds a new ThemeColorSeed, so callers never share an instance; six-digit strings yield fully
' opaque colors.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ThemeColorSeedPresets

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Named arguments tie each literal to its ThemeColorSeed parameter, so argument order
        ''' cannot be mixed up, but renaming a parameter breaks this call. A malformed string makes
        ''' SKColor.Parse throw when this function runs, not at load time.
        ''' </summary>
        Friend Shared Function PremiumOffice() As ThemeColorSeed
            Return New ThemeColorSeed(
                primary:=SKColor.Parse("#5E8FBE"),
                primaryStrong:=SKColor.Parse("#345E8A"),
                primarySoft:=SKColor.Parse("#DCEAF5"),
                secondary:=SKColor.Parse("#89A9CB"),
                secondarySoft:=SKColor.Parse("#B8CCE0"),
                silver:=SKColor.Parse("#AEBFD0"),
                silverSoft:=SKColor.Parse("#E6EEF5"),
                highlight:=SKColor.Parse("#4D7EAE"),
                neutral0:=SKColor.Parse("#F2F7FC"),
                neutral1:=SKColor.Parse("#E5EEF6"),
                neutral2:=SKColor.Parse("#D4E0EB"),
                neutral3:=SKColor.Parse("#AFC0D2"),
                borderSubtle:=SKColor.Parse("#D3DEE8"),
                borderDefault:=SKColor.Parse("#A8B9CB"),
                borderStrong:=SKColor.Parse("#6F88A3"),
                metallicSoft:=SKColor.Parse("#F4F8FC"),
                metallicEdge:=SKColor.Parse("#BCCBDA"),
                textPrimary:=SKColor.Parse("#0E2C43"),
                shadowBase:=SKColor.Parse("#122131"),
                danger:=SKColor.Parse("#C86474"),
                success:=SKColor.Parse("#3A9B72"),
                warning:=SKColor.Parse("#D29A35"))
        End Function

        ''' <summary>
        ''' Several slots reuse one value: secondarySoft and silver share a string, as do
        ''' primarySoft and silverSoft, secondary and neutral3, and primary and borderStrong, so
        ''' editing one of a pair leaves the other unchanged. textPrimary and the three status
        ''' colors match PremiumOffice.
        ''' </summary>
        Friend Shared Function DarkBlueNightSky() As ThemeColorSeed
            Return New ThemeColorSeed(
                primary:=SKColor.Parse("#5792C1"),
                primaryStrong:=SKColor.Parse("#2C5C8E"),
                primarySoft:=SKColor.Parse("#D0E7F4"),
                secondary:=SKColor.Parse("#7BA3D0"),
                secondarySoft:=SKColor.Parse("#A1C5E3"),
                silver:=SKColor.Parse("#A1C5E3"),
                silverSoft:=SKColor.Parse("#D0E7F4"),
                highlight:=SKColor.Parse("#3C7AB0"),
                neutral0:=SKColor.Parse("#EAF4FB"),
                neutral1:=SKColor.Parse("#DCECF8"),
                neutral2:=SKColor.Parse("#BFD8EC"),
                neutral3:=SKColor.Parse("#7BA3D0"),
                borderSubtle:=SKColor.Parse("#C8DDEE"),
                borderDefault:=SKColor.Parse("#9DBFDD"),
                borderStrong:=SKColor.Parse("#5792C1"),
                metallicSoft:=SKColor.Parse("#EDF6FC"),
                metallicEdge:=SKColor.Parse("#A9CAE5"),
                textPrimary:=SKColor.Parse("#0E2C43"),
                shadowBase:=SKColor.Parse("#0A1F2F"),
                danger:=SKColor.Parse("#C86474"),
                success:=SKColor.Parse("#3A9B72"),
                warning:=SKColor.Parse("#D29A35"))

        End Function

        ''' <summary>
        ''' Here primaryStrong and secondary share one value and silverSoft equals neutral1; unlike
        ''' the other two presets, its text and status colors are its own.
        ''' </summary>
        Friend Shared Function GreenOcean() As ThemeColorSeed
            Return New ThemeColorSeed(
                primary:=SKColor.Parse("#2D8088"),
                primaryStrong:=SKColor.Parse("#00795D"),
                primarySoft:=SKColor.Parse("#BFE7E3"),
                secondary:=SKColor.Parse("#00795D"),
                secondarySoft:=SKColor.Parse("#CDEBE4"),
                silver:=SKColor.Parse("#BFCED1"),
                silverSoft:=SKColor.Parse("#EAF5F5"),
                highlight:=SKColor.Parse("#5FAE9A"),
                neutral0:=SKColor.Parse("#F5FBFB"),
                neutral1:=SKColor.Parse("#EAF5F5"),
                neutral2:=SKColor.Parse("#D5E8E8"),
                neutral3:=SKColor.Parse("#BCD6D6"),
                borderSubtle:=SKColor.Parse("#CFE0E0"),
                borderDefault:=SKColor.Parse("#AFC5C5"),
                borderStrong:=SKColor.Parse("#7C9C9C"),
                metallicSoft:=SKColor.Parse("#F2F9F9"),
                metallicEdge:=SKColor.Parse("#BDD0D0"),
                textPrimary:=SKColor.Parse("#173033"),
                shadowBase:=SKColor.Parse("#13242A"),
                danger:=SKColor.Parse("#D9534F"),
                success:=SKColor.Parse("#2F9E67"),
                warning:=SKColor.Parse("#C98A1A"))

        End Function

    End Class
End Namespace
