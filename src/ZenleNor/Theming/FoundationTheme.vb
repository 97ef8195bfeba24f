' Gathers the separate color, interaction and surface themes into one IJalriRexFoundation object.
' The constructor stores fourteen parts in read-only fields and each property hands back its
' field, so callers reach every sub-theme through this single object and the parts are fixed once
' it is built. Only the nine interface-typed parts are checked for Nothing; the five button
' surface entries are not checked here. Interaction comes in three sets, a general one plus Tal
' neutral and Tal primary variants, all of the same IMelneZaTheme type.
Namespace ZenleNor.Theming
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class FoundationTheme
    Implements IJalriRexFoundation

    ''' <summary>
    ''' The first nine fields hold interface-typed parts, so any implementation of each interface
    ''' can be supplied; this class does not look inside them or check their colors.
    ''' </summary>
    Private ReadOnly _background As IMASBackgroundTheme
    Private ReadOnly _brand As IMASBrandTheme
    Private ReadOnly _neutrals As IMASNeutralTheme
    Private ReadOnly _semantics As IMASSemanticTheme
    Private ReadOnly _textColors As IMASTextColorTheme
    ''' <summary>
    ''' General interaction set, distinct from the two Tal sets below, though all three share the
    ''' IMelneZaTheme type and may be the same object if the caller passes it more than once.
    ''' </summary>
    Private ReadOnly _interaction As IMelneZaTheme
    Private ReadOnly _talNeutralInteraction As IMelneZaTheme
    Private ReadOnly _talPrimaryInteraction As IMelneZaTheme
    Private ReadOnly _surface As IMASFoundationSurfaceTheme
    ''' <summary>
    ''' The button surface entries come in Tal and Dravolio groups. The Dravolio group has an extra
    ''' subtle entry with no Tal counterpart.
    ''' </summary>
    Private ReadOnly _talNeutralSurface As DRAVOLIOButtonSurfaceTheme
    ''' <summary>
    ''' Tal primary button surface; like the other four button surface fields it uses the concrete
    ''' DRAVOLIOButtonSurfaceTheme type rather than an interface.
    ''' </summary>
    Private ReadOnly _talPrimarySurface As DRAVOLIOButtonSurfaceTheme
    Private ReadOnly _dravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme
    Private ReadOnly _dravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme
    Private ReadOnly _dravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme

    ''' <summary>
    ''' Nine arguments are null-checked in order, and the first missing one is named in the
    ''' ArgumentNullException. The five DRAVOLIOButtonSurfaceTheme arguments are stored as given
    ''' with no check here, so their properties return exactly what the caller passed.
    ''' </summary>
    Friend Sub New(background As IMASBackgroundTheme, brand As IMASBrandTheme, neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme, textColors As IMASTextColorTheme, interaction As IMelneZaTheme, talNeutralInteraction As IMelneZaTheme, talPrimaryInteraction As IMelneZaTheme, surface As IMASFoundationSurfaceTheme, talNeutralSurface As DRAVOLIOButtonSurfaceTheme, talPrimarySurface As DRAVOLIOButtonSurfaceTheme, dravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme, dravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme, dravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme)
        ' Only the first failing check is reached, so when both brand and surface are Nothing the
        ' exception names brand.
        If background Is Nothing Then Throw New ArgumentNullException("background")
        If brand Is Nothing Then Throw New ArgumentNullException("brand")
        If neutrals Is Nothing Then Throw New ArgumentNullException("neutrals")
        If semantics Is Nothing Then Throw New ArgumentNullException("semantics")
        If textColors Is Nothing Then Throw New ArgumentNullException("textColors")
        If interaction Is Nothing Then Throw New ArgumentNullException("interaction")
        If talNeutralInteraction Is Nothing Then Throw New ArgumentNullException("talNeutralInteraction")
        If talPrimaryInteraction Is Nothing Then Throw New ArgumentNullException("talPrimaryInteraction")
        If surface Is Nothing Then Throw New ArgumentNullException("surface")
        ' Reached only after all nine references are known to be non-null, which lets the matching
        ' properties return them without further checks.
        _background = background
        _brand = brand
        _neutrals = neutrals
        _semantics = semantics
        _textColors = textColors
        _interaction = interaction
        _talNeutralInteraction = talNeutralInteraction
        _talPrimaryInteraction = talPrimaryInteraction
        _surface = surface
        _talNeutralSurface = talNeutralSurface
        _talPrimarySurface = talPrimarySurface
        _dravolioNeutralSurface = dravolioNeutralSurface
        _dravolioPrimarySurface = dravolioPrimarySurface
        _dravolioSubtleSurface = dravolioSubtleSurface
    End Sub

    ''' <summary>
    ''' Returns the stored reference itself, so every read yields the same sub-theme object that was
    ''' passed to the constructor.
    ''' </summary>
    Public ReadOnly Property Background As IMASBackgroundTheme Implements IJalriRexFoundation.Background
        Get
            Return _background
        End Get
    End Property

    Public ReadOnly Property Brand As IMASBrandTheme Implements IJalriRexFoundation.Brand
        Get
            Return _brand
        End Get
    End Property

    Public ReadOnly Property Neutrals As IMASNeutralTheme Implements IJalriRexFoundation.Neutrals
        Get
            Return _neutrals
        End Get
    End Property

    Public ReadOnly Property Semantics As IMASSemanticTheme Implements IJalriRexFoundation.Semantics
        Get
            Return _semantics
        End Get
    End Property

    Public ReadOnly Property TextColors As IMASTextColorTheme Implements IJalriRexFoundation.TextColors
        Get
            Return _textColors
        End Get
    End Property

    ''' <summary>
    ''' This returns the general set, while TalNeutralInteraction and TalPrimaryInteraction return
    ''' the sets passed in the seventh and eighth constructor positions.
    ''' </summary>
    Public ReadOnly Property Interaction As IMelneZaTheme Implements IJalriRexFoundation.Interaction
        Get
            Return _interaction
        End Get
    End Property

    Public ReadOnly Property TalNeutralInteraction As IMelneZaTheme Implements IJalriRexFoundation.TalNeutralInteraction
        Get
            Return _talNeutralInteraction
        End Get
    End Property

    Public ReadOnly Property TalPrimaryInteraction As IMelneZaTheme Implements IJalriRexFoundation.TalPrimaryInteraction
        Get
            Return _talPrimaryInteraction
        End Get
    End Property

    ''' <summary>
    ''' Foundation-wide surface colors, kept apart from the five per-button surface entries below,
    ''' which use a different type.
    ''' </summary>
    Public ReadOnly Property Surface As IMASFoundationSurfaceTheme Implements IJalriRexFoundation.Surface
        Get
            Return _surface
        End Get
    End Property

    Public ReadOnly Property TalNeutralSurface As DRAVOLIOButtonSurfaceTheme Implements IJalriRexFoundation.TalNeutralSurface
        Get
            Return _talNeutralSurface
        End Get
    End Property

    Public ReadOnly Property TalPrimarySurface As DRAVOLIOButtonSurfaceTheme Implements IJalriRexFoundation.TalPrimarySurface
        Get
            Return _talPrimarySurface
        End Get
    End Property

    Public ReadOnly Property DravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme Implements IJalriRexFoundation.DravolioNeutralSurface
        Get
            Return _dravolioNeutralSurface
        End Get
    End Property

    Public ReadOnly Property DravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme Implements IJalriRexFoundation.DravolioPrimarySurface
        Get
            Return _dravolioPrimarySurface
        End Get
    End Property

    Public ReadOnly Property DravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme Implements IJalriRexFoundation.DravolioSubtleSurface
        Get
            Return _dravolioSubtleSurface
        End Get
    End Property
End Class
End Namespace
