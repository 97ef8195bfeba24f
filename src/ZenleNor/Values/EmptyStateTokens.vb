' Fixes the padding, illustration size, text line heights, minimum sizes and alpha levels for the
' centered empty-state placeholder as Friend constants. Nothing here is computed or stored at run
' time.
Namespace ZenleNor.Values
    ' ── EmptyState centered content placeholder token set ──
    Friend NotInheritable Class EmptyStateTokens
        Private Sub New()
        End Sub

        Friend Const PaddingHorizontalDip As Single = 28.0F
        Friend Const PaddingTopDip As Single = 26.0F
        Friend Const PaddingBottomDip As Single = 26.0F

        ''' <summary>
        ''' Adding the vertical values once each gives 26 + 64 + 16 + 28 + 7 + 22 + 26 = 189, which
        ''' is just under MinHeightDip of 190.
        ''' </summary>
        Friend Const IllustrationDiameterDip As Single = 64.0F
        Friend Const IllustrationTextGapDip As Single = 16.0F
        Friend Const TitleDescriptionGapDip As Single = 7.0F
        Friend Const TitleLineHeightDip As Single = 28.0F
        Friend Const DescriptionLineHeightDip As Single = 22.0F
        Friend Const MinWidthDip As Single = 300.0F
        Friend Const MinHeightDip As Single = 190.0F
        ''' <summary>
        ''' MaxTextWidthDip (420) plus both horizontal paddings (28 × 2) makes 476, which is above
        ''' MinWidthDip (300).
        ''' </summary>
        Friend Const MaxTextWidthDip As Single = 420.0F

        Friend Const WashAlpha As Byte = 18
        Friend Const TitleTextAlpha As Byte = 245
        Friend Const DescriptionTextAlpha As Byte = 210
        Friend Const IllustrationHaloAlpha As Byte = 30
        Friend Const IllustrationCardAlpha As Byte = 76
        Friend Const IllustrationStrokeAlpha As Byte = 150
        Friend Const IllustrationLineAlpha As Byte = 130
        Friend Const IllustrationStrokeDip As Single = 1.2F
        Friend Const IllustrationLineDip As Single = 1.4F
        ''' <summary>
        ''' This is a fraction of the illustration size. At a 64 dip diameter it gives 64 × 0.12 =
        ''' 7.68.
        ''' </summary>
        Friend Const IllustrationCornerRatio As Single = 0.12F
    End Class
End Namespace
