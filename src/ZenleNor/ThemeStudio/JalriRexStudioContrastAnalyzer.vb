' Measures text-on-background contrast for a theme with the WCAG relative-luminance and
' contrast-ratio formulas, producing one JalriRexStudioContrastCheck per color pair. Analyze reads
' the theme's foundation text, neutral and brand colors. AddCheck then computes each ratio through
' ContrastRatio, RelativeLuminance and Linearized, and records pass or fail against a fixed
' minimum. Analyze adds either three checks or none.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization

Namespace ZenleNor.ThemeStudio

    Friend NotInheritable Class JalriRexStudioContrastAnalyzer

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The minimums are 4.5 for primary text and on-brand text, and 3.0 for secondary text.
        ''' </summary>
        Friend Shared Function Analyze(theme As ZenleNor.Theming.IMASAppTheme) As System.Collections.Generic.IReadOnlyList(Of JalriRexStudioContrastCheck)
            Dim result As New System.Collections.Generic.List(Of JalriRexStudioContrastCheck)
            If theme Is Nothing Then Return result.AsReadOnly()

            Dim foundation As ZenleNor.Theming.IJalriRexFoundation = ZenleNor.Theming.DRAVOLIOAppThemeContracts.Foundation(theme)
            Dim text As ZenleNor.Theming.IMASTextColorTheme = foundation.TextColors
            Dim neutrals As ZenleNor.Theming.IMASNeutralTheme = foundation.Neutrals
            Dim brand As ZenleNor.Theming.IMASBrandTheme = foundation.Brand
            ' A missing color group yields zero checks for this theme. The snapshot compares the
            ' total check count against three per theme.
            If text Is Nothing OrElse neutrals Is Nothing OrElse brand Is Nothing Then Return result.AsReadOnly()

            AddCheck(result, theme, "Primary text on Surface0", text.PrimaryText, neutrals.Surface0, 4.5R)
            AddCheck(result, theme, "Secondary text on Surface1", text.SecondaryText, neutrals.Surface1, 3.0R)
            AddCheck(result, theme, "On-brand text on BrandPrimary", text.OnBrandPrimaryText, brand.BrandPrimary, 4.5R)

            Return result.AsReadOnly()
        End Function

        Private Shared Sub AddCheck(result As System.Collections.Generic.List(Of JalriRexStudioContrastCheck),
                                    theme As ZenleNor.Theming.IMASAppTheme,
                                    name As String,
                                    foreground As SkiaSharp.SKColor,
                                    background As SkiaSharp.SKColor,
                                    minimumRatio As Double)
            ' Passes is decided here from the unrounded ratio, before JalriRexStudioContrastCheck
            ' rounds the stored values.
            Dim ratio As Double = ContrastRatio(foreground, background)
            result.Add(New JalriRexStudioContrastCheck(theme.Id, name, ToHex(foreground), ToHex(background), ratio, minimumRatio, ratio >= minimumRatio))
        End Sub

        ''' <summary>
        ''' Taking max and min makes the result independent of argument order and keeps it between 1
        ''' and 21. Black on white gives (1 + 0.05) / (0 + 0.05) = 21, and identical colors give 1.
        ''' </summary>
        Private Shared Function ContrastRatio(foreground As SkiaSharp.SKColor,
                                              background As SkiaSharp.SKColor) As Double
            Dim foregroundLuminance As Double = RelativeLuminance(foreground)
            Dim backgroundLuminance As Double = RelativeLuminance(background)
            Dim lighter As Double = System.Math.Max(foregroundLuminance, backgroundLuminance)
            Dim darker As Double = System.Math.Min(foregroundLuminance, backgroundLuminance)
            Return (lighter + 0.05R) / (darker + 0.05R)
        End Function

        ''' <summary>
        ''' Alpha is ignored. The weights sum to 1, so white has luminance 1 and black has 0.
        ''' </summary>
        Private Shared Function RelativeLuminance(color As SkiaSharp.SKColor) As Double
            Dim r As Double = Linearized(color.Red / 255.0R)
            Dim g As Double = Linearized(color.Green / 255.0R)
            Dim b As Double = Linearized(color.Blue / 255.0R)
            Return 0.2126R * r + 0.7152R * g + 0.0722R * b
        End Function

        ''' <summary>
        ''' Converts an sRGB channel in the range 0 to 1 to linear light. For example, 0.5 becomes
        ''' ((0.5 + 0.055) / 1.055)^2.4, about 0.214.
        ''' </summary>
        Private Shared Function Linearized(channel As Double) As Double
            If channel <= 0.03928R Then Return channel / 12.92R
            Return System.Math.Pow((channel + 0.055R) / 1.055R, 2.4R)
        End Function

        ''' <summary>
        ''' The output is #RRGGBBAA with alpha last and uppercase hex digits, so opaque white is
        ''' "#FFFFFFFF".
        ''' </summary>
        Private Shared Function ToHex(color As SkiaSharp.SKColor) As String
            Return "#" &
                   color.Red.ToString("X2", CultureInfo.InvariantCulture) &
                   color.Green.ToString("X2", CultureInfo.InvariantCulture) &
                   color.Blue.ToString("X2", CultureInfo.InvariantCulture) &
                   color.Alpha.ToString("X2", CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
