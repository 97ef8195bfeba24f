' Tuning constants for surface effects: Fx ring stroke, insets and snap step; acrylic gradient
' alphas, stops and shine geometry; and the acrylic drop shadow.
Namespace JalriRex.Values
' Material-system tuning constants consumed by Core/Surface runtimes.
Friend NotInheritable Class SurfaceTokens
    Friend Const FxRingStroke As Single = 1.05F
    Friend Const FxRingInset As Single = 0.0F
    Friend Const FxRingMinStrokePx As Single = 1.0F
    ''' <summary>
    ''' The Fx snap step is half a pixel. The ring stroke has a pixel minimum of 1.
    ''' </summary>
    Friend Const FxSnapStepPx As Single = 0.5F
    Friend Const FxOverlayFillInset As Single = 0.0F

    ''' <summary>
    ''' Three shine alphas (150, 55, 0) sit alongside three shine stops (0, 0.7, 1). The body stops
    ''' are 0, 0.55 and 1.
    ''' </summary>
    Friend Const AcrylicSurfaceShineA0 As Byte = 150
    Friend Const AcrylicSurfaceShineA1 As Byte = 55
    Friend Const AcrylicSurfaceShineA2 As Byte = 0
    Friend Const AcrylicBodyStop0 As Single = 0.0F
    Friend Const AcrylicBodyStop1 As Single = 0.55F
    Friend Const AcrylicBodyStop2 As Single = 1.0F
    Friend Const AcrylicShineInsetPx As Single = 2.0F
    Friend Const AcrylicShineHeightRatio As Single = 0.46F
    Friend Const AcrylicShineCornerShrinkPx As Single = 2.0F
    Friend Const AcrylicShineStop0 As Single = 0.0F
    Friend Const AcrylicShineStop1 As Single = 0.7F
    Friend Const AcrylicShineStop2 As Single = 1.0F
    Friend Const AcrylicInnerBorderInsetDip As Single = 1.0F

    ''' <summary>
    ''' The shadow sigma is 5 with a Y offset of 2.2. Its alpha drops from 38 normally to 26 when
    ''' pressed.
    ''' </summary>
    Friend Const AcrylicShadowSigmaPx As Single = 5.0F
    Friend Const AcrylicShadowOffsetYPx As Single = 2.2F
    Friend Const AcrylicShadowAlphaNormal As Byte = 38
    Friend Const AcrylicShadowAlphaPressed As Byte = 26
    ''' <summary>
    ''' The shadow pad has a minimum of 6 and a sigma multiplier of 3. With a sigma of 5, that
    ''' product is 15.
    ''' </summary>
    Friend Const AcrylicShadowPadMinPx As Integer = 6
    Friend Const AcrylicShadowPadSigmaMul As Single = 3.0F

    Private Sub New()
    End Sub
End Class
End Namespace
