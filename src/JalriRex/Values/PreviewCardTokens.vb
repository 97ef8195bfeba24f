' Padding, zoom and toolbar constants for the preview card. Many toolbar values are ratios of a
' height, paired with explicit minimums and maximums.
Namespace JalriRex.Values
' Hosts PreviewCard; PreviewCard-owned metrics stay in PreviewCard.vb.
Friend NotInheritable Class PreviewCardTokens
    Friend Const ContentPadding As Single = 5.0F
    Friend Const EmptyTextPadding As Single = 10.0F
    ''' <summary>
    ''' BitmapFitRatio is 0.92, a fraction below 1.
    ''' </summary>
    Friend Const BitmapFitRatio As Single = 0.92F
    ''' <summary>
    ''' The zoom range is 0.35 to 6, with a default step of 0.12. The in and out action factors are
    ''' 1.2 and 0.8.
    ''' </summary>
    Friend Const DefaultMinZoom As Single = 0.35F
    Friend Const DefaultMaxZoom As Single = 6.0F
    Friend Const DefaultZoomStep As Single = 0.12F
    Friend Const ZoomActionInFactor As Single = 1.2F
    Friend Const ZoomActionOutFactor As Single = 0.8F
    ''' <summary>
    ''' Toolbar buttons range from 16 to 22. The height ratio of 0.28 is shared by the button corner
    ''' radius and the icon scale below.
    ''' </summary>
    Friend Const ToolbarButtonMinSize As Single = 16.0F
    Friend Const ToolbarButtonMaxSize As Single = 22.0F
    Friend Const ToolbarButtonHeightRatio As Single = 0.28F
    Friend Const ToolbarGapMin As Single = 3.0F
    Friend Const ToolbarGapButtonRatio As Single = 0.22F
    Friend Const ToolbarBackgroundPadYRatio As Single = 0.6F
    Friend Const ToolbarBackgroundRadiusHeightRatio As Single = 0.45F
    Friend Const ToolbarButtonRadiusHeightRatio As Single = 0.28F
    Friend Const ToolbarButtonRadiusMin As Single = 6.0F
    Friend Const ViewportStrokeInsetDip As Single = 0.75F
    Friend Const ViewportStrokeAlpha As Byte = 24
    Friend Const ToolbarBackgroundAlpha As Byte = 42
    ''' <summary>
    ''' The toolbar button alphas step up from 46 at rest, to 92 on hover, to 132 when pressed. The
    ''' icon alpha is 232 and the background alpha is 42.
    ''' </summary>
    Friend Const ToolbarButtonNormalAlpha As Byte = 46
    Friend Const ToolbarButtonHoverAlpha As Byte = 92
    Friend Const ToolbarButtonPressedAlpha As Byte = 132
    Friend Const ToolbarIconAlpha As Byte = 232
    Friend Const ToolbarIconScale As Single = 0.28F
    Friend Const ToolbarIconStrokeDip As Single = 1.25F
    Friend Const ToolbarIconStrokeMin As Single = 1.35F
    Friend Const FlatShellFillAlpha As Byte = 36
    Friend Const FlatShellStrokeAlpha As Byte = 58
    ''' <summary>
    ''' The stroke inset of 0.5 is half the stroke width of 1.0. The flat shell fill alpha is 36 and
    ''' the stroke alpha is 58.
    ''' </summary>
    Friend Const FlatShellStrokeInsetDip As Single = 0.5F
    Friend Const FlatShellStrokeWidthDip As Single = 1.0F

    Private Sub New()
    End Sub
End Class
End Namespace
