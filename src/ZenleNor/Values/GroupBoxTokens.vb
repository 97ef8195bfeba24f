' Supplies the group box's header, sizing, padding, floating title, title plate and plain surface
' measurements as Single constants, plus one separator alpha. Most names here have no Dip suffix,
' even though they sit beside Dip-suffixed stroke values.
Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    '''<summary>
    '''Named layout and alpha values for <c>GroupBox</c>.
    '''</summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class GroupBoxTokens
        Friend Const HeaderHeight As Single = 34.0F
        Friend Const PreferredMinWidth As Single = 280.0F
        ''' <summary>
        ''' Each preferred size is larger than its hard minimum: width 280 against 160, height 160
        ''' against 72, and body 96 against 24.
        ''' </summary>
        Friend Const PreferredMinHeight As Single = 160.0F
        Friend Const PreferredTitleExtraWidth As Single = 64.0F
        Friend Const PreferredBodyMinHeight As Single = 96.0F
        Friend Const MinWidth As Single = 160.0F
        Friend Const MinHeight As Single = 72.0F
        Friend Const MinBodyHeight As Single = 24.0F
        Friend Const ShadowVisualOverflow As Single = 10.0F
        Friend Const PaddingLeft As Single = 14.0F
        Friend Const PaddingTop As Single = 12.0F
        Friend Const PaddingRight As Single = 14.0F
        Friend Const PaddingBottom As Single = 14.0F
        Friend Const TitleInsetX As Single = 14.0F
        Friend Const TitlePadX As Single = 10.0F
        Friend Const TitlePadY As Single = 4.0F
        Friend Const BorderStrokeDip As Single = 1.0F
        Friend Const InnerStrokeDip As Single = 1.0F
        Friend Const HeaderBadgeMinWidth As Single = 42.0F
        Friend Const HeaderBadgeHeight As Single = 24.0F
        Friend Const FloatingTitlePadX As Single = 7.0F
        Friend Const FloatingTitleHeight As Single = 19.0F
        Friend Const FloatingTitleInsetX As Single = 18.0F
        Friend Const FloatingTitleRightInset As Single = 12.0F
        Friend Const FloatingTitleCutPadX As Single = 4.0F
        ''' <summary>
        ''' FloatingTitleHeight of 19 plus the 2 dip top and bottom cut pads gives 23 dip in total.
        ''' </summary>
        Friend Const FloatingTitleCutPadTop As Single = 2.0F
        Friend Const FloatingTitleCutPadBottom As Single = 2.0F
        Friend Const FloatingTitleDefaultLift As Single = 0.38F
        Friend Const TitlePlateBlurSigma As Single = 1.2F
        Friend Const TitlePlateHighlightOffsetY As Single = 1.4F
        Friend Const TitlePlateShadowLiftY As Single = 0.2F
        Friend Const PlainSurfaceOuterStrokeDip As Single = 1.0F
        Friend Const PlainSurfaceInnerInsetDip As Single = 1.0F
        ''' <summary>
        ''' At 0.65, PlainSurfaceInnerStrokeDip is thinner than the 1 dip outer stroke and the 1 dip
        ''' inner inset.
        ''' </summary>
        Friend Const PlainSurfaceInnerStrokeDip As Single = 0.65F
        Friend Const SeparatorInsetX As Single = 12.0F
        ''' <summary>
        ''' SeparatorAlpha is the only Byte here, and 18 out of 255 is about 7 percent opacity.
        ''' </summary>
        Friend Const SeparatorAlpha As Byte = 18

        Private Sub New()
        End Sub
    End Class
End Namespace
