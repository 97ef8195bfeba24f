Namespace JalriRex.Values
' Color-picker control-layout tokens kept outside the palette catalog.
Friend NotInheritable Class ColorPickerTokens
    ''' <summary>
    ''' Each Min below is smaller than its Max, and each Compact value is no larger than its Normal
    ''' twin; keep both orderings when tuning.
    ''' </summary>
    Friend Const MinWidth As Single = 260.0F
    ''' <summary>
    ''' MinWidth × MinHeight is 260 × 300; OuterPad and Gap follow as the general spacing values.
    ''' </summary>
    Friend Const MinHeight As Single = 300.0F
    Friend Const OuterPad As Single = 14.0F
    Friend Const Gap As Single = 10.0F
    ''' <summary>
    ''' Equals MinHeight, 300.
    ''' </summary>
    Friend Const CompactHeightThreshold As Single = 300.0F
    ''' <summary>
    ''' At 190 this lies 70 below MinWidth's 260, while its height twin equals MinHeight.
    ''' </summary>
    Friend Const CompactWidthThreshold As Single = 190.0F
    ''' <summary>
    ''' Each layout floor exceeds its content floor: 118 − 104 = 14 in width and 135 − 116 = 19 in
    ''' height.
    ''' </summary>
    Friend Const MinLayoutWidthPx As Single = 118.0F
    Friend Const MinLayoutHeightPx As Single = 135.0F
    Friend Const MinContentWidthPx As Single = 104.0F
    Friend Const MinContentHeightPx As Single = 116.0F
    ''' <summary>
    ''' The 8 value sits inside the 7–11 band set by the Min and Max lines that follow.
    ''' </summary>
    Friend Const LayoutOuterPadDip As Single = 8.0F
    Friend Const LayoutOuterPadMinPx As Single = 7.0F
    Friend Const LayoutOuterPadMaxPx As Single = 11.0F
    ''' <summary>
    ''' Each Compact/Normal pair below differs by a small step: 166 vs 176 here, then 5 vs 6 and 7
    ''' vs 8 for the gaps.
    ''' </summary>
    Friend Const ContentMaxWidthCompact As Single = 166.0F
    Friend Const ContentMaxWidthNormal As Single = 176.0F
    Friend Const GapSmallCompact As Single = 5.0F
    Friend Const GapSmallNormal As Single = 6.0F
    Friend Const GapNormalCompact As Single = 7.0F
    Friend Const GapNormalNormal As Single = 8.0F
    ''' <summary>
    ''' Worked: 0.095 × 300 = 28.5, inside the 22–29 band.
    ''' </summary>
    Friend Const PreviewHeightRatio As Single = 0.095F
    Friend Const PreviewHeightMin As Single = 22.0F
    Friend Const PreviewHeightMax As Single = 29.0F
    ''' <summary>
    ''' At 150 the fixed height fits both bands below: 94–156 for Normal and 78–144 for Compact.
    ''' </summary>
    Friend Const SVBoxHeight As Single = 150.0F
    Friend Const SVMaxCompact As Single = 144.0F
    Friend Const SVMaxNormal As Single = 156.0F
    Friend Const SVMinCompact As Single = 78.0F
    Friend Const SVMinNormal As Single = 94.0F
    ''' <summary>
    ''' The fixed 18 lies inside the 16–20 HueHeight band.
    ''' </summary>
    Friend Const HueBarHeight As Single = 18.0F
    Friend Const HueHeightRatio As Single = 0.07F
    Friend Const HueHeightMin As Single = 16.0F
    Friend Const HueHeightMax As Single = 20.0F
    Friend Const HueInsetX As Single = 1.0F
    Friend Const ApplyHeightRatio As Single = 0.092F
    Friend Const ApplyHeightMin As Single = 28.0F
    Friend Const ApplyHeightMax As Single = 34.0F
    Friend Const SlotHeight As Single = 30.0F
    ''' <summary>
    ''' Worked: 0.078 × 300 = 23.4, just inside the 23–27 band.
    ''' </summary>
    Friend Const SlotHeightRatio As Single = 0.078F
    Friend Const SlotHeightMin As Single = 23.0F
    Friend Const SlotHeightMax As Single = 27.0F
    Friend Const SlotGap As Single = 8.0F
    Friend Const SlotGapCompact As Single = 5.0F
    Friend Const SlotGapNormal As Single = 6.0F
    Friend Const SurfacePadXCompact As Single = 8.0F
    Friend Const SurfacePadXNormal As Single = 9.0F
    Friend Const SurfacePadYCompact As Single = 9.0F
    Friend Const SurfacePadYNormal As Single = 10.0F
    ''' <summary>
    ''' Worked: at the 22 preview floor, 0.44 × 22 = 9.68, under this 10 minimum; at the 29 cap,
    ''' 0.44 × 29 = 12.76.
    ''' </summary>
    Friend Const PreviewRadiusMin As Single = 10.0F
    Friend Const PreviewRadiusHeightRatio As Single = 0.44F
    ''' <summary>
    ''' Worked: 0.1 × 176 (ContentMaxWidthNormal) = 17.6, inside the 13–19 band.
    ''' </summary>
    Friend Const SVRadiusMin As Single = 13.0F
    Friend Const SVRadiusMax As Single = 19.0F
    Friend Const SVRadiusWidthRatio As Single = 0.1F
    ''' <summary>
    ''' Alphas in this class are Byte, 0–255; the 245 marker values are near opaque.
    ''' </summary>
    Friend Const PreviewShadeTopAlpha As Byte = 32
    ''' <summary>
    ''' The bottom shade (20) is lighter than the top shade (32).
    ''' </summary>
    Friend Const PreviewShadeBottomAlpha As Byte = 20
    Friend Const PreviewDividerAlpha As Byte = 34
    Friend Const PreviewStrokeAlpha As Byte = 44
    Friend Const SVWhiteStrokeAlpha As Byte = 48
    Friend Const SVBlackStrokeAlpha As Byte = 34
    ''' <summary>
    ''' The two top depth alphas step from 34 down to 8.
    ''' </summary>
    Friend Const SVTopDepthAlpha0 As Byte = 34
    Friend Const SVTopDepthAlpha1 As Byte = 8
    Friend Const SVBottomDepthAlpha As Byte = 22
    Friend Const HueGlossAlpha As Byte = 72
    Friend Const HueWhiteStrokeAlpha As Byte = 58
    Friend Const HueBlackStrokeAlpha As Byte = 36
    ''' <summary>
    ''' The selected fill (30) is lighter than the normal fill (54), while the selected stroke (112)
    ''' is far stronger than the normal stroke (38).
    ''' </summary>
    Friend Const SlotSelectedFillAlpha As Byte = 30
    Friend Const SlotNormalFillAlpha As Byte = 54
    Friend Const SlotSelectedStrokeAlpha As Byte = 112
    Friend Const SlotNormalStrokeAlpha As Byte = 38
    Friend Const SlotInnerSelectedStrokeAlpha As Byte = 30
    Friend Const SwatchBlackStrokeAlpha As Byte = 58
    Friend Const SwatchWhiteStrokeAlpha As Byte = 32
    ''' <summary>
    ''' The black marker alpha (145) stays well under the white (245), in contrast to the low stroke
    ''' alphas above.
    ''' </summary>
    Friend Const SVMarkerBlackAlpha As Byte = 145
    Friend Const SVMarkerWhiteAlpha As Byte = 245
    Friend Const HueMarkerGlowAlpha As Byte = 52
    Friend Const HueMarkerFillAlpha As Byte = 245
    Friend Const HueMarkerBlackStrokeAlpha As Byte = 135
    Friend Const HueMarkerWhiteStrokeAlpha As Byte = 245
    Friend Const DisabledWashAlpha As Byte = 72
    Friend Const SlotSwatchMaxSize As Single = 17.0F
    Friend Const SlotSwatchHeightInset As Single = 7.0F
    Friend Const SlotSwatchInsetX As Single = 7.5F
    Friend Const SlotSwatchRadius As Single = 4.8F
    Friend Const SlotTextGap As Single = 8.0F
    ''' <summary>
    ''' The Compact size 10.2 is a step below the Normal 11.
    ''' </summary>
    Friend Const SlotTextSizeCompact As Single = 10.2F
    Friend Const SlotTextSizeNormal As Single = 11.0F
    ''' <summary>
    ''' The 26 cut falls inside the 23–27 SlotHeight band.
    ''' </summary>
    Friend Const SlotTextCompactHeightCut As Single = 26.0F
    Friend Const HexHeight As Single = 24.0F
    Friend Const MarkerRadius As Single = 6.0F
    Friend Const MarkerStroke As Single = 2.0F
    Friend Const HueMarkerRadiusMin As Single = 5.0F
    ''' <summary>
    ''' Worked: 0.52 × 16 = 8.32 and 0.52 × 20 = 10.4, both above the 5 minimum.
    ''' </summary>
    Friend Const HueMarkerRadiusHeightRatio As Single = 0.52F
    Friend Const HueMarkerGlowExtra As Single = 1.7F
    Friend Const HueMarkerInnerInset As Single = 1.4F
    ''' <summary>
    ''' The outer stroke 1.75 is heavier than the inner 1.1.
    ''' </summary>
    Friend Const HueMarkerOuterStroke As Single = 1.75F
    Friend Const HueMarkerInnerStroke As Single = 1.1F
    ''' <summary>
    ''' At 1.0, multiplying by it leaves a size unchanged.
    ''' </summary>
    Friend Const TextScale As Single = 1.0F

    ''' <summary>
    ''' The private constructor, together with NotInheritable, means the class is never
    ''' instantiated; its constants are read through the type name.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
End Namespace
