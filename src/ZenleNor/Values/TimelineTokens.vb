' Holds sizes, alpha levels, an item limit and default strings for a timeline. The class holds
' constants only and computes nothing, so consumers read each value directly.
Namespace ZenleNor.Values
    ''' <summary>
    ''' Structural budgets for DRAVOLIOTimeline.
    ''' Timeline data and editing behavior are handled by the consuming application;
    ''' ZenleNor owns the paint, chrome, rail, marker, and row geometry.
    ''' </summary>
    Friend NotInheritable Class TimelineTokens

        ''' <summary>
        ''' Width runs from 320 to 980 with 720 preferred. Height has only a 140 minimum.
        ''' </summary>
        Friend Const MinWidthDip As Single = 320.0F
        Friend Const PreferredWidthDip As Single = 720.0F
        Friend Const MaxWidthDip As Single = 980.0F
        Friend Const MinHeightDip As Single = 140.0F
        Friend Const PaddingHorizontalDip As Single = 18.0F
        Friend Const PaddingVerticalDip As Single = 16.0F
        Friend Const HeaderGapDip As Single = 5.0F
        Friend Const HeaderBottomGapDip As Single = 14.0F

        ''' <summary>
        ''' A standard row plus its gap is 74, and a dense row plus its gap is 60. So 120 items, the
        ''' MaxItems cap, span 8874 or 7194 once the trailing gap is dropped.
        ''' </summary>
        Friend Const RowHeightDip As Single = 68.0F
        Friend Const DenseRowHeightDip As Single = 54.0F
        Friend Const RowGapDip As Single = 6.0F
        Friend Const RailWidthDip As Single = 2.0F
        ''' <summary>
        ''' The marker grows from 13 to 17 when current, and the 27 ring leaves 5 on each side of
        ''' the current marker.
        ''' </summary>
        Friend Const MarkerSizeDip As Single = 13.0F
        Friend Const CurrentMarkerSizeDip As Single = 17.0F
        Friend Const ActiveMarkerRingSizeDip As Single = 27.0F
        Friend Const ActiveMarkerRingStrokeDip As Single = 2.2F
        Friend Const ActiveMarkerRailCutoutAlpha As Byte = 230
        Friend Const ActiveMarkerRingAlpha As Byte = 218

        Friend Const MarkerStrokeDip As Single = 2.0F
        Friend Const RowRadiusDip As Single = 14.0F
        Friend Const SurfaceRadiusDip As Single = 18.0F
        Friend Const BorderStrokeDip As Single = 1.0F
        Friend Const RailOffsetDip As Single = 20.0F
        Friend Const ContentGapDip As Single = 18.0F
        Friend Const RowPaddingHorizontalDip As Single = 12.0F
        Friend Const RowPaddingVerticalDip As Single = 8.0F
        Friend Const TimestampWidthDip As Single = 116.0F

        ''' <summary>
        ''' Row alpha climbs from fill 20 through hover 28 to selected 54. Text alpha runs disabled
        ''' 96, muted 154 and full 226.
        ''' </summary>
        Friend Const SurfaceAlpha As Byte = 30
        Friend Const RowFillAlpha As Byte = 20
        Friend Const RowHoverAlpha As Byte = 28
        Friend Const RowSelectedAlpha As Byte = 54
        Friend Const BorderAlpha As Byte = 42
        Friend Const RailAlpha As Byte = 92
        Friend Const TextAlpha As Byte = 226
        Friend Const MutedTextAlpha As Byte = 154
        Friend Const DisabledTextAlpha As Byte = 96
        Friend Const MarkerFillAlpha As Byte = 225
        Friend Const MarkerStrokeAlpha As Byte = 190
        Friend Const FocusAlpha As Byte = 176

        Friend Const MaxItems As Integer = 120
        Friend Const EmptyText As String = "No timeline items"
        Friend Const DefaultTitle As String = "Timeline"
        Friend Const DefaultDescription As String = "Application-owned activity shown through a ZenleNor visual timeline surface."

        Private Sub New()
        End Sub

    End Class
End Namespace
