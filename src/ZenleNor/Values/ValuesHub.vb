' Holds the fixed design values for the UI (spacing, corner radii, toolbar, surface effects,
' toggle switch, loading skeleton, tooltip, top bar, background grain and floating chrome) as
' Friend constants. They sit in NotInheritable classes whose private constructors prevent
' instances, so members are read only through the class name. Names ending in Dip or Px carry
' their unit; the others state none. SurfaceFamilyRadiusProfiles is the only logic here. It maps a
' control kind to a surface family, a family to a RadiusProfile of three RadiusScale levels plus a
' capsule flag, and a level to one of the CornerRadiusTokens values.
Imports ZenleNor.Values.CommonEnums

#Region "Core Spacing Values"
Namespace ZenleNor.Values
    ''' <summary>
    ''' Spacing steps run 1, 6, 10, 14, 18, 24. From Xs upward each step adds 4, except the last,
    ''' which adds 6.
    ''' </summary>
    Friend NotInheritable Class CoreSpacingTokens
        Friend Const Ss As Single = 1.0F
        Friend Const Xs As Single = 6.0F
        Friend Const Sm As Single = 10.0F
        Friend Const Md As Single = 14.0F
        Friend Const Lg As Single = 18.0F
        Friend Const Xl As Single = 24.0F

        ''' <summary>
        ''' Private, so this class, like each class in this file, cannot be instantiated.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace
#End Region

#Region "Corner Radius Values"
Namespace ZenleNor.Values
    ''' <summary>
    ''' Listed from smallest to largest. RadiusDip maps each RadiusScale name to the constant of the
    ''' same name, and Lx is also its result for any unmatched value.
    ''' </summary>
    Friend NotInheritable Class CornerRadiusTokens
        Friend Const Ss As Single = 1.0F
        Friend Const Sm As Single = 6.0F
        Friend Const Sl As Single = 8.0F
        Friend Const Mm As Single = 10.0F
        Friend Const Ml As Single = 12.0F
        Friend Const Ll As Single = 16.0F
        Friend Const Lx As Single = 20.0F

        Private Sub New()
        End Sub
    End Class
End Namespace
#End Region

