' Holds a fixed set of background settings: two palette themes plus the lighting, vignette, noise
' and overlay tuning values that go with them. The constructor is the only place any of this is
' set. It rejects a missing palette theme and stores every other argument exactly as passed, with
' no clamping or validation. Each value is then exposed through a read-only property that returns
' the stored field unchanged. Once built, the instance's own fields never change, so it can be
' read from many places without coordination.
#Region "Imports"

Imports SkiaSharp

#End Region

Namespace ZenleNor.Theming

#Region "Recipe"

    ''' <summary>
    ''' Internal recipe for constructing a themed background.
    ''' </summary>
    Friend NotInheritable Class BackgroundThemeRecipe

#Region "Constructor"

        ''' <summary>
        ''' Takes 21 arguments in a fixed positional order. Several neighbouring parameters share a
        ''' type, such as topLift and bottomCool, or the six Singles from vignetteRadiusFactor to
        ''' vignetteInnerStopMax, so swapping two of them compiles silently; passing them by name
        ''' avoids that. [default] is bracketed because Default is a Visual Basic keyword.
        ''' </summary>
        Friend Sub New(
                ByVal [default] As IMASBackgroundPaletteTheme,
                ByVal secondary As IMASBackgroundPaletteTheme,
                ByVal topLift As Single,
                ByVal bottomCool As Single,
                ByVal vignetteAlpha As Byte,
                ByVal noiseEnabled As Boolean,
                ByVal noiseAlpha As Byte,
                ByVal noiseFrequency As Single,
                ByVal noiseOctaves As Integer,
                ByVal overlayTintStrength As Single,
                ByVal overlayTintMix As Single,
                ByVal overlayGrainAlpha As Byte,
                ByVal overlayGrainScale As Single,
                ByVal overlayNoiseFrequency As Single,
                ByVal overlayNoiseOctaves As Integer,
                ByVal vignetteRadiusFactor As Single,
                ByVal topGlowHeightBias As Single,
                ByVal vignetteCenterLiftMul As Single,
                ByVal vignetteInnerStopBase As Single,
                ByVal vignetteInnerStopLiftMul As Single,
                ByVal vignetteInnerStopMax As Single)

            ' Both palette themes are checked before any field is written. They are the only
            ' arguments that can be Nothing, since every other parameter is a value type.
            If [default] Is Nothing Then
                Throw New ArgumentNullException(NameOf([default]))
            End If
            If secondary Is Nothing Then
                Throw New ArgumentNullException(NameOf(secondary))
            End If

            ' Every value is stored as passed, with no range enforced: a negative frequency, zero
            ' octaves or a multiplier above one reach the properties unchanged. Only the three
            ' Byte alphas are bounded, by their type, to 0 through 255.
            _default = [default]
            _secondary = secondary
            _topLift = topLift
            _bottomCool = bottomCool
            _vignetteAlpha = vignetteAlpha
            _noiseEnabled = noiseEnabled
            _noiseAlpha = noiseAlpha
            _noiseFrequency = noiseFrequency
            _noiseOctaves = noiseOctaves
            _overlayTintStrength = overlayTintStrength
            _overlayTintMix = overlayTintMix
            _overlayGrainAlpha = overlayGrainAlpha
            _overlayGrainScale = overlayGrainScale
            _overlayNoiseFrequency = overlayNoiseFrequency
            _overlayNoiseOctaves = overlayNoiseOctaves
            _vignetteRadiusFactor = vignetteRadiusFactor
            _topGlowHeightBias = topGlowHeightBias
            _vignetteCenterLiftMul = vignetteCenterLiftMul
            _vignetteInnerStopBase = vignetteInnerStopBase
            _vignetteInnerStopLiftMul = vignetteInnerStopLiftMul
            _vignetteInnerStopMax = vignetteInnerStopMax
        End Sub

#End Region

#Region "Backing Fields"

        ''' <summary>
        ''' All fields are ReadOnly and set only in the constructor, so a recipe is fixed once
        ''' built. The constructor's checks guarantee that the two palette references are never
        ''' Nothing.
        ''' </summary>
        Private ReadOnly _default As IMASBackgroundPaletteTheme
        Private ReadOnly _secondary As IMASBackgroundPaletteTheme
        Private ReadOnly _topLift As Single
        Private ReadOnly _bottomCool As Single
        Private ReadOnly _vignetteAlpha As Byte
        Private ReadOnly _noiseEnabled As Boolean
        Private ReadOnly _noiseAlpha As Byte
        Private ReadOnly _noiseFrequency As Single
        Private ReadOnly _noiseOctaves As Integer
        Private ReadOnly _overlayTintStrength As Single
        Private ReadOnly _overlayTintMix As Single
        Private ReadOnly _overlayGrainAlpha As Byte
        Private ReadOnly _overlayGrainScale As Single
        Private ReadOnly _overlayNoiseFrequency As Single
        Private ReadOnly _overlayNoiseOctaves As Integer
        Private ReadOnly _vignetteRadiusFactor As Single
        Private ReadOnly _topGlowHeightBias As Single
        Private ReadOnly _vignetteCenterLiftMul As Single
        Private ReadOnly _vignetteInnerStopBase As Single
        Private ReadOnly _vignetteInnerStopLiftMul As Single
        Private ReadOnly _vignetteInnerStopMax As Single

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Bracketed for the same keyword reason as the constructor parameter. Returns the very
        ''' palette theme reference passed in, which is never Nothing.
        ''' </summary>
        Friend ReadOnly Property [Default] As IMASBackgroundPaletteTheme
            Get
                Return _default
            End Get
        End Property

        ''' <summary>
        ''' Returns the reference passed to the constructor; like [Default], it is never Nothing.
        ''' </summary>
        Friend ReadOnly Property Secondary As IMASBackgroundPaletteTheme
            Get
                Return _secondary
            End Get
        End Property

        Friend ReadOnly Property TopLift As Single
            Get
                Return _topLift
            End Get
        End Property

        Friend ReadOnly Property BottomCool As Single
            Get
                Return _bottomCool
            End Get
        End Property

        Friend ReadOnly Property VignetteAlpha As Byte
            Get
                Return _vignetteAlpha
            End Get
        End Property

        ''' <summary>
        ''' NoiseEnabled is stored independently of NoiseAlpha, NoiseFrequency and NoiseOctaves. A
        ''' recipe built with noise disabled still carries and returns those three values.
        ''' </summary>
        Friend ReadOnly Property NoiseEnabled As Boolean
            Get
                Return _noiseEnabled
            End Get
        End Property

        Friend ReadOnly Property NoiseAlpha As Byte
            Get
                Return _noiseAlpha
            End Get
        End Property

        Friend ReadOnly Property NoiseFrequency As Single
            Get
                Return _noiseFrequency
            End Get
        End Property

        Friend ReadOnly Property NoiseOctaves As Integer
            Get
                Return _noiseOctaves
            End Get
        End Property

        Friend ReadOnly Property OverlayTintStrength As Single
            Get
                Return _overlayTintStrength
            End Get
        End Property

        Friend ReadOnly Property OverlayTintMix As Single
            Get
                Return _overlayTintMix
            End Get
        End Property

        Friend ReadOnly Property OverlayGrainAlpha As Byte
            Get
                Return _overlayGrainAlpha
            End Get
        End Property

        Friend ReadOnly Property OverlayGrainScale As Single
            Get
                Return _overlayGrainScale
            End Get
        End Property

        Friend ReadOnly Property OverlayNoiseFrequency As Single
            Get
                Return _overlayNoiseFrequency
            End Get
        End Property

        Friend ReadOnly Property OverlayNoiseOctaves As Integer
            Get
                Return _overlayNoiseOctaves
            End Get
        End Property

        Friend ReadOnly Property VignetteRadiusFactor As Single
            Get
                Return _vignetteRadiusFactor
            End Get
        End Property

        Friend ReadOnly Property TopGlowHeightBias As Single
            Get
                Return _topGlowHeightBias
            End Get
        End Property

        Friend ReadOnly Property VignetteCenterLiftMul As Single
            Get
                Return _vignetteCenterLiftMul
            End Get
        End Property

        Friend ReadOnly Property VignetteInnerStopBase As Single
            Get
                Return _vignetteInnerStopBase
            End Get
        End Property

        Friend ReadOnly Property VignetteInnerStopLiftMul As Single
            Get
                Return _vignetteInnerStopLiftMul
            End Get
        End Property

        ''' <summary>
        ''' Like every property here, returns the stored value without clamping.
        ''' VignetteInnerStopMax can therefore be lower than VignetteInnerStopBase if the caller
        ''' built the recipe that way.
        ''' </summary>
        Friend ReadOnly Property VignetteInnerStopMax As Single
            Get
                Return _vignetteInnerStopMax
            End Get
        End Property

#End Region

    End Class

#End Region

End Namespace
