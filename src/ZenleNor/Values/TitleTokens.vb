' Collects the display title's desired and minimum sizes, content insets, renderer padding and
' emboss values, and divider stroke, fade and alpha values as Friend constants. Some are Dip
' lengths, some are Px, some are ratios, and the alpha values are Integer.
Namespace ZenleNor.Values
    ' ── Display title widget token set ──
    Friend NotInheritable Class TitleTokens
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Desired values sit above minimums: width 160 against 96, and height 34 against 28 with a
        ''' divider or 28 against 28 without.
        ''' </summary>
        Friend Const DesiredMinWidth As Single = 160.0F
        Friend Const MinimumWidth As Single = 96.0F
        Friend Const TextWidthExtra As Single = 64.0F
        Friend Const DesiredMinHeight As Single = 34.0F
        Friend Const DesiredNoDividerMinHeight As Single = 28.0F
        Friend Const MinimumHeight As Single = 28.0F
        ''' <summary>
        ''' Extra height is 18 or 10 for desired sizes and 12 or 6 for minimums, depending on
        ''' whether a divider is present.
        ''' </summary>
        Friend Const DesiredDividerExtraHeight As Single = 18.0F
        Friend Const DesiredNoDividerExtraHeight As Single = 10.0F
        Friend Const MinimumDividerExtraHeight As Single = 12.0F
        Friend Const MinimumNoDividerExtraHeight As Single = 6.0F
        Friend Const ContentInsetX As Single = 18.0F
        Friend Const ContentDividerBottomInset As Single = 8.0F

        ''' <summary>
        ''' The emboss mix values, 0.25 for the highlight and 0.2 for the shadow, are fractions
        ''' rather than lengths.
        ''' </summary>
        Friend Const RendererMinBoundsSizePx As Single = 1.0F
        Friend Const RendererHorizontalPadMinDip As Single = 12.0F
        Friend Const RendererHorizontalPadPreferredDip As Single = 18.0F
        Friend Const RendererTextShiftDip As Single = 14.0F
        Friend Const RendererEmbossOffsetDip As Single = 0.75F
        Friend Const RendererEmbossHighlightMixT As Single = 0.25F
        Friend Const RendererEmbossShadowMixT As Single = 0.2F

        ''' <summary>
        ''' The preferred stroke is in Dip (1.75), while the minimum is in Px (2).
        ''' </summary>
        Friend Const DividerStrokePreferredDip As Single = 1.75F
        Friend Const DividerStrokeMinPx As Single = 2.0F
        Friend Const DividerBaselineOffsetDip As Single = 13.0F
        Friend Const DividerBottomInsetDip As Single = 2.0F
        Friend Const DividerMinLineWidthDip As Single = 6.0F
        Friend Const DividerFadeDip As Single = 18.0F
        ''' <summary>
        ''' The short-line fade (0.22) lies inside the fade bounds of 0.08 to 0.28.
        ''' </summary>
        Friend Const DividerShortLineFadeRatio As Single = 0.22F
        Friend Const DividerShortLineThresholdRatio As Single = 2.2F
        Friend Const DividerFadeMinRatio As Single = 0.08F
        Friend Const DividerFadeMaxRatio As Single = 0.28F
        ''' <summary>
        ''' These alphas are Integer rather than Byte. For example, 85 × 0.42 = 35.7, which falls
        ''' inside EmbossAlphaMin (12) to EmbossAlphaMax (44).
        ''' </summary>
        Friend Const DividerFallbackAlpha As Integer = 85
        Friend Const EmbossAlphaScale As Single = 0.42F
        Friend Const EmbossAlphaMin As Integer = 12
        Friend Const EmbossAlphaMax As Integer = 44
    End Class
End Namespace