#Region "Toolbar Values"
Namespace ZenleNor.Values
    ''' <summary>
    ''' Holds two sizing sets: the plain toolbar (padding 10, item height 28) and a larger
    ''' command-bar set (padding 12, item height 34, icon buttons 34 wide).
    ''' </summary>
    Friend NotInheritable Class ToolbarTokens
        Friend Const HorizontalPadding As Single = 10.0F
        Friend Const VerticalInset As Single = 3.0F
        Friend Const Gap As Single = 8.0F
        Friend Const ItemHeight As Single = 28.0F
        Friend Const ItemMinHeight As Single = 8.0F
        Friend Const DefaultButtonWidth As Single = 28.0F
        Friend Const DefaultSeparatorWidth As Single = 10.0F
        Friend Const DefaultSpacerWidth As Single = 8.0F
        Friend Const SearchBoxWidth As Single = 180.0F
        Friend Const SearchBoxMinWidth As Single = 90.0F
        Friend Const CommandBarHorizontalPadding As Single = 12.0F
        Friend Const CommandBarVerticalInset As Single = 5.0F
        Friend Const CommandBarGap As Single = 8.0F
        Friend Const CommandBarItemHeight As Single = 34.0F
        Friend Const CommandBarIconButtonWidth As Single = 34.0F
        Friend Const CommandBarSeparatorWidth As Single = 12.0F
        ''' <summary>
        ''' The command button width bounds of 72 and 180 equal PathDisplayMinWidth and
        ''' SearchBoxWidth.
        ''' </summary>
        Friend Const CommandButtonMinimumWidth As Single = 72.0F
        Friend Const CommandButtonMaximumWidth As Single = 180.0F
        Friend Const CommandButtonMinimumHeight As Single = 30.0F
        Friend Const CommandButtonHorizontalPadding As Single = 28.0F
        Friend Const CommandButtonAverageTextWidth As Single = 7.2F
        Friend Const CommandButtonIconReserveWidth As Single = 22.0F
        Friend Const SeparatorMinWidth As Single = 6.0F
        Friend Const SeparatorMaxWidth As Single = 20.0F
        Friend Const SeparatorMinHeight As Single = 20.0F
        Friend Const SeparatorVerticalInset As Single = 5.0F
        Friend Const SeparatorStrokeWidth As Single = 1.0F
        ''' <summary>
        ''' Alpha on the 0–255 scale: 55 is about 22% opacity.
        ''' </summary>
        Friend Const SeparatorAlpha As Byte = 55
        Friend Const SpacerMinWidth As Single = 0.0F
        Friend Const SpacerMinHeight As Single = 1.0F
        Friend Const PathDisplayFallbackText As String = "This PC"
        Friend Const PathDisplayMinDesiredWidth As Single = 120.0F
        Friend Const PathDisplayTextExtraWidth As Single = 20.0F
        Friend Const PathDisplayHeight As Single = 28.0F
        Friend Const PathDisplayMinWidth As Single = 72.0F
        Friend Const PathDisplayMinHeight As Single = 24.0F
        Friend Const PathDisplayMaxHeight As Single = 36.0F
        Friend Const PathDisplayContentInsetX As Single = 10.0F
        Friend Const PathDisplayVisualOverflow As Single = 1.0F
        Friend Const PathDisplayRadius As Single = 8.0F
        Friend Const PathDisplayStrokeWidth As Single = 1.0F
        ''' <summary>
        ''' These three alphas are about 7%, 18% and 82% opacity.
        ''' </summary>
        Friend Const PathDisplayBackgroundAlpha As Byte = 18
        Friend Const PathDisplayBorderAlpha As Byte = 45
        Friend Const PathDisplayTextAlpha As Byte = 210
        Friend Const PathDisplayTextSize As Single = 12.0F

        Friend Const MinimumUsableLogicalWidth As Single = 1.0F
        Friend Const MinimumUsablePixelSize As Single = 1.0F
        ''' <summary>
        ''' Half a pixel, the same step as SurfaceTokens.FxSnapStepPx.
        ''' </summary>
        Friend Const PixelOverlapTolerance As Single = 0.5F

        Private Sub New()
        End Sub
    End Class
End Namespace
#End Region

#Region "UI CRAFT FX Values"
Namespace ZenleNor.Values
    Friend NotInheritable Class SurfaceTokens
        Friend Const FxRingStroke As Single = 1.05F
        Friend Const FxRingInset As Single = 0.0F
        Friend Const FxRingMinStrokePx As Single = 1.0F
        ''' <summary>
        ''' 0.5 is the same half-pixel step that BaselineY rounds text baselines to.
        ''' </summary>
        Friend Const FxSnapStepPx As Single = 0.5F

        Friend Const FxOverlayFillInset As Single = 0.0F

        ''' <summary>
        ''' The shine alphas fall from 150 (about 59%) through 55 to 0, which is fully transparent.
        ''' </summary>
        Friend Const AcrylicSurfaceShineA0 As Byte = 150
        Friend Const AcrylicSurfaceShineA1 As Byte = 55
        Friend Const AcrylicSurfaceShineA2 As Byte = 0

        ''' <summary>
        ''' Three stop positions between 0 and 1, in the same count and order as the three alphas
        ''' above.
        ''' </summary>
        Friend Const AcrylicBodyStop0 As Single = 0.0F
        Friend Const AcrylicBodyStop1 As Single = 0.55F
        Friend Const AcrylicBodyStop2 As Single = 1.0F

        Friend Const AcrylicShineInsetPx As Single = 2.0F
        Friend Const AcrylicShineHeightRatio As Single = 0.46F
        Friend Const AcrylicShineCornerShrinkPx As Single = 2.0F
        ''' <summary>
        ''' The shine stops differ from the body stops only in the middle value, 0.7 against 0.55.
        ''' </summary>
        Friend Const AcrylicShineStop0 As Single = 0.0F
        Friend Const AcrylicShineStop1 As Single = 0.7F
        Friend Const AcrylicShineStop2 As Single = 1.0F

        Friend Const AcrylicInnerBorderInsetDip As Single = 1.0F

        ''' <summary>
        ''' With these values AcrylicShadowPadSigmaMul × sigma is 3 × 5 = 15 px, which is above the
        ''' 6 px AcrylicShadowPadMinPx.
        ''' </summary>
        Friend Const AcrylicShadowSigmaPx As Single = 5.0F
        Friend Const AcrylicShadowOffsetYPx As Single = 2.2F
        ''' <summary>
        ''' The pressed shadow alpha of 26 is lighter than the normal 38.
        ''' </summary>
        Friend Const AcrylicShadowAlphaNormal As Byte = 38
        Friend Const AcrylicShadowAlphaPressed As Byte = 26
        Friend Const AcrylicShadowPadMinPx As Integer = 6
        Friend Const AcrylicShadowPadSigmaMul As Single = 3.0F

        Private Sub New()
        End Sub
    End Class
End Namespace
#End Region

#Region "Toggle Switch Values"
Namespace ZenleNor.Values
    Friend NotInheritable Class ToggleSwitchTokens
        ''' <summary>
        ''' The track Height of 20 is below MinHeight 24, so the control's minimum height exceeds
        ''' its track.
        ''' </summary>
        Friend Const Width As Single = 36.0F
        Friend Const Height As Single = 20.0F
        Friend Const MinHeight As Single = 24.0F
        Friend Const LabelGap As Single = 8.0F
        Friend Const TextPadRight As Single = 4.0F
        Friend Const HitPadAfterText As Single = 6.0F
        Friend Const MinLabelWidth As Single = 18.0F
        Friend Const VerticalTextSafetyPad As Single = 4.0F
        Friend Const FallbackCharacterWidth As Single = 7.0F
        Friend Const FallbackTextHeight As Single = 17.0F
        Friend Const ThumbInset As Single = 2.0F
        Friend Const ThumbPressedExtraInset As Single = 0.5F
        Friend Const FocusRingInset As Single = 0.0F
        Friend Const FocusRingWidth As Single = 1.05F
        Friend Const OnFillAlpha As Byte = 54
        Friend Const OnRingAlpha As Byte = 88
        ''' <summary>
        ''' Disabled alphas are about 55% for the thumb and 38% for the track.
        ''' </summary>
        Friend Const DisabledThumbAlpha As Byte = 140
        Friend Const DisabledTrackAlpha As Byte = 96
        ''' <summary>
        ''' A compile-time False, so any code that branches on it keeps only the False branch.
        ''' </summary>
        Friend Const ShadowEnabled As Boolean = False

        Private Sub New()
        End Sub
    End Class
End Namespace
#End Region

#Region "Loading Skeleton Values"
Namespace ZenleNor.Values
    Friend NotInheritable Class LoadingSkeletonTokens
        ''' <summary>
        ''' Each default count sits inside its bounds: 4 rows within 1–12 and 3 lines within 1–6.
        ''' </summary>
        Friend Const DefaultRowCount As Integer = 4
        Friend Const DefaultLineCount As Integer = 3
        Friend Const MinRows As Integer = 1
        Friend Const MaxRows As Integer = 12
        Friend Const MinLines As Integer = 1
        Friend Const MaxLines As Integer = 6
        Friend Const PaddingHorizontalDip As Single = 18.0F
        Friend Const PaddingTopDip As Single = 18.0F
        Friend Const PaddingBottomDip As Single = 18.0F
        Friend Const RowGapDip As Single = 14.0F
        Friend Const LineGapDip As Single = 8.0F
        Friend Const RowHeightDip As Single = 44.0F
        Friend Const LineHeightDip As Single = 10.0F
        Friend Const BlockHeightDip As Single = 58.0F
        Friend Const AvatarDiameterDip As Single = 34.0F
        Friend Const AvatarTextGapDip As Single = 12.0F
        ''' <summary>
        ''' MinWidthDip and MaxPreferredWidthDip bound the width range at 220 to 520 dip.
        ''' </summary>
        Friend Const MinWidthDip As Single = 220.0F
        Friend Const MaxPreferredWidthDip As Single = 520.0F
        Friend Const CornerRadiusDip As Single = 7.0F
        ''' <summary>
        ''' Half of the 34 dip avatar diameter is 17, the radius of a full circle of that size.
        ''' </summary>
        Friend Const AvatarRadiusRatio As Single = 0.5F
        ''' <summary>
        ''' Skeleton alphas stay low, between 10 (about 4%) and 42 (about 16%).
        ''' </summary>
        Friend Const SurfaceWashAlpha As Byte = 10
        Friend Const BarBaseAlpha As Byte = 34
        Friend Const BarAccentAlpha As Byte = 20
        Friend Const AvatarAlpha As Byte = 42
        Friend Const StrokeAlpha As Byte = 18
        Friend Const FallbackGray As Byte = 126

        Private Sub New()
        End Sub
    End Class
End Namespace
#End Region

#Region "Tooltip Values"
Namespace ZenleNor.Values
    Friend NotInheritable Class TooltipTokens
        ''' <summary>
        ''' Width stays within 46–320. MinTextWidth 32 plus PaddingX on both sides makes 52, a
        ''' little above MinWidth.
        ''' </summary>
        Friend Const MinWidth As Single = 46.0F
        Friend Const MaxWidth As Single = 320.0F
        Friend Const MinHeight As Single = 24.0F
        Friend Const MaxLines As Integer = 8
        Friend Const MinTextWidth As Single = 32.0F
        Friend Const PaddingX As Single = 10.0F
        Friend Const PaddingY As Single = 6.0F
        Friend Const OffsetX As Single = 12.0F
        Friend Const OffsetY As Single = 18.0F
        Friend Const ScreenGap As Single = 8.0F
        Friend Const CornerRadius As Single = 8.0F

        Private Sub New()
        End Sub
    End Class
End Namespace
#End Region

#Region "TopBar Values"
Namespace ZenleNor.Values
    Friend NotInheritable Class TopBarTokens
        ''' <summary>
        ''' A fractional height in the file's design units.
        ''' </summary>
        Friend Const Height As Single = 48.6F
        Friend Const PaddingX As Single = 16.0F
        Friend Const PaddingY As Single = 9.0F

        Friend Const TitleMaxWidthRatio As Single = 0.62F
        Friend Const TitleBaselineNudge As Single = 0.0F

        Friend Const BaseDarkenT As Single = 0.22F
        Friend Const MatteGradTopT As Single = 0.08F
        Friend Const MatteGradBotT As Single = 0.10F

        ''' <summary>
        ''' SheenAlphaBase, EdgeVignetteAlpha, TopHairlineAlpha and ArtSlashesAlpha are all 0, which
        ''' is fully transparent. These top bar alphas are typed Integer, unlike the Byte alphas in
        ''' the other classes, but every one stays within 0–255.
        ''' </summary>
        Friend Const SheenAlphaBase As Integer = 0

        Friend Const BottomSeparatorAlpha As Integer = 44
        Friend Const BottomSeparatorH As Single = 1.0F
        Friend Const BottomSeparatorInsetX As Single = 0.0F

        Friend Const ShadowAlpha As Integer = 28
        Friend Const ShadowOffsetY As Single = 1.2F
        Friend Const ShadowBlurSigma As Single = 1.2F
        Friend Const ShadowPad As Single = 8.0F

        Friend Const MinimumUsablePx As Single = 1.0F
        Friend Const TitleMinimumWidthPx As Single = 10.0F
        Friend Const TitleMinimumHeightPx As Single = 6.0F
        Friend Const LogoMinimumAvailableWidthPx As Single = 12.0F

        ''' <summary>
        ''' The logo aspect 111.73 to 66.5 is about 1.68. At LogoHeightRatio 0.64 of the 48.6
        ''' Height, about 31.1, that aspect gives a width of about 52.3.
        ''' </summary>
        Friend Const LogoAspectWidth As Single = 111.73F
        Friend Const LogoAspectHeight As Single = 66.5F
        Friend Const LogoHeightRatio As Single = 0.64F
        Friend Const LogoMaxBarWidthRatio As Single = 0.70F
        Friend Const LogoMaxAvailableWidthRatio As Single = 0.78F

        ''' <summary>
        ''' Each Min variant here sits just below its normal value: gap 2 against 2.5 and stroke
        ''' 1.75 against 1.85.
        ''' </summary>
        Friend Const MenuButtonMaxSize As Single = 40.0F
        Friend Const MenuButtonVerticalInset As Single = 12.0F
        Friend Const MenuButtonLeftInset As Single = 8.0F
        Friend Const MenuButtonRadius As Single = 7.5F
        Friend Const MenuButtonHamburgerWidthRatio As Single = 0.28F
        Friend Const MenuButtonHamburgerGapMin As Single = 2.0F
        Friend Const MenuButtonHamburgerGap As Single = 2.5F
        Friend Const MenuButtonHamburgerStrokeMin As Single = 1.75F
        Friend Const MenuButtonHamburgerStroke As Single = 1.85F

        Friend Const FloatBackdropExtentDip As Single = 4000.0F
        Friend Const StaticCachePadMinPx As Single = 4.0F
        Friend Const StaticCachePadDip As Single = 22.0F

        Friend Const TitleScaleMul As Single = 1.08F
        Friend Const TitleAlpha As Integer = 252
        Friend Const TitleEmbossAlpha As Integer = 22
        Friend Const TitleEmbossOffsetY As Single = 0.55F
        ''' <summary>
        ''' TitleLumaDarkCut 0.42 is well above SmartLumaDarkCut 0.22; both are fractions between 0
        ''' and 1.
        ''' </summary>
        Friend Const TitleLumaDarkCut As Single = 0.42F
        Friend Const TitlePaperMixT As Single = 0.22F
        Friend Const TitleInkMixT As Single = 0.16F

        Friend Const EdgeVignetteAlpha As Integer = 0
        Friend Const EdgeVignetteWidthFrac As Single = 0.16F

        Friend Const TopHairlineAlpha As Integer = 0
        Friend Const TopHairlineH As Single = 1.0F
        Friend Const TopHairlineInsetX As Single = 10.0F

        Friend Const ArtSlashesAlpha As Integer = 0
        Friend Const ArtRegionWFrac As Single = 0.33F
        Friend Const ArtSlashStrokeW As Single = 1.0F
        Friend Const ArtSlashGap As Single = 10.0F
        Friend Const ArtSlashX0Frac As Single = 0.20F
        Friend Const ArtSlashDXFrac As Single = 0.18F
        Friend Const ArtSlashYTopFrac As Single = 0.22F
        Friend Const ArtSlashYBotFrac As Single = 0.18F

        ''' <summary>
        ''' All the values in this group are fractions between 0 and 1.
        ''' </summary>
        Friend Const SmartLumaDarkCut As Single = 0.22F
        Friend Const OcclDarkenT As Single = 0.56F
        Friend Const OcclAnchorDarkT As Single = 0.10F
        Friend Const OcclSilverT As Single = 0.16F
        Friend Const OcclAnchorLightT As Single = 0.08F

        Private Sub New()
        End Sub
    End Class
