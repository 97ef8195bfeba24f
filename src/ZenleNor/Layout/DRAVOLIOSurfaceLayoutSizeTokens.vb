' Holds sizing tokens for laid-out surfaces: a fallback set, panel shells, cards, group boxes and
' color pickers. Like the float-surface class, it has no methods. The groups differ in which
' bounds they give, and group boxes and color pickers get only ratios.
Namespace ZenleNor.Layout
Friend NotInheritable Class DRAVOLIOSurfaceLayoutSizeTokens

    ''' <summary>
    ''' These differ from the DRAVOLIOFloatSurfaceSizeTokens fallbacks of the same name: minimum height
    ''' is 96, not 80, and the ratios are 0.80, not 0.60.
    ''' </summary>
    Friend Const FallbackPreferredWidthDip As Single = 240.0F
    Friend Const FallbackPreferredHeightDip As Single = 160.0F
    Friend Const FallbackMinWidthDip As Single = 120.0F
    Friend Const FallbackMinHeightDip As Single = 96.0F
    Friend Const FallbackWidthRatio As Single = 0.80F
    Friend Const FallbackHeightRatio As Single = 0.80F

    ''' <summary>
    ''' The panel shell height tokens are named for the body: 260 preferred and 120 minimum.
    ''' </summary>
    Friend Const PanelShellPreferredWidthDip As Single = 420.0F
    Friend Const PanelShellPreferredBodyHeightDip As Single = 260.0F
    Friend Const PanelShellMinWidthDip As Single = 240.0F
    Friend Const PanelShellMinBodyHeightDip As Single = 120.0F
    Friend Const PanelShellWidthRatio As Single = 0.86F
    Friend Const PanelShellHeightRatio As Single = 0.86F

    Friend Const CardPreferredWidthDip As Single = 280.0F
    Friend Const CardPreferredHeightDip As Single = 180.0F
    Friend Const CardMinWidthDip As Single = 140.0F
    ''' <summary>
    ''' The card minimum height of 96 matches the fallback minimum height in this class.
    ''' </summary>
    Friend Const CardMinHeightDip As Single = 96.0F
    Friend Const CardWidthRatio As Single = 0.78F
    Friend Const CardHeightRatio As Single = 0.78F

    Friend Const GroupBoxWidthRatio As Single = 0.82F
    Friend Const GroupBoxHeightRatio As Single = 0.82F

    Friend Const ColorPickerWidthRatio As Single = 0.72F
    Friend Const ColorPickerHeightRatio As Single = 0.86F

    Private Sub New()
    End Sub

End Class
End Namespace
