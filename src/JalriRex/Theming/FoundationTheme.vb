Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace JalriRex.Theming
    ''' <summary>
    ''' Joins the component colour sets into one theme foundation, stores each part as given and
    ''' exposes it through read-only properties.
    ''' </summary>
    Public NotInheritable Class FoundationTheme
        Implements IThemeFoundation

        ''' <summary>
        ''' Each interface-typed field is set only after the constructor's checks have passed, so
        ''' none of them is Nothing on a constructed instance.
        ''' </summary>
        Private ReadOnly _background As IBackgroundTheme
        Private ReadOnly _brand As IBrandTheme
        Private ReadOnly _neutrals As INeutralTheme
        Private ReadOnly _semantics As ISemanticTheme
        Private ReadOnly _textColors As ITextColorTheme
        Private ReadOnly _interaction As IInteractionTheme
        ''' <summary>
        ''' Three members share IInteractionTheme and five share ButtonSurfaceTheme, so passing two
        ''' of them in swapped order compiles and silently mixes up the looks.
        ''' </summary>
        Private ReadOnly _talNeutralInteraction As IInteractionTheme
        ''' <summary>
        ''' Like _talNeutralInteraction, this is read back unchanged through its own property, so a
        ''' consumer sees exactly the object the caller supplied here.
        ''' </summary>
        Private ReadOnly _talPrimaryInteraction As IInteractionTheme
        ''' <summary>
        ''' _surface is the only acrylic part, and the constructor checks it for Nothing along with
        ''' the other interface-typed parts.
        ''' </summary>
        Private ReadOnly _surface As IAcrylicSurfaceTheme
        ''' <summary>
        ''' The five ButtonSurfaceTheme fields are the only parts the constructor does not check, so
        ''' each holds whatever value was passed.
        ''' </summary>
        Private ReadOnly _talNeutralSurface As ButtonSurfaceTheme
        Private ReadOnly _talPrimarySurface As ButtonSurfaceTheme
        Private ReadOnly _dravolioNeutralSurface As ButtonSurfaceTheme
        Private ReadOnly _dravolioPrimarySurface As ButtonSurfaceTheme
        Private ReadOnly _dravolioSubtleSurface As ButtonSurfaceTheme

        ''' <summary>
        ''' Fourteen positional parameters. Keep the order interaction, talNeutralInteraction,
        ''' talPrimaryInteraction, surface, then talNeutral, talPrimary, dravolioNeutral, dravolioPrimary and
        ''' dravolioSubtle surfaces.
        ''' </summary>
        Public Sub New(
            background As IBackgroundTheme,
            brand As IBrandTheme,
            neutrals As INeutralTheme,
            semantics As ISemanticTheme,
            textColors As ITextColorTheme,
            interaction As IInteractionTheme,
            talNeutralInteraction As IInteractionTheme,
            talPrimaryInteraction As IInteractionTheme,
            surface As IAcrylicSurfaceTheme,
            talNeutralSurface As ButtonSurfaceTheme,
            talPrimarySurface As ButtonSurfaceTheme,
            dravolioNeutralSurface As ButtonSurfaceTheme,
            dravolioPrimarySurface As ButtonSurfaceTheme,
            dravolioSubtleSurface As ButtonSurfaceTheme
        )
            ' Null checks cover the nine interface parts and run before any field is assigned, so
            ' a missing part throws ArgumentNullException naming it and no instance is created.
            If background Is Nothing Then Throw New ArgumentNullException(NameOf(background))
            ' Each check throws on its own line, so when several parts are missing only the first
            ' in parameter order is reported.
            If brand Is Nothing Then Throw New ArgumentNullException(NameOf(brand))
            If neutrals Is Nothing Then Throw New ArgumentNullException(NameOf(neutrals))
            If semantics Is Nothing Then Throw New ArgumentNullException(NameOf(semantics))
            If textColors Is Nothing Then Throw New ArgumentNullException(NameOf(textColors))
            If interaction Is Nothing Then Throw New ArgumentNullException(NameOf(interaction))
            ' Each interaction argument is checked alone and never compared with the others, so
            ' passing the same object for all three is accepted.
            If talNeutralInteraction Is Nothing Then Throw New ArgumentNullException(NameOf(talNeutralInteraction))
            If talPrimaryInteraction Is Nothing Then Throw New ArgumentNullException(NameOf(talPrimaryInteraction))
            ' surface is the last check, and the five button surface arguments go straight to
            ' assignment.
            If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))

            ' Assignments start only after every check has returned, and the ReadOnly fields can
            ' be set nowhere but this constructor, so the stored references never change
            ' afterwards.
            _background = background
            _brand = brand
            _neutrals = neutrals
            _semantics = semantics
            _textColors = textColors
            _interaction = interaction
            _talNeutralInteraction = talNeutralInteraction
            _talPrimaryInteraction = talPrimaryInteraction
            _surface = surface
            ' Each surface goes into the field of the same name, so a swap at the call site passes
            ' straight through to the matching property.
            _talNeutralSurface = talNeutralSurface
            _talPrimarySurface = talPrimarySurface
            _dravolioNeutralSurface = dravolioNeutralSurface
            _dravolioPrimarySurface = dravolioPrimarySurface
            _dravolioSubtleSurface = dravolioSubtleSurface
        End Sub

        ''' <summary>
        ''' Every getter in this class returns its field as stored, with no computation, fallback or
        ''' check at read time.
        ''' </summary>
        Public ReadOnly Property Background As IBackgroundTheme Implements IThemeFoundation.Background
            Get
                Return _background
            End Get
        End Property

        Public ReadOnly Property Brand As IBrandTheme Implements IThemeFoundation.Brand
            Get
                Return _brand
            End Get
        End Property

        Public ReadOnly Property Neutrals As INeutralTheme Implements IThemeFoundation.Neutrals
            Get
                Return _neutrals
            End Get
        End Property

        Public ReadOnly Property Semantics As ISemanticTheme Implements IThemeFoundation.Semantics
            Get
                Return _semantics
            End Get
        End Property

        Public ReadOnly Property TextColors As ITextColorTheme Implements IThemeFoundation.TextColors
            Get
                Return _textColors
            End Get
        End Property

        ''' <summary>
        ''' Interaction and the two Tal interaction properties share one type, so consumers of
        ''' IThemeFoundation can tell them apart only by which property they read.
        ''' </summary>
        Public ReadOnly Property Interaction As IInteractionTheme Implements IThemeFoundation.Interaction
            Get
                Return _interaction
            End Get
        End Property

        Public ReadOnly Property TalNeutralInteraction As IInteractionTheme Implements IThemeFoundation.TalNeutralInteraction
            Get
                Return _talNeutralInteraction
            End Get
        End Property

        Public ReadOnly Property TalPrimaryInteraction As IInteractionTheme Implements IThemeFoundation.TalPrimaryInteraction
            Get
                Return _talPrimaryInteraction
            End Get
        End Property

        Public ReadOnly Property Surface As IAcrylicSurfaceTheme Implements IThemeFoundation.Surface
            Get
                Return _surface
            End Get
        End Property

        ''' <summary>
        ''' This returns the talNeutralSurface argument exactly as given, because the constructor
        ''' applies no check to it.
        ''' </summary>
        Public ReadOnly Property TalNeutralSurface As ButtonSurfaceTheme Implements IThemeFoundation.TalNeutralSurface
            Get
                Return _talNeutralSurface
            End Get
        End Property

        Public ReadOnly Property TalPrimarySurface As ButtonSurfaceTheme Implements IThemeFoundation.TalPrimarySurface
            Get
                Return _talPrimarySurface
            End Get
        End Property

        ''' <summary>
        ''' The three Dravolio surfaces follow the two Tal surfaces in the parameter list, and each
        ''' maps one to one to its own field.
        ''' </summary>
        Public ReadOnly Property DravolioNeutralSurface As ButtonSurfaceTheme Implements IThemeFoundation.DravolioNeutralSurface
            Get
                Return _dravolioNeutralSurface
            End Get
        End Property

        Public ReadOnly Property DravolioPrimarySurface As ButtonSurfaceTheme Implements IThemeFoundation.DravolioPrimarySurface
            Get
                Return _dravolioPrimarySurface
            End Get
        End Property

        Public ReadOnly Property DravolioSubtleSurface As ButtonSurfaceTheme Implements IThemeFoundation.DravolioSubtleSurface
            Get
                Return _dravolioSubtleSurface
            End Get
        End Property
    End Class

End Namespace