End Namespace
#End Region

#Region "Background Effects Values"
Namespace ZenleNor.Values
    ''' <summary>
    ''' GrainTileMinPx and GrainTileMaxPx bound the tile at 32 to 220 px. The 72 dip base falls
    ''' inside that range at scale 1.
    ''' </summary>
    Friend NotInheritable Class BackgroundEffectsTokens
        Friend Const TintStrength As Single = 0.16F
        Friend Const TintMix As Single = 0.45F
        Friend Const GrainAlpha As Byte = 18
        Friend Const GrainScale As Single = 1.0F
        Friend Const NoiseFrequency As Single = 0.95F
        Friend Const NoiseOctaves As Integer = 2
        Friend Const GrainBaseTileDip As Single = 72.0F
        Friend Const GrainScaleMin As Single = 0.6F
        Friend Const GrainTileMinPx As Integer = 32
        Friend Const GrainTileMaxPx As Integer = 220

        Private Sub New()
        End Sub
    End Class
End Namespace
#End Region

#Region "Float Chrome Values"
Namespace ZenleNor.Values
    Friend NotInheritable Class FloatChromeTokens
        ''' <summary>
        ''' DefaultWidth 420 lies inside the 320–720 range set by MinWidth and MaxWidth.
        ''' </summary>
        Friend Const MinWidth As Single = 320.0F
        Friend Const MaxWidth As Single = 720.0F
        Friend Const DefaultWidth As Single = 420.0F
        Friend Const DefaultHeight As Single = 280.0F
        Friend Const ContentPadX As Single = 18.0F
        Friend Const ContentPadY As Single = 18.0F
        Friend Const FooterHeight As Single = 52.0F
        Friend Const FooterGap As Single = 10.0F
        Friend Const ActionButtonHeight As Single = 34.0F

        Private Sub New()
        End Sub
    End Class
End Namespace
#End Region

#Region "Surface Family Radii Values"
Namespace ZenleNor.Values

    ''' <summary>
    ''' Resolves corner radii in two steps: a family becomes RadiusProfile levels, and RadiusDip
    ''' turns a level into a dip value.
    ''' </summary>
    Friend NotInheritable Class SurfaceFamilyRadiusProfiles

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each named level returns the CornerRadiusTokens constant of the same name; any other
        ''' value, Lx included, gives 20. For example, Mm gives 10 and Ml gives 12.
        ''' </summary>
        Friend Shared Function RadiusDip(scale As RadiusScale) As Single
            Select Case scale
                Case RadiusScale.Ss
                    Return CornerRadiusTokens.Ss
                Case RadiusScale.Sm
                    Return CornerRadiusTokens.Sm
                Case RadiusScale.Sl
                    Return CornerRadiusTokens.Sl
                Case RadiusScale.Mm
                    Return CornerRadiusTokens.Mm
                Case RadiusScale.Ml
                    Return CornerRadiusTokens.Ml
                Case RadiusScale.Ll
                    Return CornerRadiusTokens.Ll
                Case Else
                    Return CornerRadiusTokens.Lx
            End Select
        End Function

        ''' <summary>
        ''' Interaction and Shadow read their own profile fields, and every other layer value takes
        ''' Surface. For example, Card with the Shadow layer gives Ll, which RadiusDip turns into
        ''' 16.
        ''' </summary>
        Friend Shared Function RadiusScaleForFamily(fam As SurfaceFamily, layer As RadiusLayer) As RadiusScale
            Dim profile As RadiusProfile = RadiusProfileForFamily(fam)
            Select Case layer
                Case RadiusLayer.Interaction
                    Return profile.Interaction
                Case RadiusLayer.Shadow
                    Return profile.Shadow
                Case Else
                    Return profile.Surface
            End Select
        End Function

        ''' <summary>
        ''' The kind-to-family step is left to MapKindToFamily, and the family rules below then
        ''' apply unchanged.
        ''' </summary>
        Friend Shared Function RadiusProfileForKind(kind As ControlKind) As RadiusProfile
            Return RadiusProfileForFamily(MapKindToFamily(kind))
        End Function

        Friend Shared Function RadiusProfileForFamily(fam As SurfaceFamily) As RadiusProfile
            ' Ml at all three layers without capsule is the result for any family not listed
            ' below.
            Dim profile As New RadiusProfile With {
                .Surface = RadiusScale.Ml,
                .Interaction = RadiusScale.Ml,
                .Shadow = RadiusScale.Ml,
                .IsCapsule = False
            }

            ' Every case sets all three levels, so only IsCapsule ever keeps its default. Only
            ' RadioButton, ToggleSwitch and ColorPickerMarker set IsCapsule to True. Here it is
            ' just returned and never changes a radius.
            Select Case fam
                Case SurfaceFamily.Input, SurfaceFamily.ComboBox
                    profile.Surface = RadiusScale.Mm
                    profile.Interaction = RadiusScale.Mm
                    profile.Shadow = RadiusScale.Mm
                ' Card, and Toast further down, keep a 12 dip surface under a larger 16 dip
                ' shadow.
                Case SurfaceFamily.Card
                    profile.Surface = RadiusScale.Ml
                    profile.Interaction = RadiusScale.Ml
                    profile.Shadow = RadiusScale.Ll
                Case SurfaceFamily.Media
                    profile.Surface = RadiusScale.Mm
                    profile.Interaction = RadiusScale.Mm
                    profile.Shadow = RadiusScale.Mm
                Case SurfaceFamily.TopBar
                    profile.Surface = RadiusScale.Ml
                    profile.Interaction = RadiusScale.Ml
                    profile.Shadow = RadiusScale.Ml
                Case SurfaceFamily.DataGrid
                    profile.Surface = RadiusScale.Mm
                    profile.Interaction = RadiusScale.Mm
                    profile.Shadow = RadiusScale.Mm
                Case SurfaceFamily.Chart
                    profile.Surface = RadiusScale.Ml
                    profile.Interaction = RadiusScale.Ml
                    profile.Shadow = RadiusScale.Ml
                Case SurfaceFamily.PropertyGrid
                    profile.Surface = RadiusScale.Ml
                    profile.Interaction = RadiusScale.Ml
                    profile.Shadow = RadiusScale.Ml
                ' These families share Mm, 10 dip, at every layer.
                Case SurfaceFamily.SelectorItem,
                        SurfaceFamily.ListSurface,
                        SurfaceFamily.Row,
                        SurfaceFamily.Fenster,
                        SurfaceFamily.DropDown,
                        SurfaceFamily.Menu,
                        SurfaceFamily.ListBox,
                        SurfaceFamily.Chip,
                        SurfaceFamily.ButtonDravolio,
                        SurfaceFamily.SegmentedControl,
                        SurfaceFamily.ScrollBar,
                        SurfaceFamily.Tile,
                        SurfaceFamily.ProgressBar,
                        SurfaceFamily.TabStrip,
                        SurfaceFamily.Tooltip,
                        SurfaceFamily.TabItem,
                        SurfaceFamily.ContextMenu,
                        SurfaceFamily.DropDownMenu,
                        SurfaceFamily.TileBox
                    profile.Surface = RadiusScale.Mm
                    profile.Interaction = RadiusScale.Mm
                    profile.Shadow = RadiusScale.Mm
                ' The only family whose shadow level is below its surface level: Sm gives 6 dip
                ' under a 10 dip surface.
                Case SurfaceFamily.ButtonTal
                    profile.Surface = RadiusScale.Mm
                    profile.Interaction = RadiusScale.Mm
                    profile.Shadow = RadiusScale.Sm
                ' The only family using Sl, 8 dip, at all layers.
                Case SurfaceFamily.CheckBox
                    profile.Surface = RadiusScale.Sl
                    profile.Interaction = RadiusScale.Sl
                    profile.Shadow = RadiusScale.Sl
                ' Capsule families still carry Mm levels, so RadiusDip returns 10 for them.
                Case SurfaceFamily.RadioButton,
                        SurfaceFamily.ToggleSwitch
                    profile.Surface = RadiusScale.Mm
                    profile.Interaction = RadiusScale.Mm
                    profile.Shadow = RadiusScale.Mm
                    profile.IsCapsule = True
                Case SurfaceFamily.Toast
                    profile.Surface = RadiusScale.Ml
                    profile.Interaction = RadiusScale.Ml
                    profile.Shadow = RadiusScale.Ll
                Case SurfaceFamily.GroupBox,
                        SurfaceFamily.ColorPicker,
                        SurfaceFamily.ColorPickerPreview,
                        SurfaceFamily.ColorPickerSVBox,
                        SurfaceFamily.ColorPickerHueBar,
                        SurfaceFamily.ColorPickerSlot
                    profile.Surface = RadiusScale.Ml
                    profile.Interaction = RadiusScale.Ml
                    profile.Shadow = RadiusScale.Ml
                Case SurfaceFamily.ColorPickerSwatch,
                        SurfaceFamily.GroupBoxTitlePlate
                    profile.Surface = RadiusScale.Mm
                    profile.Interaction = RadiusScale.Mm
                    profile.Shadow = RadiusScale.Mm
                ' Same levels as ColorPickerSwatch, with the capsule flag added.
                Case SurfaceFamily.ColorPickerMarker
                    profile.Surface = RadiusScale.Mm
                    profile.Interaction = RadiusScale.Mm
                    profile.Shadow = RadiusScale.Mm
                    profile.IsCapsule = True
                ' Same result as Input, Media and DataGrid: Mm at every layer.
                Case SurfaceFamily.PanelShell
                    profile.Surface = RadiusScale.Mm
                    profile.Interaction = RadiusScale.Mm
                    profile.Shadow = RadiusScale.Mm
            End Select

            ' RadiusProfile is assigned field by field here and returned to the caller.
            Return profile
        End Function

    End Class

End Namespace
#End Region
