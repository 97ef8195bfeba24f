' Sets footer heights per density tier, the widths at which footer parts become visible, and the
' sizes and gaps of those parts. The class holds constants only, read directly by consumers.
Namespace ZenleNor.Values
    Friend NotInheritable Class MediaFooterTokens

        ''' <summary>
        ''' Heights step down 72, 62, 50 and 42, and the hide thresholds are 210 wide and 150 high.
        ''' </summary>
        Friend Const HeightDip As Single = 72.0F
        Friend Const DenseHeightDip As Single = 62.0F
        Friend Const CompactHeightDip As Single = 50.0F
        Friend Const MinimalHeightDip As Single = 42.0F
        Friend Const HideWidthThresholdDip As Single = 210.0F
        Friend Const HideHeightThresholdDip As Single = 150.0F

        ''' <summary>
        ''' Visibility widths rise from icon 250 through menu 300 and zoom badge 380 to metadata
        ''' 470.
        ''' </summary>
        Friend Const ZoomBadgeVisibleWidthDip As Single = 380.0F
        Friend Const MenuVisibleWidthDip As Single = 300.0F
        Friend Const IconVisibleWidthDip As Single = 250.0F
        Friend Const MetadataVisibleWidthDip As Single = 470.0F
        Friend Const MinimumTextWidthDip As Single = 64.0F
        Friend Const SideInsetDip As Single = 20.0F
        Friend Const TextGapDip As Single = 12.0F

        Friend Const MetadataGapDip As Single = 12.0F
        Friend Const IconChipSizeDip As Single = 34.0F
        Friend Const IconInsetDip As Single = 6.0F
        ''' <summary>
        ''' The zoom badge of 90, the gap of 18 and the menu button of 54 add up to 162.
        ''' </summary>
        Friend Const ZoomBadgeWidthDip As Single = 90.0F
        Friend Const ZoomBadgeHeightDip As Single = 34.0F
        Friend Const ZoomBadgeToMenuGapDip As Single = 18.0F
        Friend Const MenuButtonWidthDip As Single = 54.0F
        Friend Const MenuButtonHeightDip As Single = 40.0F
        Friend Const MenuGlyphSizeDip As Single = 22.0F
        Friend Const SeparatorInsetDip As Single = 12.0F
        Friend Const StatusDotSizeDip As Single = 8.0F
        Friend Const InfoLineHeightDip As Single = 38.0F
        ''' <summary>
        ''' A title ratio of 0.42 of a 380 wide footer is about 160, above the 96 title minimum.
        ''' </summary>
        Friend Const TitleMaxWidthRatio As Single = 0.42F
        Friend Const TitleMinWidthDip As Single = 96.0F
        Friend Const FooterVisualSeamAbsorbMaxDip As Single = 0.0F

        Private Sub New()
        End Sub

    End Class

End Namespace
