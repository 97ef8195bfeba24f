' Holds constant sizes, alpha bytes, item limits and the default label for a star rating, allowing
' up to ten items with a default maximum of five. It contains no logic and cannot be instantiated.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Values

    Friend NotInheritable Class RatingTokens
        Friend Const MinWidthDip As Single = 190.0F
        Friend Const PreferredWidthDip As Single = 260.0F
        Friend Const MaxWidthDip As Single = 520.0F
        Friend Const MinHeightDip As Single = 72.0F
        Friend Const ContractMinWidthDip As Single = 120.0F
        Friend Const ContractMinHeightDip As Single = 52.0F
        Friend Const PreferredHeightDip As Single = 92.0F
        Friend Const PaddingDip As Single = 14.0F
        Friend Const HeaderHeightDip As Single = 22.0F
        Friend Const StarSizeDip As Single = 24.0F
        ''' <summary>
        ''' Five stars of 24 with four gaps of 7 span 148, and adding two paddings of 14 gives 176.
        ''' Ten stars need 240 + 63 + 28 = 331.
        ''' </summary>
        Friend Const StarGapDip As Single = 7.0F
        Friend Const StarStrokeDip As Single = 1.25F
        Friend Const CardRadiusDip As Single = 16.0F
        Friend Const FocusStrokeDip As Single = 2.0F
        Friend Const MaxRatingItems As Integer = 10
        Friend Const DefaultMaximum As Integer = 5
        Friend Const TextAlpha As Byte = 232
        Friend Const MutedTextAlpha As Byte = 156
        Friend Const DisabledTextAlpha As Byte = 92
        ''' <summary>
        ''' Inactive stars use alpha 72 out of 255, which is under a third of full opacity.
        ''' </summary>
        Friend Const StarInactiveAlpha As Byte = 72
        Friend Const StarStrokeAlpha As Byte = 160
        Friend Const ValueTextAlpha As Byte = 168
        Friend Const CardFillAlpha As Byte = 24
        Friend Const DefaultLabel As String = "Rating"

        Private Sub New()
        End Sub
    End Class

End Namespace
