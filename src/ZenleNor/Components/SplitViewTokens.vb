' Holds the shared split-view constants: default texts, sizes in device-independent pixels, pane
' ratio limits and alpha bytes. DRAVOLIOSplitViewLayoutPlan turns the dip sizes into pixels.
' DRAVOLIOSplitViewPolicy enforces the ratio limits and applies the text alphas. Because every
' value is a Const, it is compiled into each place that uses it.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components
    ''' <summary>
    ''' Shared split-view constants. The default titles and pane texts, and the 0.26 ratio fallback
    ''' in DRAVOLIOSplitViewPolicy.ClampRatio, are repeated as literals, so changing one here does
    ''' not change those.
    ''' </summary>
    Friend NotInheritable Class SplitViewTokens
        Friend Const DefaultTitle As String = "Split view"
        Friend Const DefaultLeftPaneTitle As String = "Navigation"
        Friend Const DefaultContentPaneTitle As String = "Content"
        Friend Const DefaultRightPaneTitle As String = "Details"
        Friend Const DefaultLeftPaneText As String = "Use this pane for filters, sections, or navigation context."
        Friend Const DefaultContentPaneText As String = "Primary workspace content belongs here."
        Friend Const DefaultRightPaneText As String = "Use this pane for preview, properties, or supporting detail."
        Friend Const BoundaryText As String = "Visual split surface only — content hosting, routing, persistence, and dock engines stay outside."

        ''' <summary>
        ''' 900, 460, 520 and 280 also appear among the threshold literals in
        ''' DRAVOLIOSplitViewLayoutPlan.
        ''' </summary>
        Friend Const PreferredWidthDip As Single = 900.0F
        Friend Const PreferredHeightDip As Single = 460.0F
        Friend Const MinWidthDip As Single = 520.0F
        Friend Const MinHeightDip As Single = 280.0F
        Friend Const MaxWidthDip As Single = 1400.0F
        ''' <summary>
        ''' The layout plan multiplies this value by DpiScale and the clamped chrome scale, and caps
        ''' it at 4 dip when the profile is collapsed.
        ''' </summary>
        Friend Const PaddingDip As Single = 18.0F
        Friend Const HeaderHeightDip As Single = 38.0F
        Friend Const FooterHeightDip As Single = 30.0F
        Friend Const PaneGapDip As Single = 12.0F
        Friend Const DividerHitWidthDip As Single = 16.0F
        Friend Const DividerGripHalfWidthDip As Single = 7.0F
        Friend Const DividerGripRetainHalfWidthDip As Single = 8.5F
        Friend Const DividerVisualWidthDip As Single = 5.0F
        Friend Const PaneRadiusDip As Single = 18.0F
        Friend Const CollapseStripWidthDip As Single = 46.0F
        Friend Const PanePaddingDip As Single = 14.0F
        Friend Const ChipHeightDip As Single = 22.0F

        ''' <summary>
        ''' ClampRatio keeps each side pane inside the MinPaneRatio–MaxPaneRatio range.
        ''' NormalizeSideRatios scales both sides so their sum stays at or below
        ''' MaxCombinedSideRatio. DefaultLeftRatio is also the value ClampRatio returns for any
        ''' non-finite ratio, on either side.
        ''' </summary>
        Friend Const DefaultLeftRatio As Single = 0.26F
        Friend Const DefaultRightRatio As Single = 0.28F
        Friend Const MinPaneRatio As Single = 0.14F
        Friend Const MaxPaneRatio As Single = 0.42F
        Friend Const MaxCombinedSideRatio As Single = 0.7F

        ''' <summary>
        ''' These alpha values are bytes from 0 to 255 on the SKColor alpha channel, and they
        ''' replace the alpha of the base color they are applied to.
        ''' </summary>
        Friend Const SurfaceFillAlpha As Byte = 34
        Friend Const SurfaceStrokeAlpha As Byte = 44
        Friend Const PaneFillAlpha As Byte = 24
        Friend Const PaneStrokeAlpha As Byte = 46
        Friend Const PaneHoverAlpha As Byte = 34
        Friend Const DividerTrackAlpha As Byte = 34
        Friend Const DividerAlpha As Byte = 105
        Friend Const DividerHoverAlpha As Byte = 160
        Friend Const DividerActiveAlpha As Byte = 210
        Friend Const ChipFillAlpha As Byte = 28
        ''' <summary>
        ''' ResolvePrimaryTextColor and ResolveMutedTextColor apply these two alphas whether or not
        ''' a theme is present.
        ''' </summary>
        Friend Const TextAlpha As Byte = 236
        Friend Const MutedTextAlpha As Byte = 172
        Friend Const FooterFillAlpha As Byte = 18
        Friend Const FooterStrokeAlpha As Byte = 34
        Friend Const FooterTextAlpha As Byte = 150

        ''' <summary>
        ''' The private constructor prevents instances, so the constants are only reached through
        ''' the class name.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace
