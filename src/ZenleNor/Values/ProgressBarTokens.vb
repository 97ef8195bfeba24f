' Derives the progress bar's size variants from a default width and height times private ratios.
' Visual Basic evaluates these at compile time, so the public values are fixed constants.
Namespace ZenleNor.Values
    ' ── ProgressBar widget token set ──
    Friend NotInheritable Class ProgressBarTokens
        Private Sub New()
        End Sub

        ''' <summary>
        ''' These ratios are private, so only the derived Friend constants below are visible outside
        ''' the class.
        ''' </summary>
        Private Const CompactWidthRatio As Single = 0.6F
        Private Const LargeWidthRatio As Single = 320.0F / 300.0F
        Private Const JumboWidthRatio As Single = 1.4F
        Private Const CompactHeightRatio As Single = 0.6F
        Private Const LargeHeightRatio As Single = 1.1333333F
        Private Const JumboHeightRatio As Single = 44.0F / 30.0F
        Private Const MinimumWidthRatio As Single = 0.16F
        Private Const MinimumTrackThicknessRatio As Single = 0.26666668F

        Friend Const DefaultWidth As Single = 300.0F
        ''' <summary>
        ''' Worked values: Compact = 300 × 0.6 = 180, Large = 300 × 320 / 300 = 320, Jumbo = 300 ×
        ''' 1.4 = 420.
        ''' </summary>
        Friend Const CompactWidth As Single = DefaultWidth * CompactWidthRatio
        Friend Const LargeWidth As Single = DefaultWidth * LargeWidthRatio
        Friend Const JumboWidth As Single = DefaultWidth * JumboWidthRatio
        Friend Const Height As Single = 30.0F
        ''' <summary>
        ''' Worked values: Compact = 30 × 0.6 = 18, Large ≈ 30 × 1.1333 ≈ 34, Jumbo = 30 × 44 / 30 =
        ''' 44.
        ''' </summary>
        Friend Const CompactHeight As Single = Height * CompactHeightRatio
        Friend Const LargeHeight As Single = Height * LargeHeightRatio
        Friend Const JumboHeight As Single = Height * JumboHeightRatio
        ''' <summary>
        ''' MinWidth = 300 × 0.16 = 48, and MinTrackThickness ≈ 30 × 0.2667 ≈ 8. Both move with
        ''' DefaultWidth and Height.
        ''' </summary>
        Friend Const MinWidth As Single = DefaultWidth * MinimumWidthRatio
        Friend Const MinTrackThickness As Single = Height * MinimumTrackThicknessRatio

        Friend Const ContainerPadding As Single = 4.0F
        Friend Const LabelGap As Single = 8.0F
        Friend Const LabelBlockExtent As Single = 28.0F
        Friend Const LabelSideExtent As Single = 110.0F
    End Class
End Namespace
