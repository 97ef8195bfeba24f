' Defines three fixed palettes as ThemeColorSeed values, one shared function per theme. Each
' function parses hexadecimal literals into SKColor locals grouped by role and passes all of them,
' in one fixed order, to the ThemeColorSeed constructor. The matching ThemeColors classes pass the
' result, with a profile preset of the same name, to ThemeColorsFactory.Build. Nothing is cached:
' each call parses again and returns a new seed.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace JalriRex.Theming

    Public NotInheritable Class ThemeColorSeedPresets

        ''' <summary>
        ''' The private constructor blocks instantiation, so callers reach the presets only through
        ''' the shared functions.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Six-digit literals carry no alpha channel, so SKColor.Parse yields opaque colors here. A
        ''' mistyped literal makes SKColor.Parse throw when this preset is called, not at compile
        ''' time. This preset and DarkBlueNightSky use the same textPrimary, danger, success and
        ''' warning strings, but each function has its own copy, so changing one leaves the other as
        ''' it was.
        ''' </summary>
        Public Shared Function PremiumOffice() As ThemeColorSeed
            Dim primary As SKColor = SKColor.Parse("#5E8FBE")
            Dim primaryStrong As SKColor = SKColor.Parse("#345E8A")
            Dim primarySoft As SKColor = SKColor.Parse("#DCEAF5")

            Dim secondary As SKColor = SKColor.Parse("#89A9CB")
            Dim secondarySoft As SKColor = SKColor.Parse("#B8CCE0")

            Dim silver As SKColor = SKColor.Parse("#AEBFD0")
            Dim silverSoft As SKColor = SKColor.Parse("#E6EEF5")

            Dim highlight As SKColor = SKColor.Parse("#4D7EAE")

            Dim neutral0 As SKColor = SKColor.Parse("#F2F7FC")
            Dim neutral1 As SKColor = SKColor.Parse("#E5EEF6")
            Dim neutral2 As SKColor = SKColor.Parse("#D4E0EB")
            Dim neutral3 As SKColor = SKColor.Parse("#AFC0D2")

            Dim borderSubtle As SKColor = SKColor.Parse("#D3DEE8")
            Dim borderDefault As SKColor = SKColor.Parse("#A8B9CB")
            Dim borderStrong As SKColor = SKColor.Parse("#6F88A3")

            Dim metallicSoft As SKColor = SKColor.Parse("#F4F8FC")
            Dim metallicEdge As SKColor = SKColor.Parse("#BCCBDA")

            Dim textPrimary As SKColor = SKColor.Parse("#0E2C43")

            Dim shadowBase As SKColor = SKColor.Parse("#122131")

            Dim danger As SKColor = SKColor.Parse("#C86474")
            Dim success As SKColor = SKColor.Parse("#3A9B72")
            Dim warning As SKColor = SKColor.Parse("#D29A35")

            ' The constructor takes 22 SKColor arguments by position. They all share one type, so
            ' swapping two still compiles and quietly exchanges their roles. The order must follow
            ' the parameter list: primary trio, secondary pair, silver pair, highlight, four
            ' neutrals, three borders, two metallics, text, shadow, then danger, success and
            ' warning.
            Return New ThemeColorSeed(
                       primary, primaryStrong, primarySoft,
                       secondary, secondarySoft,
                       silver, silverSoft,
                       highlight,
                       neutral0, neutral1, neutral2, neutral3,
                       borderSubtle, borderDefault, borderStrong,
                       metallicSoft, metallicEdge,
                       textPrimary, shadowBase,
                       danger, success, warning
                   )
        End Function

        ''' <summary>
        ''' Several roles here repeat another role's string. silver repeats secondarySoft and
        ''' silverSoft repeats primarySoft, so these pairs render identically until one literal is
        ''' edited.
        ''' </summary>
        Public Shared Function DarkBlueNightSky() As ThemeColorSeed
            Dim primary As SKColor = SKColor.Parse("#5792C1")
            Dim primaryStrong As SKColor = SKColor.Parse("#2C5C8E")
            Dim primarySoft As SKColor = SKColor.Parse("#D0E7F4")

            Dim secondary As SKColor = SKColor.Parse("#7BA3D0")
            Dim secondarySoft As SKColor = SKColor.Parse("#A1C5E3")

            Dim silver As SKColor = SKColor.Parse("#A1C5E3")
            Dim silverSoft As SKColor = SKColor.Parse("#D0E7F4")

            Dim highlight As SKColor = SKColor.Parse("#3C7AB0")

            Dim neutral0 As SKColor = SKColor.Parse("#EAF4FB")
            Dim neutral1 As SKColor = SKColor.Parse("#DCECF8")
            Dim neutral2 As SKColor = SKColor.Parse("#BFD8EC")
            ' neutral3 uses the same string as secondary, and borderStrong below uses the same
            ' string as primary, so those roles match in this theme only.
            Dim neutral3 As SKColor = SKColor.Parse("#7BA3D0")

            Dim borderSubtle As SKColor = SKColor.Parse("#C8DDEE")
            Dim borderDefault As SKColor = SKColor.Parse("#9DBFDD")
            Dim borderStrong As SKColor = SKColor.Parse("#5792C1")

            Dim metallicSoft As SKColor = SKColor.Parse("#EDF6FC")
            Dim metallicEdge As SKColor = SKColor.Parse("#A9CAE5")

            Dim textPrimary As SKColor = SKColor.Parse("#0E2C43")

            Dim shadowBase As SKColor = SKColor.Parse("#0A1F2F")

            Dim danger As SKColor = SKColor.Parse("#C86474")
            Dim success As SKColor = SKColor.Parse("#3A9B72")
            Dim warning As SKColor = SKColor.Parse("#D29A35")

            ' Same 22-argument positional order as PremiumOffice; any reordering must be made in
            ' all three presets together.
            Return New ThemeColorSeed(
                   primary, primaryStrong, primarySoft,
                   secondary, secondarySoft,
                   silver, silverSoft,
                   highlight,
                   neutral0, neutral1, neutral2, neutral3,
                   borderSubtle, borderDefault, borderStrong,
                   metallicSoft, metallicEdge,
                   textPrimary, shadowBase,
                   danger, success, warning
               )
        End Function

        ''' <summary>
        ''' In this palette secondary repeats primaryStrong and silverSoft repeats neutral1, so
        ''' those role pairs look the same. Its status colors and textPrimary differ from the other
        ''' two presets.
        ''' </summary>
        Public Shared Function GreenOcean() As ThemeColorSeed
            Dim primary As SKColor = SKColor.Parse("#2D8088")
            Dim primaryStrong As SKColor = SKColor.Parse("#00795D")
            Dim primarySoft As SKColor = SKColor.Parse("#BFE7E3")

            Dim secondary As SKColor = SKColor.Parse("#00795D")
            Dim secondarySoft As SKColor = SKColor.Parse("#CDEBE4")

            Dim silver As SKColor = SKColor.Parse("#BFCED1")
            Dim silverSoft As SKColor = SKColor.Parse("#EAF5F5")

            Dim highlight As SKColor = SKColor.Parse("#5FAE9A")

            Dim neutral0 As SKColor = SKColor.Parse("#F5FBFB")
            Dim neutral1 As SKColor = SKColor.Parse("#EAF5F5")
            Dim neutral2 As SKColor = SKColor.Parse("#D5E8E8")
            Dim neutral3 As SKColor = SKColor.Parse("#BCD6D6")

            Dim borderSubtle As SKColor = SKColor.Parse("#CFE0E0")
            Dim borderDefault As SKColor = SKColor.Parse("#AFC5C5")
            Dim borderStrong As SKColor = SKColor.Parse("#7C9C9C")

            Dim metallicSoft As SKColor = SKColor.Parse("#F2F9F9")
            Dim metallicEdge As SKColor = SKColor.Parse("#BDD0D0")

            Dim textPrimary As SKColor = SKColor.Parse("#173033")

            Dim shadowBase As SKColor = SKColor.Parse("#13242A")

            Dim danger As SKColor = SKColor.Parse("#D9534F")    ' warm red (contrast to teal)
            Dim success As SKColor = SKColor.Parse("#2F9E67")  ' natural green (alive, not neon)
            ' Together with danger and success, this completes the three status colors that close
            ' the constructor's argument list.
            Dim warning As SKColor = SKColor.Parse("#C98A1A")

            ' Arguments follow the same fixed order as the other two presets, and a swap here
            ' would compile without warning.
            Return New ThemeColorSeed(
                   primary, primaryStrong, primarySoft,
                   secondary, secondarySoft,
                   silver, silverSoft,
                   highlight,
                   neutral0, neutral1, neutral2, neutral3,
                   borderSubtle, borderDefault, borderStrong,
                   metallicSoft, metallicEdge,
                   textPrimary, shadowBase,
                   danger, success, warning
               )
        End Function
    End Class
End Namespace
