' Gives the selector item's sizes, padding bounds, row height and gap bounds, visible row limits
' and slot widths as Friend constants. The minimum sizes are derived from the defaults.
Namespace ZenleNor.Values
    ' ── Selector item widget token set ──
    Friend NotInheritable Class SelectorItemTokens
        Private Sub New()
        End Sub

        Friend Const DefaultWidth As Single = 260.0F
        Friend Const DefaultHeight As Single = 120.0F
        ''' <summary>
        ''' MinWidth = 260 × 0.75 = 195 and MinHeight = 120 × 0.80 = 96. Both follow the defaults if
        ''' those change.
        ''' </summary>
        Friend Const MinWidth As Single = DefaultWidth * 0.75F
        Friend Const MinHeight As Single = DefaultHeight * 0.80F

        ''' <summary>
        ''' Each padding has Min/Max bounds (0 to 48 and 0 to 96), with the default inside them.
        ''' </summary>
        Friend Const OuterPadding As Single = 12.0F
        Friend Const OuterPaddingMin As Single = 0.0F
        Friend Const OuterPaddingMax As Single = 48.0F
        Friend Const ContentPaddingX As Single = 24.0F
        Friend Const ContentPaddingXMin As Single = 0.0F
        Friend Const ContentPaddingXMax As Single = 96.0F

        ''' <summary>
        ''' The row height values rise in order: 24, 28, 36, 42, 50, 88. RowGap (7) sits inside the
        ''' range from 1 to 8.
        ''' </summary>
        Friend Const PreferredRowHeight As Single = 42.0F
        Friend Const MinRowHeight As Single = 36.0F
        Friend Const MaxRowHeight As Single = 50.0F
        Friend Const RowHeightFloor As Single = 24.0F
        Friend Const RowPreferredFloor As Single = 28.0F
        Friend Const RowHeightCeiling As Single = 88.0F
        Friend Const RowGap As Single = 7.0F
        Friend Const RowGapMin As Single = 1.0F
        Friend Const RowGapMax As Single = 8.0F

        ''' <summary>
        ''' Six rows of 42 with five gaps of 7 come to 6 × 42 + 5 × 7 = 287 dip.
        ''' </summary>
        Friend Const MinVisibleRows As Integer = 3
        Friend Const MaxVisibleRows As Integer = 6

        Friend Const LeadingGlyphSlotWidth As Single = 42.0F
        Friend Const CountSlotGap As Single = 12.0F
        Friend Const CountSlotWidth As Single = 54.0F
    End Class
End Namespace
