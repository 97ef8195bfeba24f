' Holds fixed tuning values for a background look as constants: top lift, bottom cooling, vignette
' shape, noise and cache-comparison tolerances. The private constructor prevents instances, so the
' values are only read through the class name.
Namespace JalriRex.Values
    Friend NotInheritable Class BackgroundTokens
        Public Const TopLift As Single = 0.14F
        Public Const BottomCool As Single = 0.24F
        ''' <summary>
        ''' Alpha values are bytes from 0 to 255; 42 is about 16% opacity and NoiseAlpha 16 about
        ''' 6%.
        ''' </summary>
        Public Const VignetteAlpha As Byte = 42
        Public Const VignetteRadiusFactor As Single = 1.25F
        Public Const NoiseEnabled As Boolean = True
        Public Const NoiseAlpha As Byte = 16
        Public Const NoiseFrequency As Single = 0.85F
        Public Const NoiseOctaves As Integer = 3
        Public Const TopGlowHeightBias As Single = 0.67F
        Public Const VignetteCenterLiftMul As Single = 0.71F
        Public Const VignetteInnerStopBase As Single = 0.5F
        Public Const VignetteInnerStopLiftMul As Single = 0.85F
        Public Const VignetteInnerStopMax As Single = 0.95F
        Public Const NoiseFreqMin As Single = 0.2F
        Public Const CacheEpsDpi As Single = 0.001F
        Public Const CacheEpsFloat As Single = 0.0001F

        Private Sub New()
        End Sub
    End Class
End Namespace
