' Collects fixed constants for a background treatment: top and bottom tint amounts, vignette
' strength and stops, noise settings, and the tolerances used for cache comparisons. The class
' holds no behaviour, and its private constructor prevents instances.
Namespace ZenleNor.Values

Friend NotInheritable Class BackgroundTokens
    Friend Const TopLift As Single = 0.14F
    Friend Const BottomCool As Single = 0.24F
    ''' <summary>
    ''' As a byte alpha out of 255, 42 is about 16% opacity.
    ''' </summary>
    Friend Const VignetteAlpha As Byte = CByte(42)
    Friend Const VignetteRadiusFactor As Single = 1.25F
    Friend Const NoiseEnabled As Boolean = True
    ''' <summary>
    ''' Alpha 16 out of 255 is about 6% opacity.
    ''' </summary>
    Friend Const NoiseAlpha As Byte = CByte(16)
    Friend Const NoiseFrequency As Single = 0.85F
    Friend Const NoiseOctaves As Integer = 3
    Friend Const TopGlowHeightBias As Single = 0.67F
    Friend Const VignetteCenterLiftMul As Single = 0.71F
    Friend Const VignetteInnerStopBase As Single = 0.5F
    Friend Const VignetteInnerStopLiftMul As Single = 0.85F
    Friend Const VignetteInnerStopMax As Single = 0.95F
    Friend Const NoiseFreqMin As Single = 0.2F
    ''' <summary>
    ''' Two tolerances: 0.001 for DPI values and 0.0001 for other float values.
    ''' </summary>
    Friend Const CacheEpsDpi As Single = 0.001F
    Friend Const CacheEpsFloat As Single = 0.0001F

    Private Sub New()
    End Sub

End Class

End Namespace
