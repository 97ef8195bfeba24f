' Sets the compact validation message's paddings, icon size and stroke ratio, minimum size and
' alpha levels as Friend constants.
Namespace ZenleNor.Values
    ' ── ValidationMessage compact inline feedback token set ──
    Friend NotInheritable Class ValidationMessageTokens
        Private Sub New()
        End Sub

        Friend Const PaddingLeftDip As Single = 2.0F
        Friend Const PaddingTopDip As Single = 3.0F
        Friend Const PaddingRightDip As Single = 2.0F
        Friend Const PaddingBottomDip As Single = 3.0F
        ''' <summary>
        ''' Applying IconStrokeRatio to this diameter gives 14 × 0.085 = 1.19 dip.
        ''' </summary>
        Friend Const IconDiameterDip As Single = 14.0F
        Friend Const IconGapDip As Single = 6.0F
        Friend Const IconStrokeRatio As Single = 0.085F
        ''' <summary>
        ''' The top padding, icon and bottom padding add up to 3 + 14 + 3 = 20, which is under this
        ''' 22 dip minimum.
        ''' </summary>
        Friend Const MinHeightDip As Single = 22.0F
        Friend Const MinWidthDip As Single = 96.0F

        Friend Const TextAlpha As Byte = 235
        Friend Const IconFillAlpha As Byte = 235
        Friend Const IconGlyphAlpha As Byte = 245
    End Class
End Namespace
