' Holds fixed sizing constants for six window presentation presets, each with width and height
' ratios and integer minimum sizes, plus a guard inset and a minimum visible size. Every ratio and
' minimum grows from Utility through Compact, Standard, Spacious and Productive to Immersive.
Namespace ZenleNor.Layout
Friend NotInheritable Class DRAVOLIOWindowPresentationSizeTokens
    Friend Const UtilityWidthRatio As Single = 0.34F
    Friend Const UtilityHeightRatio As Single = 0.32F
    Friend Const UtilityMinWidth As Integer = 560
    Friend Const UtilityMinHeight As Integer = 320

    Friend Const CompactWidthRatio As Single = 0.46F
    Friend Const CompactHeightRatio As Single = 0.54F
    Friend Const CompactMinWidth As Integer = 640
    Friend Const CompactMinHeight As Integer = 420

    Friend Const StandardWidthRatio As Single = 0.68F
    Friend Const StandardHeightRatio As Single = 0.72F
    Friend Const StandardMinWidth As Integer = 860
    Friend Const StandardMinHeight As Integer = 560

    Friend Const SpaciousWidthRatio As Single = 0.76F
    Friend Const SpaciousHeightRatio As Single = 0.78F
    Friend Const SpaciousMinWidth As Integer = 980
    Friend Const SpaciousMinHeight As Integer = 620

    Friend Const ProductiveWidthRatio As Single = 0.84F
    Friend Const ProductiveHeightRatio As Single = 0.84F
    Friend Const ProductiveMinWidth As Integer = 1120
    Friend Const ProductiveMinHeight As Integer = 680

    Friend Const ImmersiveWidthRatio As Single = 0.92F
    Friend Const ImmersiveHeightRatio As Single = 0.9F
    Friend Const ImmersiveMinWidth As Integer = 1240
    Friend Const ImmersiveMinHeight As Integer = 720

    ''' <summary>
    ''' These stand apart from the presets. The minimum visible size of 320x240 is smaller than
    ''' every preset minimum.
    ''' </summary>
    Friend Const WorkAreaGuardInset As Integer = 24
    Friend Const MinimumVisibleWidth As Integer = 320
    Friend Const MinimumVisibleHeight As Integer = 240

    ''' <summary>
    ''' The class holds only constants and cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
End Namespace
