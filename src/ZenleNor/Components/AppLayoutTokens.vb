' Holds the fixed design values for the app layout surface: default labels, sizes in
' device-independent units, breakpoints and alpha levels. DRAVOLIOAppLayoutLayoutPlan scales
' PaddingDip by DPI and uses both breakpoints to pick its mode label. DRAVOLIOAppLayoutPolicy
' returns the default title and status text as fallbacks and applies the text alphas to theme
' colors.
Namespace ZenleNor.Components

    Friend NotInheritable Class AppLayoutTokens
        ''' <summary>
        ''' NormalizeTitle returns this when the title is empty or whitespace. It is 10 characters,
        ''' well under the 64-character clamp.
        ''' </summary>
        Friend Const DefaultTitle As String = "App layout"
        Friend Const DefaultNavigationTitle As String = "Navigation"
        Friend Const DefaultNavigationText As String = "Primary sections and rail context"
        Friend Const DefaultContentTitle As String = "Workspace"
        Friend Const DefaultContentText As String = "Main product content and task surface"
        Friend Const DefaultDetailTitle As String = "Details"
        Friend Const DefaultDetailText As String = "Preview, inspector, or supporting context"
        ''' <summary>
        ''' NormalizeStatusText returns this for empty or whitespace input, without passing it
        ''' through the 110-character clamp.
        ''' </summary>
        Friend Const DefaultStatusText As String = "Ready • responsive layout preview"
        Friend Const BoundaryText As String = "Visual app-layout surface only — routing, content hosting, persistence, and responsive shell ownership stay outside."
        Friend Const PreferredWidthDip As Single = 980.0F
        Friend Const PreferredHeightDip As Single = 520.0F
        ''' <summary>
        ''' 540 and 320 also appear literally in DRAVOLIOAppLayoutLayoutPlan.Thresholds, with no
        ''' link between them.
        ''' </summary>
        Friend Const MinWidthDip As Single = 540.0F
        Friend Const MinHeightDip As Single = 320.0F
        Friend Const MaxWidthDip As Single = 1500.0F
        ''' <summary>
        ''' Create multiplies this by DpiScale and by ChromeScale clamped to 0.62–1.22. At DpiScale
        ''' 1 the padding ranges from about 11.2 to 22.0 px. A collapsed profile caps it at 4 ×
        ''' DpiScale.
        ''' </summary>
        Friend Const PaddingDip As Single = 18.0F
        Friend Const HeaderHeightDip As Single = 52.0F
        Friend Const StatusHeightDip As Single = 34.0F
        Friend Const GapDip As Single = 12.0F
        Friend Const SectionPaddingDip As Single = 14.0F
        Friend Const SectionRadiusDip As Single = 18.0F
        Friend Const StatusRadiusDip As Single = 14.0F
        Friend Const ModeChipWidthDip As Single = 96.0F
        Friend Const SlotHintHeightDip As Single = 10.0F
        Friend Const RailWidthDip As Single = 190.0F
        Friend Const CompactRailHeightDip As Single = 56.0F
        Friend Const DetailWidthDip As Single = 260.0F
        ''' <summary>
        ''' LayoutPlan.Thresholds uses these as its dense and full widths, so the resolver's
        ''' profile mode and the mode label change together.
        ''' </summary>
        Friend Const MediumBreakpointDip As Single = 720.0F
        ''' <summary>
        ''' Widths below 720 get the label "Compact", widths from 720 up to just below 1040 get
        ''' "Balanced", and widths of 1040 or more get "Wide".
        ''' </summary>
        Friend Const WideBreakpointDip As Single = 1040.0F
        ''' <summary>
        ''' Alpha bytes run from 0 to 255, so the fills here range from about 9% (22) to 13% (34)
        ''' opacity.
        ''' </summary>
        Friend Const ShellFillAlpha As Byte = 30
        Friend Const ShellStrokeAlpha As Byte = 44
        Friend Const SectionFillAlpha As Byte = 26
        Friend Const SectionStrokeAlpha As Byte = 52
        Friend Const HeaderFillAlpha As Byte = 34
        Friend Const DetailFillAlpha As Byte = 22
        Friend Const StatusFillAlpha As Byte = 26
        Friend Const StatusStrokeAlpha As Byte = 42
        Friend Const SlotHintAlpha As Byte = 28
        Friend Const SlotHintStrongAlpha As Byte = 44
        ''' <summary>
        ''' WithAlpha applies this to the primary text color, about 93% opacity, and MutedTextAlpha
        ''' to secondary text, about 67%.
        ''' </summary>
        Friend Const TextAlpha As Byte = 236
        Friend Const MutedTextAlpha As Byte = 172
        Friend Const BoundaryTextAlpha As Byte = 140

        ''' <summary>
        ''' The private constructor means the class is never instantiated and only serves its
        ''' constants.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

End Namespace
