' Provides the size limits, node metrics, page-count defaults and bounds, navigation glyph strings
' and alpha levels for the pagination widget as Friend constants. Lengths are Single, page counts
' are Integer, and glyphs are one-character strings.
Namespace ZenleNor.Values
    ' ── Pagination widget token set ──
    Friend NotInheritable Class PaginationTokens
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The widths keep MinWidthDip (220) ≤ PreferredMinWidthDip (320) ≤ PreferredMaxWidthDip
        ''' (620).
        ''' </summary>
        Friend Const MinWidthDip As Single = 220.0F
        Friend Const PreferredMinWidthDip As Single = 320.0F
        Friend Const PreferredMaxWidthDip As Single = 620.0F
        Friend Const HeightDip As Single = 40.0F
        Friend Const MinHeightDip As Single = 32.0F

        Friend Const PaddingHorizontalDip As Single = 8.0F
        Friend Const PaddingVerticalDip As Single = 4.0F
        Friend Const NodeGapDip As Single = 5.0F
        Friend Const NodeMinWidthDip As Single = 32.0F
        Friend Const NavigationNodeWidthDip As Single = 34.0F
        Friend Const SummaryNodeMinWidthDip As Single = 68.0F
        Friend Const NodePaddingHorizontalDip As Single = 10.0F
        Friend Const NodeRadiusDip As Single = 10.0F
        Friend Const FocusStrokeDip As Single = 1.2F

        ''' <summary>
        ''' The defaults describe a single page that is also the current one.
        ''' </summary>
        Friend Const DefaultTotalPages As Integer = 1
        Friend Const DefaultCurrentPage As Integer = 1
        ''' <summary>
        ''' The window bounds keep 3 ≤ 5 ≤ 9, and all three are odd.
        ''' </summary>
        Friend Const DefaultPageWindow As Integer = 5
        Friend Const MinimumPageWindow As Integer = 3
        Friend Const MaximumPageWindow As Integer = 9
        ''' <summary>
        ''' 999999 fits comfortably within Integer, so page arithmetic on these constants stays far
        ''' from overflow.
        ''' </summary>
        Friend Const MaximumTotalPages As Integer = 999999
        Friend Const JumpStep As Integer = 10

        ''' <summary>
        ''' Each navigation glyph is a one-character string.
        ''' </summary>
        Friend Const FirstText As String = "«"
        Friend Const PreviousText As String = "‹"
        Friend Const NextText As String = "›"
        Friend Const LastText As String = "»"
        Friend Const EllipsisText As String = "…"
        ''' <summary>
        ''' The right-to-left pair reuses the glyphs of NextText and PreviousText, swapped.
        ''' </summary>
        Friend Const RtlPreviousText As String = "›"
        Friend Const RtlNextText As String = "‹"

        Friend Const SurfaceFillAlpha As Byte = 18
        Friend Const SurfaceBorderAlpha As Byte = 34
        Friend Const NodeHoverAlpha As Byte = 28
        Friend Const NodePressedAlpha As Byte = 42
        ''' <summary>
        ''' A selected node's fill (190) is far more opaque than hover (28) or pressed (42).
        ''' </summary>
        Friend Const NodeSelectedAlpha As Byte = 190
        Friend Const NodeSelectedTextAlpha As Byte = 245
        Friend Const TextAlpha As Byte = 218
        Friend Const MutedTextAlpha As Byte = 160
        Friend Const DisabledTextAlpha As Byte = 92
        Friend Const FocusAlpha As Byte = 150
    End Class
End Namespace
