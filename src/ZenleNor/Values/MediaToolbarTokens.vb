' Holds toolbar heights per density tier, title sizing and collapse thresholds, insets, and the
' size and corner radius of a floating toolbar. The class holds constants only, read directly by
' consumers.
Namespace ZenleNor.Values
    Friend NotInheritable Class MediaToolbarTokens

        ''' <summary>
        ''' Heights are 112, 92, 56 and 46, and FloatingMinVisibleHeightDip matches the dense 92.
        ''' </summary>
        Friend Const HeightDip As Single = 112.0F
        Friend Const DenseHeightDip As Single = 92.0F
        Friend Const CompactHeightDip As Single = 56.0F
        Friend Const MinimalPinnedHeightDip As Single = 46.0F

        ' Adaptive majus do widgetu: a partir desta faixa a navigation action migra para o
        ' footer (quando existir botão de navigation), o handle/título somem antes dos botões.
        Friend Const TitleCollapseHeightDip As Single = 62.0F
        ''' <summary>
        ''' A ratio of 0.24 of a 520 wide toolbar is about 125, above the 72 adaptive title minimum.
        ''' </summary>
        Friend Const TitleCollapseWidthDip As Single = 520.0F
        Friend Const TitleAdaptiveMinWidthDip As Single = 72.0F
        Friend Const TitleCompactMaxWidthRatio As Single = 0.24F

        Friend Const CompactSideInsetDip As Single = 12.0F
        Friend Const MinimalSideInsetDip As Single = 7.0F

        Friend Const FloatingMinVisibleHeightDip As Single = 92.0F
        Friend Const FloatingHeightDip As Single = 44.0F
        Friend Const FloatingInsetDip As Single = 14.0F
        Friend Const FloatingMaxWidthDip As Single = 640.0F

        Friend Const GapDip As Single = 8.0F
        Friend Const SideInsetDip As Single = 28.0F
        Friend Const FloatingSideInsetDip As Single = 12.0F

        ''' <summary>
        ''' Title width runs from 124 to 188. At the 0.2 ratio those bounds correspond to toolbar
        ''' widths of 620 and 940.
        ''' </summary>
        Friend Const TitleMinWidthDip As Single = 124.0F
        Friend Const TitleMaxWidthDip As Single = 188.0F
        Friend Const TitleWidthRatio As Single = 0.2F
        ''' <summary>
        ''' Top and bottom title insets of 29 each use 58 of the 112 full height, leaving 54.
        ''' </summary>
        Friend Const TitleTopInsetDip As Single = 29.0F
        Friend Const TitleBottomInsetDip As Single = 29.0F
        Friend Const PinnedActionVerticalOffsetDip As Single = 2.0F

        Friend Const FloatingChromeRadiusDip As Single = 16.0F

        Private Sub New()
        End Sub

    End Class
End Namespace
