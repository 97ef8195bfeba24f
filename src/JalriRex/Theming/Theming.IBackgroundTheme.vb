' Background theme settings: two palettes, Default and Secondary, plus lift and cool amounts,
' vignette alpha, noise and overlay grain values, and vignette geometry factors.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface IBackgroundTheme
    ReadOnly Property [Default] As IBackgroundPaletteTheme
    ReadOnly Property Secondary As IBackgroundPaletteTheme

    ReadOnly Property TopLift As Single
    ReadOnly Property BottomCool As Single
    ReadOnly Property VignetteAlpha As Byte

    ''' <summary>
    ''' Base noise and overlay noise each have their own alpha, frequency and octave settings.
    ''' </summary>
    ReadOnly Property NoiseEnabled As Boolean
    ReadOnly Property NoiseAlpha As Byte
    ReadOnly Property NoiseFrequency As Single
    ReadOnly Property NoiseOctaves As Integer

    ReadOnly Property OverlayTintStrength As Single
    ReadOnly Property OverlayTintMix As Single
    ReadOnly Property OverlayGrainAlpha As Byte
    ReadOnly Property OverlayGrainScale As Single
    ReadOnly Property OverlayNoiseFrequency As Single
    ReadOnly Property OverlayNoiseOctaves As Integer

    ''' <summary>
    ''' The vignette inner stop comes as a base value, a lift multiplier and a maximum.
    ''' </summary>
    ReadOnly Property VignetteRadiusFactor As Single
    ReadOnly Property TopGlowHeightBias As Single
    ReadOnly Property VignetteCenterLiftMul As Single
    ReadOnly Property VignetteInnerStopBase As Single
    ReadOnly Property VignetteInnerStopLiftMul As Single
    ReadOnly Property VignetteInnerStopMax As Single
End Interface
End Namespace
