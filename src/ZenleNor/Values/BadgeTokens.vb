' Holds the padding, minimum sizes, dot sizes and alpha levels for the badge widget as Friend
' constants, with no state and no behaviour.
Namespace ZenleNor.Values
    ' Badge widget token set
    Friend NotInheritable Class BadgeTokens
        Private Sub New()
        End Sub

        Friend Const PaddingHorizontalDip As Single = 8.0F
        Friend Const PaddingVerticalDip As Single = 3.0F
        Friend Const TextMeasureSafetyDip As Single = 2.0F
        Friend Const MinWidthDip As Single = 20.0F
        Friend Const MinHeightDip As Single = 18.0F
        ''' <summary>
        ''' DotDiameterDip (9) is smaller than DotMinSizeDip (12), so the minimum exceeds the dot
        ''' itself by 3 dip.
        ''' </summary>
        Friend Const DotDiameterDip As Single = 9.0F
        Friend Const DotMinSizeDip As Single = 12.0F

        Friend Const TextAlpha As Byte = 245
        Friend Const BorderAlpha As Byte = 120
        Friend Const FillTopAlpha As Byte = 214
        Friend Const FillMidAlpha As Byte = 196
        Friend Const FillBottomAlpha As Byte = 218
        Friend Const WashAlpha As Byte = 42
        Friend Const InnerGlossAlpha As Byte = 58
        ''' <summary>
        ''' TopLiftMix and BottomDepthMix are fractions between 0 and 1, not Byte alphas.
        ''' </summary>
        Friend Const TopLiftMix As Single = 0.2F
        Friend Const BottomDepthMix As Single = 0.16F
        Friend Const DisabledAlpha As Byte = 112
    End Class
End Namespace
