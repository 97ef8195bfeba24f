' Sets the segmented control's default and minimum sizes, inset ratios, paddings and midpoint
' factors as Friend constants. One padding is built from InputTokens.
Namespace ZenleNor.Values
    ' ── Segmented control (switch) widget token set ──
    Friend NotInheritable Class SegmentedControlTokens
        Private Sub New()
        End Sub

        ''' <summary>
        ''' These inset values are fractions of a size, not lengths.
        ''' </summary>
        Friend Const InsetXRatio As Single = 0.11F
        Friend Const InsetYRatio As Single = 0.06F
        Friend Const HeightRatioToRow As Single = 1.0952381F
        Friend Const MinHeight As Single = 33.833332F
        Friend Const DefaultWidth As Single = 240.0F
        Friend Const DefaultHeight As Single = 46.0F
        Friend Const ContractMinWidth As Single = 130.90909F
        Friend Const ContractMinHeight As Single = 38.666668F
        ''' <summary>
        ''' This evaluates to 14 + 8 = 22, so changing InputTokens.PaddingX also changes it.
        ''' </summary>
        Friend Const SegmentHorizontalPadding As Single = InputTokens.PaddingX + 8.0F
        Friend Const HeightTextPadding As Single = 12.0F
        Friend Const ContentInsetX As Single = 12.0F
        Friend Const ContentInsetY As Single = 0.0F
        Friend Const InnerCornerRadius As Single = 5.0F
        ''' <summary>
        ''' These midpoint factors are fractions: 0.5 for the pill and 0.52 for the indicator.
        ''' </summary>
        Friend Const PillMidT As Single = 0.5F
        Friend Const IndicatorMidT As Single = 0.52F
        Friend Const LabelScale As Single = 1.0F
        Friend Const LabelBaselineNudge As Single = 0.0F
    End Class
End Namespace
