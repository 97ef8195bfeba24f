' Defines fixed layout sizes in DIP, glyph strings, limits and byte alphas for a breadcrumb bar.
' The class has no behaviour, and its private constructor prevents instances.
Namespace ZenleNor.Values

Friend NotInheritable Class BreadcrumbTokens
    ''' <summary>
    ''' The widths step upward: 140 minimum, then a preferred range of 260 to 520.
    ''' </summary>
    Friend Const MinWidthDip As Single = 140
    Friend Const PreferredMinWidthDip As Single = 260
    Friend Const PreferredMaxWidthDip As Single = 520
    ''' <summary>
    ''' The nominal height of 36 sits above the 28 minimum.
    ''' </summary>
    Friend Const HeightDip As Single = 36
    Friend Const MinHeightDip As Single = 28
    Friend Const PaddingHorizontalDip As Single = 8
    Friend Const PaddingVerticalDip As Single = 4
    Friend Const ItemPaddingHorizontalDip As Single = 9
    Friend Const ItemPaddingVerticalDip As Single = 3
    Friend Const ItemMinWidthDip As Single = 22
    Friend Const SeparatorGapDip As Single = 3.5F
    Friend Const SeparatorWidthDip As Single = 12
    Friend Const ItemRadiusDip As Single = 9
    Friend Const FocusStrokeDip As Single = 1.2F

    Friend Const MaxItems As Integer = 16
    ''' <summary>
    ''' −1 lies outside every zero-based item index.
    ''' </summary>
    Friend Const DefaultSelectedIndex As Integer = -1

    Friend Const SeparatorText As String = "›"
    ''' <summary>
    ''' The right-to-left counterpart of SeparatorText, pointing the opposite way.
    ''' </summary>
    Friend Const RtlSeparatorText As String = "‹"
    Friend Const OverflowText As String = "…"
    Friend Const EmptyText As String = "Home"

    ''' <summary>
    ''' Byte alphas out of 255. For example, 218 is about 85% and 115 about 45% opacity.
    ''' </summary>
    Friend Const ItemHoverAlpha As Byte = 28
    Friend Const ItemPressedAlpha As Byte = 42
    Friend Const ItemSelectedAlpha As Byte = 34
    Friend Const FocusAlpha As Byte = 150
    Friend Const SeparatorAlpha As Byte = 135
    Friend Const TextAlpha As Byte = 218
    Friend Const MutedTextAlpha As Byte = 170
    Friend Const DisabledTextAlpha As Byte = 115
    Friend Const OverflowTextAlpha As Byte = 150

    Private Sub New()
    End Sub

End Class

End Namespace
