Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Theming
''' <summary>
''' Immutable bundle of the colour sets one theme is built from. Every field is assigned once in the
''' constructor and only exposed through read-only properties.
''' </summary>
Public NotInheritable Class ThemeColors
    ''' <summary>
    ''' Because every field here is ReadOnly, only the constructor can assign it, so the references
    ''' a caller reads never change after construction; the objects they point to are not frozen by
    ''' this class.
    ''' </summary>
    Private ReadOnly _brand As IBrandTheme
    Private ReadOnly _neutrals As INeutralTheme
    Private ReadOnly _semantics As ISemanticTheme
    Private ReadOnly _textColors As ITextColorTheme
    Private ReadOnly _interaction As IInteractionTheme
    ''' <summary>
    ''' _interaction, _talNeutralInteraction and _talPrimaryInteraction share one type, and nothing
    ''' here relates them, so one object may be passed for all three.
    ''' </summary>
    Private ReadOnly _talNeutralInteraction As IInteractionTheme
    Private ReadOnly _talPrimaryInteraction As IInteractionTheme
    Private ReadOnly _surface As IAcrylicSurfaceTheme
    ''' <summary>
    ''' The five surface fields below use the class ButtonSurfaceTheme rather than an interface, and
    ''' they are the only fields that can hold Nothing after construction.
    ''' </summary>
    Private ReadOnly _talNeutralSurface As ButtonSurfaceTheme
    Private ReadOnly _talPrimarySurface As ButtonSurfaceTheme
    Private ReadOnly _dravolioNeutralSurface As ButtonSurfaceTheme
    Private ReadOnly _dravolioPrimarySurface As ButtonSurfaceTheme
    Private ReadOnly _dravolioSubtleSurface As ButtonSurfaceTheme
    ''' <summary>
    ''' The two background palettes share a type and are stored independently; either may be the
    ''' same object as the other.
    ''' </summary>
    Private ReadOnly _backgroundDefault As IBackgroundPaletteTheme
    Private ReadOnly _backgroundSecondary As IBackgroundPaletteTheme

    ''' <summary>
    ''' Several parameters share a type, so swapping two of them, such as talNeutralInteraction and
    ''' talPrimaryInteraction, still compiles and passes every check; named arguments at the call
    ''' site keep the positions straight.
    ''' </summary>
    Public Sub New(brand As IBrandTheme, neutrals As INeutralTheme, semantics As ISemanticTheme, textColors As ITextColorTheme, interaction As IInteractionTheme, talNeutralInteraction As IInteractionTheme, talPrimaryInteraction As IInteractionTheme, surface As IAcrylicSurfaceTheme, talNeutralSurface As ButtonSurfaceTheme, talPrimarySurface As ButtonSurfaceTheme, dravolioNeutralSurface As ButtonSurfaceTheme, dravolioPrimarySurface As ButtonSurfaceTheme, dravolioSubtleSurface As ButtonSurfaceTheme, backgroundDefault As IBackgroundPaletteTheme, backgroundSecondary As IBackgroundPaletteTheme)
        ' Each interface-typed set is required, and the first Nothing argument throws with that
        ' parameter's name. The five ButtonSurfaceTheme arguments are stored without a null check,
        ' so their properties return whatever was passed in.
        If brand Is Nothing Then Throw New ArgumentNullException(NameOf(brand))
        ' The checks run in parameter order, so when more than one argument is Nothing the
        ' exception names the earliest one: with brand and surface both Nothing, ParamName is
        ' "brand".
        If neutrals Is Nothing Then Throw New ArgumentNullException(NameOf(neutrals))
        If semantics Is Nothing Then Throw New ArgumentNullException(NameOf(semantics))
        If textColors Is Nothing Then Throw New ArgumentNullException(NameOf(textColors))
        If interaction Is Nothing Then Throw New ArgumentNullException(NameOf(interaction))
        If talNeutralInteraction Is Nothing Then Throw New ArgumentNullException(NameOf(talNeutralInteraction))
        If talPrimaryInteraction Is Nothing Then Throw New ArgumentNullException(NameOf(talPrimaryInteraction))
        If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
        If backgroundDefault Is Nothing Then Throw New ArgumentNullException(NameOf(backgroundDefault))
        If backgroundSecondary Is Nothing Then Throw New ArgumentNullException(NameOf(backgroundSecondary))

        ' Assignment happens only after every check has passed, so a throwing call never reaches
        ' these lines.
        _brand = brand
        _neutrals = neutrals
        _semantics = semantics
        _textColors = textColors
        _interaction = interaction
        _talNeutralInteraction = talNeutralInteraction
        _talPrimaryInteraction = talPrimaryInteraction
        _surface = surface
        ' The next five assignments copy whatever reference was given, Nothing included, because
        ' no check above covers them.
        _talNeutralSurface = talNeutralSurface
        _talPrimarySurface = talPrimarySurface
        _dravolioNeutralSurface = dravolioNeutralSurface
        _dravolioPrimarySurface = dravolioPrimarySurface
        _dravolioSubtleSurface = dravolioSubtleSurface
        _backgroundDefault = backgroundDefault
        _backgroundSecondary = backgroundSecondary
    End Sub

    ''' <summary>
    ''' Each getter returns the stored reference, so every caller sees the same instance that was
    ''' passed to the constructor.
    ''' </summary>
    Public ReadOnly Property Brand As IBrandTheme
        Get
            Return _brand
        End Get
    End Property

    Public ReadOnly Property Neutrals As INeutralTheme
        Get
            Return _neutrals
        End Get
    End Property

    Public ReadOnly Property Semantics As ISemanticTheme
        Get
            Return _semantics
        End Get
    End Property

    Public ReadOnly Property TextColors As ITextColorTheme
        Get
            Return _textColors
        End Get
    End Property

    Public ReadOnly Property Interaction As IInteractionTheme
        Get
            Return _interaction
        End Get
    End Property

    ''' <summary>
    ''' TalNeutralInteraction and TalPrimaryInteraction are never Nothing, because the constructor
    ''' rejects either being Nothing.
    ''' </summary>
    Public ReadOnly Property TalNeutralInteraction As IInteractionTheme
        Get
            Return _talNeutralInteraction
        End Get
    End Property

    Public ReadOnly Property TalPrimaryInteraction As IInteractionTheme
        Get
            Return _talPrimaryInteraction
        End Get
    End Property

    ''' <summary>
    ''' Surface holds the acrylic set and is checked for Nothing, unlike the button surface
    ''' properties that follow.
    ''' </summary>
    Public ReadOnly Property Surface As IAcrylicSurfaceTheme
        Get
            Return _surface
        End Get
    End Property

    ''' <summary>
    ''' This and the other four ButtonSurfaceTheme properties can return Nothing when the
    ''' constructor received Nothing.
    ''' </summary>
    Public ReadOnly Property TalNeutralSurface As ButtonSurfaceTheme
        Get
            Return _talNeutralSurface
        End Get
    End Property

    ''' <summary>
    ''' TalPrimarySurface can return Nothing under the same rule as TalNeutralSurface; callers
    ''' should check before use.
    ''' </summary>
    Public ReadOnly Property TalPrimarySurface As ButtonSurfaceTheme
        Get
            Return _talPrimarySurface
        End Get
    End Property

    ''' <summary>
    ''' The three Dravolio surfaces are independent arguments; nothing requires them to differ from
    ''' each other or from the Tal surfaces.
    ''' </summary>
    Public ReadOnly Property DravolioNeutralSurface As ButtonSurfaceTheme
        Get
            Return _dravolioNeutralSurface
        End Get
    End Property

    Public ReadOnly Property DravolioPrimarySurface As ButtonSurfaceTheme
        Get
            Return _dravolioPrimarySurface
        End Get
    End Property

    Public ReadOnly Property DravolioSubtleSurface As ButtonSurfaceTheme
        Get
            Return _dravolioSubtleSurface
        End Get
    End Property

    ''' <summary>
    ''' BackgroundDefault is checked in the constructor, so it is never Nothing.
    ''' </summary>
    Public ReadOnly Property BackgroundDefault As IBackgroundPaletteTheme
        Get
            Return _backgroundDefault
        End Get
    End Property

    ''' <summary>
    ''' BackgroundSecondary is held under the same non-Nothing rule as BackgroundDefault, and the
    ''' two are not compared.
    ''' </summary>
    Public ReadOnly Property BackgroundSecondary As IBackgroundPaletteTheme
        Get
            Return _backgroundSecondary
        End Get
    End Property

End Class
End Namespace
