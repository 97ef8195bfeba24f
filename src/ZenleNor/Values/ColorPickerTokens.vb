' Defines fixed sizes, gaps, ratios, angles and alpha levels for a colour picker, as constants on
' a class with a private constructor. Many sizes come in Compact and Normal pairs, with the
' Compact value the smaller of the two. Several heights are given as a ratio alongside a minimum
' and a maximum. The class has no logic, so every value is read directly and an edit changes all
' pickers at once.
Imports ZenleNor.General

Namespace ZenleNor.Values
    ''' <summary>
    ''' Structural and chromatic budgets for the curved DRAVOLIOColorPicker widget.
    ''' Color-role values are derived from the active JalriRex. Structural values stay tokenized.
    ''' </summary>
    Friend NotInheritable Class ColorPickerTokens

        ''' <summary>
        ''' At the 300 by 334 minimum size, the height is below the 350 compact height threshold
        ''' while the width stays above the 250 compact width threshold.
        ''' </summary>
        Friend Const MinWidth As Single = 300.0F
        Friend Const MinHeight As Single = 334.0F
        Friend Const OuterPad As Single = 14.0F
        Friend Const Gap As Single = 10.0F
        Friend Const CompactHeightThreshold As Single = 350.0F
        Friend Const CompactWidthThreshold As Single = 250.0F

        ''' <summary>
        ''' These minimums are named in pixels, unlike the DIP outer pad below. The layout minimums
        ''' of 150 by 196 exceed the content minimums of 136 by 174.
        ''' </summary>
        Friend Const MinLayoutWidthPx As Single = 150.0F
        Friend Const MinLayoutHeightPx As Single = 196.0F
        Friend Const MinContentWidthPx As Single = 136.0F
        Friend Const MinContentHeightPx As Single = 174.0F

        ''' <summary>
        ''' The 12 DIP outer pad comes with pixel bounds of 9 to 15.
        ''' </summary>
        Friend Const LayoutOuterPadDip As Single = 12.0F
        Friend Const LayoutOuterPadMinPx As Single = 9.0F
        Friend Const LayoutOuterPadMaxPx As Single = 15.0F

        Friend Const ContentMaxWidthCompact As Single = 250.0F
        Friend Const ContentMaxWidthNormal As Single = 306.0F

        ''' <summary>
        ''' Each Compact gap is one less than its Normal partner: 3 and 4, 5 and 6, 7 and 8.
        ''' </summary>
        Friend Const GapTinyCompact As Single = 3.0F
        Friend Const GapTinyNormal As Single = 4.0F
        Friend Const GapSmallCompact As Single = 5.0F
        Friend Const GapSmallNormal As Single = 6.0F
        Friend Const GapNormalCompact As Single = 7.0F
        Friend Const GapNormalNormal As Single = 8.0F

        ''' <summary>
        ''' A ratio of 0.122 applied to the 334 minimum height gives about 40.7, just inside the 40
        ''' to 50 range.
        ''' </summary>
        Friend Const PreviewHeightRatio As Single = 0.122F
        Friend Const PreviewHeightMin As Single = 40.0F
        Friend Const PreviewHeightMax As Single = 50.0F

        ''' <summary>
        ''' The 150 box height lies inside both the compact range of 110 to 170 and the normal range
        ''' of 138 to 226.
        ''' </summary>
        Friend Const SVBoxHeight As Single = 150.0F
        Friend Const SVMaxCompact As Single = 170.0F
        Friend Const SVMaxNormal As Single = 226.0F
        Friend Const SVMinCompact As Single = 110.0F
        Friend Const SVMinNormal As Single = 138.0F

        ''' <summary>
        ''' HueBarHeight equals HueHeightMax at 20. A ratio of 0.052 of 334 is about 17.4, inside
        ''' the 16 to 20 range.
        ''' </summary>
        Friend Const HueBarHeight As Single = 20.0F
        Friend Const HueHeightRatio As Single = 0.052F
        Friend Const HueHeightMin As Single = 16.0F
        Friend Const HueHeightMax As Single = 20.0F
        Friend Const HueInsetX As Single = 1.0F
        Friend Const RailExtraWidth As Single = 46.0F

        ''' <summary>
        ''' A ratio of 0.05 of 334 is 16.7, just above the 16 minimum.
        ''' </summary>
        Friend Const AlphaHeightRatio As Single = 0.05F
        Friend Const AlphaHeightMin As Single = 16.0F
        Friend Const AlphaHeightMax As Single = 20.0F
        Friend Const AlphaCheckerSize As Single = 5.0F

        ''' <summary>
        ''' A ratio of 0.092 of 334 is about 30.7, inside the 28 to 34 range.
        ''' </summary>
        Friend Const ApplyHeightRatio As Single = 0.092F
        Friend Const ApplyHeightMin As Single = 28.0F
        Friend Const ApplyHeightMax As Single = 34.0F

        ''' <summary>
        ''' A ratio of 0.112 of 334 is about 37.4, which is under the 40 floor.
        ''' </summary>
        Friend Const SlotHeight As Single = 30.0F
        Friend Const SlotHeightRatio As Single = 0.112F
        Friend Const SlotHeightMin As Single = 40.0F
        Friend Const SlotHeightMax As Single = 50.0F
        Friend Const SlotGap As Single = 8.0F
        Friend Const SlotGapCompact As Single = 5.0F
        Friend Const SlotGapNormal As Single = 6.0F

        Friend Const SurfacePadXCompact As Single = 8.0F
        Friend Const SurfacePadXNormal As Single = 9.0F
        Friend Const SurfacePadYCompact As Single = 9.0F
        Friend Const SurfacePadYNormal As Single = 10.0F

        ''' <summary>
        ''' At a 40 preview height the 0.44 ratio gives 17.6, above the 10 minimum. At a 150 width
        ''' the 0.1 ratio gives 15, inside 13 to 19.
        ''' </summary>
        Friend Const PreviewRadiusMin As Single = 10.0F
        Friend Const PreviewRadiusHeightRatio As Single = 0.44F
        Friend Const SVRadiusMin As Single = 13.0F
        Friend Const SVRadiusMax As Single = 19.0F
        Friend Const SVRadiusWidthRatio As Single = 0.1F

        ''' <summary>
        ''' All alpha values are bytes from 0 to 255, and the marker fills at 245 are close to
        ''' opaque.
        ''' </summary>
        Friend Const PreviewShadeTopAlpha As Byte = 44
        Friend Const PreviewShadeBottomAlpha As Byte = 28
        Friend Const PreviewDividerAlpha As Byte = 34
        Friend Const PreviewStrokeAlpha As Byte = 44

        Friend Const SVWhiteStrokeAlpha As Byte = 48
        Friend Const SVBlackStrokeAlpha As Byte = 34
        Friend Const SVTopDepthAlpha0 As Byte = 34
        Friend Const SVTopDepthAlpha1 As Byte = 8
        Friend Const SVBottomDepthAlpha As Byte = 22

        Friend Const HueGlossAlpha As Byte = 72
        Friend Const HueWhiteStrokeAlpha As Byte = 58
        Friend Const HueBlackStrokeAlpha As Byte = 36

        Friend Const SlotSelectedFillAlpha As Byte = 44
        Friend Const SlotNormalFillAlpha As Byte = 40
        Friend Const SlotSelectedStrokeAlpha As Byte = 112
        Friend Const SlotNormalStrokeAlpha As Byte = 38
        Friend Const SlotInnerSelectedStrokeAlpha As Byte = 30

        Friend Const SwatchBlackStrokeAlpha As Byte = 58
        Friend Const SwatchWhiteStrokeAlpha As Byte = 32

        Friend Const SVMarkerBlackAlpha As Byte = 145
        Friend Const SVMarkerWhiteAlpha As Byte = 245

        Friend Const HueMarkerGlowAlpha As Byte = 52
        Friend Const HueMarkerFillAlpha As Byte = 245
        Friend Const HueMarkerBlackStrokeAlpha As Byte = 135
        Friend Const HueMarkerWhiteStrokeAlpha As Byte = 245

        Friend Const DisabledWashAlpha As Byte = 72

        Friend Const SlotSwatchMaxSize As Single = 20.0F
        Friend Const SlotSwatchHeightInset As Single = 7.0F
        Friend Const SlotSwatchInsetX As Single = 7.5F
        Friend Const SlotSwatchRadius As Single = 4.8F
        Friend Const SlotTextGap As Single = 7.0F
        Friend Const SlotTextSizeCompact As Single = 10.2F
        Friend Const SlotTextSizeNormal As Single = 11.4F
        Friend Const SlotTextCompactHeightCut As Single = 26.0F
        Friend Const HexHeight As Single = 24.0F

        Friend Const MarkerRadius As Single = 5.0F
        Friend Const MarkerStroke As Single = 1.7F
        Friend Const RailMarkerGlowExtra As Single = 1.45F

        Friend Const HueMarkerRadiusMin As Single = 4.3F
        Friend Const HueMarkerRadiusHeightRatio As Single = 0.44F
        Friend Const HueMarkerGlowExtra As Single = 1.25F
        Friend Const HueMarkerInnerInset As Single = 1.1F
        Friend Const HueMarkerOuterStroke As Single = 1.55F
        Friend Const HueMarkerInnerStroke As Single = 0.95F

        Friend Const PreviewPanelGap As Single = 7.0F
        Friend Const PreviewPanelRadiusMin As Single = 8.0F
        Friend Const PreviewPanelRadiusMax As Single = 18.0F
        Friend Const PreviewPanelRadiusHeightRatio As Single = 0.32F
        Friend Const PreviewLabelTextSize As Single = 10.5F
        Friend Const PreviewLabelCompactTextSize As Single = 9.3F
        Friend Const PreviewHexTextSize As Single = 9.2F
        Friend Const PreviewHexCompactTextSize As Single = 8.2F
        Friend Const PreviewTextInsetX As Single = 11.0F
        Friend Const PreviewTextTopInset As Single = 7.0F
        Friend Const PreviewHexGapY As Single = 13.0F
        Friend Const ActivePreviewSwatchSize As Single = 24.0F
        Friend Const ActivePreviewSwatchInset As Single = 9.0F
        Friend Const SlotRightInset As Single = 9.0F
        Friend Const SlotHexTextSize As Single = 9.4F
        Friend Const SlotHexCompactTextSize As Single = 9.0F

        ''' <summary>
        ''' Wheel size ranges are 176 to 228 compact and 208 to 258 normal. The compact maximum
        ''' exceeds the normal minimum, so the two ranges overlap between 208 and 228.
        ''' </summary>
        Friend Const CircularContentMaxWidthCompact As Single = 268.0F
        Friend Const CircularContentMaxWidthNormal As Single = 304.0F
        Friend Const CircularWheelHorizontalInset As Single = 18.0F
        Friend Const CircularLowerCompositionHeight As Single = 108.0F
        Friend Const CircularWheelMinCompact As Single = 176.0F
        Friend Const CircularWheelMinNormal As Single = 208.0F
        Friend Const CircularWheelMaxCompact As Single = 228.0F
        Friend Const CircularWheelMaxNormal As Single = 258.0F
        ''' <summary>
        ''' The hue ring is 24 thick, with a 4 gap inside it.
        ''' </summary>
        Friend Const WheelHueThickness As Single = 24.0F
        Friend Const WheelInnerGap As Single = 4.0F
        ''' <summary>
        ''' Each role arc sweeps 43. The primary runs from 104 to 147 and the secondary from 33 to
        ''' 76, leaving 28 between them. The label centres of 126 and 55 sit near each arc's
        ''' midpoint of 125.5 and 54.5.
        ''' </summary>
        Friend Const RoleArcGapCompact As Single = 30.0F
        Friend Const RoleArcGapNormal As Single = 33.0F
        Friend Const RoleArcStroke As Single = 10.0F
        Friend Const RoleArcSweepAngle As Single = 43.0F
        Friend Const PrimaryArcStartAngle As Single = 104.0F
        Friend Const SecondaryArcStartAngle As Single = 33.0F
        Friend Const PrimaryLabelCenterAngle As Single = 126.0F
        Friend Const SecondaryLabelCenterAngle As Single = 55.0F
        Friend Const RoleArcLabelRadiusOffset As Single = 13.0F
        Friend Const RoleArcLabelTextSize As Single = 10.1F
        Friend Const RoleArcLabelLetterGap As Single = 0.0F
        Friend Const RoleArcLabelPathOffset As Single = -2.0F
        ''' <summary>
        ''' The apply toggle is 56 by 26 with a 7 gap above it, and its label is 18 high with a 5
        ''' gap.
        ''' </summary>
        Friend Const ApplyToggleWidth As Single = 56.0F
        Friend Const ApplyToggleHeight As Single = 26.0F
        Friend Const ApplyToggleTopGap As Single = 7.0F
        Friend Const ApplyLabelTopGap As Single = 5.0F
        Friend Const ApplyLabelHeight As Single = 18.0F
        Friend Const ApplyBlockHeight As Single = 46.0F
        ''' <summary>
        ''' Role arc alpha rises from 172 inactive to 238 active, and the hover and pressed lifts
        ''' are 28 and 44.
        ''' </summary>
        Friend Const CircularOuterStrokeAlpha As Byte = 36
        Friend Const RoleArcInactiveAlpha As Byte = 172
        Friend Const RoleArcActiveAlpha As Byte = 238
        Friend Const RoleArcHoverLiftAlpha As Byte = 28
        Friend Const RoleArcPressedLiftAlpha As Byte = 44

        Friend Const TextScale As Single = 1.0F

        Private Sub New()
        End Sub

    End Class
End Namespace
