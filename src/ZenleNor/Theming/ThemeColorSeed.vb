' Carries the twenty-two base colors a palette starts from: primary and secondary tones, silver
' and highlight, four neutrals, three border weights, two metallic tones, a text color, a shadow
' base and three status colors. Instances are immutable; ThemeColorSeedPresets creates them and
' ThemeColorsFactory.Build receives them alongside a profile.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ThemeColorSeed

        ''' <summary>
        ''' Stores each argument as given, with no checks or derivation, so any SKColor, including
        ''' the all-zero default, is accepted. Presets pass these by name, so renaming a parameter
        ''' breaks their named arguments.
        ''' </summary>
        Friend Sub New(
            primary As SKColor,
            primaryStrong As SKColor,
            primarySoft As SKColor,
            secondary As SKColor,
            secondarySoft As SKColor,
            silver As SKColor,
            silverSoft As SKColor,
            highlight As SKColor,
            neutral0 As SKColor,
            neutral1 As SKColor,
            neutral2 As SKColor,
            neutral3 As SKColor,
            borderSubtle As SKColor,
            borderDefault As SKColor,
            borderStrong As SKColor,
            metallicSoft As SKColor,
            metallicEdge As SKColor,
            textPrimary As SKColor,
            shadowBase As SKColor,
            danger As SKColor,
            success As SKColor,
            warning As SKColor)

            ' VB gives each ReadOnly auto-property a backing field named with an underscore plus
            ' the property name; writing those fields is how the values are set, so renaming a
            ' property without its assignment here stops the build.
            _Primary = primary
            _PrimaryStrong = primaryStrong
            _PrimarySoft = primarySoft

            _Secondary = secondary
            _SecondarySoft = secondarySoft

            _Silver = silver
            _SilverSoft = silverSoft
            _Highlight = highlight

            _Neutral0 = neutral0
            _Neutral1 = neutral1
            _Neutral2 = neutral2
            _Neutral3 = neutral3

            _BorderSubtle = borderSubtle
            _BorderDefault = borderDefault
            _BorderStrong = borderStrong

            _MetallicSoft = metallicSoft
            _MetallicEdge = metallicEdge

            _TextPrimary = textPrimary
            _ShadowBase = shadowBase

            _Danger = danger
            _Success = success
            _Warning = warning

        End Sub

        ''' <summary>
        ''' Read-only auto-properties: values are fixed at construction and visible only inside the
        ''' assembly.
        ''' </summary>
        Friend ReadOnly Property Primary As SKColor
        Friend ReadOnly Property PrimaryStrong As SKColor
        Friend ReadOnly Property PrimarySoft As SKColor

        Friend ReadOnly Property Secondary As SKColor
        Friend ReadOnly Property SecondarySoft As SKColor

        Friend ReadOnly Property Silver As SKColor
        Friend ReadOnly Property SilverSoft As SKColor
        Friend ReadOnly Property Highlight As SKColor

        Friend ReadOnly Property Neutral0 As SKColor
        Friend ReadOnly Property Neutral1 As SKColor
        Friend ReadOnly Property Neutral2 As SKColor
        Friend ReadOnly Property Neutral3 As SKColor

        Friend ReadOnly Property BorderSubtle As SKColor
        Friend ReadOnly Property BorderDefault As SKColor
        Friend ReadOnly Property BorderStrong As SKColor

        Friend ReadOnly Property MetallicSoft As SKColor
        Friend ReadOnly Property MetallicEdge As SKColor

        Friend ReadOnly Property TextPrimary As SKColor
        Friend ReadOnly Property ShadowBase As SKColor

        Friend ReadOnly Property Danger As SKColor
        Friend ReadOnly Property Success As SKColor
        Friend ReadOnly Property Warning As SKColor

    End Class
End Namespace
