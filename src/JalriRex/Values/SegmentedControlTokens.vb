' Sizing constants for the segmented control. Most are ratios (insets, height to row, mid points),
' alongside a minimum height of 30 and an inner corner radius of 5.
Imports System.Diagnostics.CodeAnalysis

' Theme-level definitions for control classes in Theme/Controls/.
Namespace JalriRex.Values
' Owner of SegmentedControl sizing and rendering.
Friend NotInheritable Class SegmentedControlTokens
    Friend Const InsetXRatio As Single = 0.11F
    Friend Const InsetYRatio As Single = 0.06F
    Friend Const HeightRatioToRow As Single = 1.0526316F
    Friend Const MinHeight As Single = 30.0F
    Friend Const InnerCornerRadius As Single = 5.0F
    Friend Const PillMidT As Single = 0.5F
    Friend Const IndicatorMidT As Single = 0.52F
    Friend Const LabelScale As Single = 1.0F
    Friend Const LabelBaselineNudge As Single = 0.0F

    Private Sub New()
    End Sub
End Class
End Namespace
