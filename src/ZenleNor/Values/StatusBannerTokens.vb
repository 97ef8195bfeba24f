' Defines the status banner's paddings, icon and badge sizes, accent segment widths, text line
' heights, minimum size and alpha levels as Friend constants. The badge diameter is derived from
' the icon diameter.
Namespace ZenleNor.Values
    ' ── StatusBanner semantic inline feedback token set ──
    Friend NotInheritable Class StatusBannerTokens
        Private Sub New()
        End Sub

        Friend Const PaddingLeftDip As Single = 18.0F
        Friend Const PaddingTopDip As Single = 14.0F
        Friend Const PaddingRightDip As Single = 20.0F
        Friend Const PaddingBottomDip As Single = 14.0F
        ''' <summary>
        ''' Applying IconStrokeRatio to this diameter gives 30 × 0.085 = 2.55 dip.
        ''' </summary>
        Friend Const IconDiameterDip As Single = 30.0F
        ''' <summary>
        ''' This evaluates to 30 + 20 = 50, so it follows IconDiameterDip.
        ''' </summary>
        Friend Const IconBadgeDiameterDip As Single = IconDiameterDip + 20.0F
        Friend Const IconGapDip As Single = 15.0F
        Friend Const IconStrokeRatio As Single = 0.085F
        ''' <summary>
        ''' The accent segment is 74 dip wide with an icon and 10 dip without one.
        ''' </summary>
        Friend Const AccentSegmentWithIconWidthDip As Single = 74.0F
        Friend Const AccentSegmentWithoutIconWidthDip As Single = 10.0F
        Friend Const AccentContentOverlapDip As Single = 22.0F
        Friend Const ContentSurfaceInsetDip As Single = 2.0F
        Friend Const ContentTextInsetDip As Single = 20.0F
        Friend Const TitleMessageGapDip As Single = 4.0F
        Friend Const TitleLineHeightDip As Single = 18.0F
        Friend Const MessageLineHeightDip As Single = 21.0F
        Friend Const MinWidthDip As Single = 320.0F
        Friend Const MinHeightDip As Single = 86.0F

        Friend Const WashAlpha As Byte = 24
        ''' <summary>
        ''' The accent fill alpha runs from 82 down to an end value of 24.
        ''' </summary>
        Friend Const AccentPanelFillAlpha As Byte = 82
        Friend Const AccentPanelFillEndAlpha As Byte = 24
        Friend Const ContentSurfaceFillAlpha As Byte = 150
        Friend Const DisabledAccentAlpha As Byte = 98
        Friend Const IconBadgeFillAlpha As Byte = 246
        Friend Const IconBadgeBorderAlpha As Byte = 124
        Friend Const IconBadgeShadowAlpha As Byte = 32
        Friend Const IconFillAlpha As Byte = 224
        Friend Const IconGlyphAlpha As Byte = 245
        Friend Const TitleTextAlpha As Byte = 245
        Friend Const MessageTextAlpha As Byte = 214
    End Class
End Namespace
