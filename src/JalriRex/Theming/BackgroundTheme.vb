' Builds an immutable background theme from a BackgroundThemeRecipe and exposes it through
' IBackgroundTheme. The recipe is the staging object: its constructor takes every value as a
' separate argument and rejects a missing Default or Secondary palette. BackgroundTheme's Friend
' constructor then copies each value into its own ReadOnly field. That copy is where the two
' octave counts are raised to at least 1; every other number passes through exactly as given.
' Because BackgroundTheme's only constructor is Friend, outside code can receive instances but
' cannot build them, so a recipe must always be made first and handed to the theme.
Option Strict On

Namespace JalriRex.Theming
    ''' <summary>
    ''' Every field is ReadOnly and set once in the constructor, so an instance never changes after
    ''' construction and each property getter simply returns its field.
    ''' </summary>
    Public NotInheritable Class BackgroundTheme
        Implements IBackgroundTheme

        ''' <summary>
        ''' Once the constructor returns, both palette fields are guaranteed to be non-null, because
        ''' it throws before assigning either one if the recipe lacks them.
        ''' </summary>
        Private ReadOnly _default As IBackgroundPaletteTheme
        Private ReadOnly _secondary As IBackgroundPaletteTheme
        ''' <summary>
        ''' Scalar tuning values are stored without validation, so a negative or out-of-range Single
        ''' in the recipe reaches the matching property unchanged.
        ''' </summary>
        Private ReadOnly _topLift As Single
        Private ReadOnly _bottomCool As Single
        ''' <summary>
        ''' The alpha values are limited to 0..255 only by their Byte type; no further range is
        ''' enforced.
        ''' </summary>
        Private ReadOnly _vignetteAlpha As Byte
        ''' <summary>
        ''' NoiseEnabled is stored independently of NoiseAlpha, NoiseFrequency and NoiseOctaves, and
        ''' those other values are kept as given even when it is False.
        ''' </summary>
        Private ReadOnly _noiseEnabled As Boolean
        Private ReadOnly _noiseAlpha As Byte
        Private ReadOnly _noiseFrequency As Single
        ''' <summary>
        ''' Unlike the recipe's field of the same name, this field is never below 1 because of the
        ''' clamp in the constructor.
        ''' </summary>
        Private ReadOnly _noiseOctaves As Integer
        ''' <summary>
        ''' The overlay values are copied verbatim, except for the overlay octave count, which gets
        ''' the same lower bound of 1 as the main noise octaves.
        ''' </summary>
        Private ReadOnly _overlayTintStrength As Single
        Private ReadOnly _overlayTintMix As Single
        Private ReadOnly _overlayGrainAlpha As Byte
        Private ReadOnly _overlayGrainScale As Single
        Private ReadOnly _overlayNoiseFrequency As Single
        Private ReadOnly _overlayNoiseOctaves As Integer
        ''' <summary>
        ''' The vignette and top glow values are stored as given, and no ordering between
        ''' VignetteInnerStopBase and VignetteInnerStopMax is checked here.
        ''' </summary>
        Private ReadOnly _vignetteRadiusFactor As Single
        Private ReadOnly _topGlowHeightBias As Single
        Private ReadOnly _vignetteCenterLiftMul As Single
        Private ReadOnly _vignetteInnerStopBase As Single
        Private ReadOnly _vignetteInnerStopLiftMul As Single
        Private ReadOnly _vignetteInnerStopMax As Single

        ''' <summary>
        ''' The recipe is checked first so that reading recipe.Default cannot fail with a
        ''' NullReferenceException, and both palettes are checked before any field is assigned.
        ''' </summary>
        Friend Sub New(recipe As BackgroundThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            ' A missing palette is reported as InvalidOperationException, and the message names
            ' the recipe property rather than a parameter.
            If recipe.Default Is Nothing Then Throw New InvalidOperationException("Recipe.Default is Nothing.")
            If recipe.Secondary Is Nothing Then Throw New InvalidOperationException("Recipe.Secondary is Nothing.")

            _default = recipe.Default
            _secondary = recipe.Secondary

            _topLift = recipe.TopLift
            _bottomCool = recipe.BottomCool
            _vignetteAlpha = recipe.VignetteAlpha
            _noiseEnabled = recipe.NoiseEnabled
            _noiseAlpha = recipe.NoiseAlpha
            _noiseFrequency = recipe.NoiseFrequency
            ' This clamp turns a recipe octave count of 0 or -3 into 1 while leaving 4 as 4, so
            ' NoiseOctaves always reports at least one octave.
            _noiseOctaves = Math.Max(1, recipe.NoiseOctaves)
            _overlayTintStrength = recipe.OverlayTintStrength
            _overlayTintMix = recipe.OverlayTintMix
            _overlayGrainAlpha = recipe.OverlayGrainAlpha
            _overlayGrainScale = recipe.OverlayGrainScale
            _overlayNoiseFrequency = recipe.OverlayNoiseFrequency
            ' The overlay count gets the same lower bound: for example, a recipe value of -1 gives
            ' OverlayNoiseOctaves = 1 and 3 stays 3.
            _overlayNoiseOctaves = Math.Max(1, recipe.OverlayNoiseOctaves)
            _vignetteRadiusFactor = recipe.VignetteRadiusFactor
            _topGlowHeightBias = recipe.TopGlowHeightBias
            _vignetteCenterLiftMul = recipe.VignetteCenterLiftMul
            _vignetteInnerStopBase = recipe.VignetteInnerStopBase
            _vignetteInnerStopLiftMul = recipe.VignetteInnerStopLiftMul
            _vignetteInnerStopMax = recipe.VignetteInnerStopMax
        End Sub

        ''' <summary>
        ''' Default is bracketed because it is a Visual Basic keyword; callers can use it without
        ''' brackets after a dot.
        ''' </summary>
        Public ReadOnly Property [Default] As IBackgroundPaletteTheme Implements IBackgroundTheme.Default
            Get
                Return _default
            End Get
        End Property

        Public ReadOnly Property Secondary As IBackgroundPaletteTheme Implements IBackgroundTheme.Secondary
            Get
                Return _secondary
            End Get
        End Property

        Public ReadOnly Property TopLift As Single Implements IBackgroundTheme.TopLift
            Get
                Return _topLift
            End Get
        End Property

        Public ReadOnly Property BottomCool As Single Implements IBackgroundTheme.BottomCool
            Get
                Return _bottomCool
            End Get
        End Property

        Public ReadOnly Property VignetteAlpha As Byte Implements IBackgroundTheme.VignetteAlpha
            Get
                Return _vignetteAlpha
            End Get
        End Property

        Public ReadOnly Property NoiseEnabled As Boolean Implements IBackgroundTheme.NoiseEnabled
            Get
                Return _noiseEnabled
            End Get
        End Property

        Public ReadOnly Property NoiseAlpha As Byte Implements IBackgroundTheme.NoiseAlpha
            Get
                Return _noiseAlpha
            End Get
        End Property

        Public ReadOnly Property NoiseFrequency As Single Implements IBackgroundTheme.NoiseFrequency
            Get
                Return _noiseFrequency
            End Get
        End Property

        ''' <summary>
        ''' This returns the clamped count, so it can differ from the recipe's NoiseOctaves when the
        ''' recipe held a value below 1.
        ''' </summary>
        Public ReadOnly Property NoiseOctaves As Integer Implements IBackgroundTheme.NoiseOctaves
            Get
                Return _noiseOctaves
            End Get
        End Property

        Public ReadOnly Property OverlayTintStrength As Single Implements IBackgroundTheme.OverlayTintStrength
            Get
                Return _overlayTintStrength
            End Get
        End Property

        Public ReadOnly Property OverlayTintMix As Single Implements IBackgroundTheme.OverlayTintMix
            Get
                Return _overlayTintMix
            End Get
        End Property

        Public ReadOnly Property OverlayGrainAlpha As Byte Implements IBackgroundTheme.OverlayGrainAlpha
            Get
                Return _overlayGrainAlpha
            End Get
        End Property

        Public ReadOnly Property OverlayGrainScale As Single Implements IBackgroundTheme.OverlayGrainScale
            Get
                Return _overlayGrainScale
            End Get
        End Property

        Public ReadOnly Property OverlayNoiseFrequency As Single Implements IBackgroundTheme.OverlayNoiseFrequency
            Get
                Return _overlayNoiseFrequency
            End Get
        End Property

        ''' <summary>
        ''' Like NoiseOctaves, this returns the clamped value rather than the raw value held by the
        ''' recipe.
        ''' </summary>
        Public ReadOnly Property OverlayNoiseOctaves As Integer Implements IBackgroundTheme.OverlayNoiseOctaves
            Get
                Return _overlayNoiseOctaves
            End Get
        End Property

        Public ReadOnly Property VignetteRadiusFactor As Single Implements IBackgroundTheme.VignetteRadiusFactor
            Get
                Return _vignetteRadiusFactor
            End Get
        End Property

        Public ReadOnly Property TopGlowHeightBias As Single Implements IBackgroundTheme.TopGlowHeightBias
            Get
                Return _topGlowHeightBias
            End Get
        End Property

        Public ReadOnly Property VignetteCenterLiftMul As Single Implements IBackgroundTheme.VignetteCenterLiftMul
            Get
                Return _vignetteCenterLiftMul
            End Get
        End Property

        Public ReadOnly Property VignetteInnerStopBase As Single Implements IBackgroundTheme.VignetteInnerStopBase
            Get
                Return _vignetteInnerStopBase
            End Get
        End Property

        Public ReadOnly Property VignetteInnerStopLiftMul As Single Implements IBackgroundTheme.VignetteInnerStopLiftMul
            Get
                Return _vignetteInnerStopLiftMul
            End Get
        End Property

        Public ReadOnly Property VignetteInnerStopMax As Single Implements IBackgroundTheme.VignetteInnerStopMax
            Get
                Return _vignetteInnerStopMax
            End Get
        End Property
    End Class

    ''' <summary>
    ''' This class is an immutable bundle of arguments from which BackgroundTheme is built; it only
    ''' stores the values and returns them through read-only properties.
    ''' </summary>
    Friend NotInheritable Class BackgroundThemeRecipe
        Private ReadOnly _default As IBackgroundPaletteTheme
        Private ReadOnly _secondary As IBackgroundPaletteTheme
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

        ''' <summary>
        ''' Arguments are positional and many neighbours share the Single type, so two swapped
        ''' Single values compile silently; named arguments keep each value in its intended slot.
        ''' </summary>
        Public Sub New(
            [default] As IBackgroundPaletteTheme,
            secondary As IBackgroundPaletteTheme,
            topLift As Single,
            bottomCool As Single,
            vignetteAlpha As Byte,
            noiseEnabled As Boolean,
            noiseAlpha As Byte,
            noiseFrequency As Single,
            noiseOctaves As Integer,
            overlayTintStrength As Single,
            overlayTintMix As Single,
            overlayGrainAlpha As Byte,
            overlayGrainScale As Single,
            overlayNoiseFrequency As Single,
            overlayNoiseOctaves As Integer,
            vignetteRadiusFactor As Single,
            topGlowHeightBias As Single,
            vignetteCenterLiftMul As Single,
            vignetteInnerStopBase As Single,
            vignetteInnerStopLiftMul As Single,
            vignetteInnerStopMax As Single)

            ' Only the palettes are validated here; scalars, including octave counts of zero or
            ' less, are stored as given and are clamped later by BackgroundTheme.
            If [default] Is Nothing Then Throw New ArgumentNullException(NameOf([default]))
            If secondary Is Nothing Then Throw New ArgumentNullException(NameOf(secondary))
            _default = [default]
            _secondary = secondary

            _topLift = topLift
            _bottomCool = bottomCool
            _vignetteAlpha = vignetteAlpha
            _noiseEnabled = noiseEnabled
            _noiseAlpha = noiseAlpha
            _noiseFrequency = noiseFrequency
            ' The raw count is kept here, possibly 0 or negative; BackgroundTheme applies the
            ' lower bound of 1 when it copies this value.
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

        Public ReadOnly Property [Default] As IBackgroundPaletteTheme
            Get
                Return _default
            End Get
        End Property

        Public ReadOnly Property Secondary As IBackgroundPaletteTheme
            Get
                Return _secondary
            End Get
        End Property

        Public ReadOnly Property TopLift As Single
            Get
                Return _topLift
            End Get
        End Property

        Public ReadOnly Property BottomCool As Single
            Get
                Return _bottomCool
            End Get
        End Property

        Public ReadOnly Property VignetteAlpha As Byte
            Get
                Return _vignetteAlpha
            End Get
        End Property

        Public ReadOnly Property NoiseEnabled As Boolean
            Get
                Return _noiseEnabled
            End Get
        End Property

        Public ReadOnly Property NoiseAlpha As Byte
            Get
                Return _noiseAlpha
            End Get
        End Property

        Public ReadOnly Property NoiseFrequency As Single
            Get
                Return _noiseFrequency
            End Get
        End Property

        ''' <summary>
        ''' This may return 0 or a negative count, whereas the theme built from this recipe reports
        ''' the larger of 1 and this value.
        ''' </summary>
        Public ReadOnly Property NoiseOctaves As Integer
            Get
                Return _noiseOctaves
            End Get
        End Property

        Public ReadOnly Property OverlayTintStrength As Single
            Get
                Return _overlayTintStrength
            End Get
        End Property

        Public ReadOnly Property OverlayTintMix As Single
            Get
                Return _overlayTintMix
            End Get
        End Property

        Public ReadOnly Property OverlayGrainAlpha As Byte
            Get
                Return _overlayGrainAlpha
            End Get
        End Property

        Public ReadOnly Property OverlayGrainScale As Single
            Get
                Return _overlayGrainScale
            End Get
        End Property

        Public ReadOnly Property OverlayNoiseFrequency As Single
            Get
                Return _overlayNoiseFrequency
            End Get
        End Property

        Public ReadOnly Property OverlayNoiseOctaves As Integer
            Get
                Return _overlayNoiseOctaves
            End Get
        End Property

        Public ReadOnly Property VignetteRadiusFactor As Single
            Get
                Return _vignetteRadiusFactor
            End Get
        End Property

        Public ReadOnly Property TopGlowHeightBias As Single
            Get
                Return _topGlowHeightBias
            End Get
        End Property

        Public ReadOnly Property VignetteCenterLiftMul As Single
            Get
                Return _vignetteCenterLiftMul
            End Get
        End Property

        Public ReadOnly Property VignetteInnerStopBase As Single
            Get
                Return _vignetteInnerStopBase
            End Get
        End Property

        Public ReadOnly Property VignetteInnerStopLiftMul As Single
            Get
                Return _vignetteInnerStopLiftMul
            End Get
        End Property

        Public ReadOnly Property VignetteInnerStopMax As Single
            Get
                Return _vignetteInnerStopMax
            End Get
        End Property
    End Class
End Namespace
