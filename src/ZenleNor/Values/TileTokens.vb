' Supplies the tile's caption and icon metrics, plus the fallback, viewport, minimum and row
' allowance values named Intrinsic, as Friend constants. One column count is held as a Double.
Namespace ZenleNor.Values
    ' ── Tile widget token set ──
    Friend NotInheritable Class TileTokens
        Private Sub New()
        End Sub

        Friend Const CaptionGap As Single = 7.0F
        Friend Const CaptionMaxWidthInset As Single = 8.0F
        Friend Const IconSize As Single = 24.0F
        Friend Const SurfaceVisualOverflowDip As Single = 6.0F
        Friend Const ContentInsetDip As Single = 10.0F
        ''' <summary>
        ''' The fallback size (360 × 240) lies inside the viewport width range of 240 to 620.
        ''' </summary>
        Friend Const IntrinsicFallbackWidthDip As Single = 360.0F
        Friend Const IntrinsicFallbackHeightDip As Single = 240.0F
        Friend Const IntrinsicViewportMinWidthDip As Single = 240.0F
        Friend Const IntrinsicViewportMaxWidthDip As Single = 620.0F
        Friend Const IntrinsicMinWidthDip As Single = 180.0F
        Friend Const IntrinsicMinHeightDip As Single = 140.0F
        Friend Const IntrinsicPreferredMinHeightDip As Single = 180.0F
        Friend Const IntrinsicHeaderAllowanceDip As Single = 32.0F
        ''' <summary>
        ''' Three rows plus the header allowance come to 3 × 112 + 32 = 368 dip.
        ''' </summary>
        Friend Const IntrinsicRowAllowanceDip As Single = 112.0F
        Friend Const IntrinsicEmptyVisibleRows As Integer = 2
        Friend Const IntrinsicMinVisibleRows As Integer = 2
        Friend Const IntrinsicMaxVisibleRows As Integer = 3
        ''' <summary>
        ''' This is a Double, unlike the Single values above, so arithmetic that mixes the two
        ''' widens to Double.
        ''' </summary>
        Friend Const IntrinsicAssumedColumns As Double = 3.0
    End Class
End Namespace
