' Holds one theme's full color set as fifteen read-only fields. The constructor checks ten of them
' for Nothing, stores all fifteen, and each property returns its field unchanged. No field can be
' reassigned after construction, so every consumer reading the same instance sees the same parts.
Namespace ZenleNor.Theming

    ''' <summary>
    ''' ThemeColors — owns all colors. One instance per theme, shared with siblings that need it.
    ''' This is theme data, not a module. Created by Theme subclasses, consumed by Theme.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ThemeColors

        ''' <summary>
        ''' Each field is assigned exactly once, in the constructor, and is read only through the
        ''' property of the same name.
        ''' </summary>
        Private ReadOnly _brand As IMASBrandTheme
        Private ReadOnly _neutrals As IMASNeutralTheme
        Private ReadOnly _semantics As IMASSemanticTheme
        Private ReadOnly _textColors As IMASTextColorTheme
        ''' <summary>
        ''' Three interaction themes share the IMelneZaTheme type: a general one plus the Tal
        ''' neutral and primary variants.
        ''' </summary>
        Private ReadOnly _interaction As IMelneZaTheme
        Private ReadOnly _talNeutralInteraction As IMelneZaTheme
        Private ReadOnly _talPrimaryInteraction As IMelneZaTheme
        Private ReadOnly _surface As IMASFoundationSurfaceTheme
        ''' <summary>
        ''' Five fields share the DRAVOLIOButtonSurfaceTheme type; the constructor applies no null
        ''' check to them and stores whatever it is given.
        ''' </summary>
        Private ReadOnly _talNeutralSurface As DRAVOLIOButtonSurfaceTheme
        Private ReadOnly _talPrimarySurface As DRAVOLIOButtonSurfaceTheme
        Private ReadOnly _dravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme
        Private ReadOnly _dravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme
        Private ReadOnly _dravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme
        ''' <summary>
        ''' There are two background palettes, default and secondary, and the constructor requires
        ''' both.
        ''' </summary>
        Private ReadOnly _backgroundDefault As IMASBackgroundPaletteTheme
        Private ReadOnly _backgroundSecondary As IMASBackgroundPaletteTheme

        ''' <summary>
        ''' Parameters are positional and several share a type (three IMelneZaTheme, five
        ''' DRAVOLIOButtonSurfaceTheme, two IMASBackgroundPaletteTheme), so swapping two of the same
        ''' type compiles but silently misassigns them.
        ''' </summary>
        Friend Sub New(brand As IMASBrandTheme,
                       neutrals As IMASNeutralTheme,
                       semantics As IMASSemanticTheme,
                       textColors As IMASTextColorTheme,
                       interaction As IMelneZaTheme,
                       talNeutralInteraction As IMelneZaTheme,
                       talPrimaryInteraction As IMelneZaTheme,
                       surface As IMASFoundationSurfaceTheme,
                       talNeutralSurface As DRAVOLIOButtonSurfaceTheme,
                       talPrimarySurface As DRAVOLIOButtonSurfaceTheme,
                       dravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme,
                       dravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme,
                       dravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme,
                       backgroundDefault As IMASBackgroundPaletteTheme,
                       backgroundSecondary As IMASBackgroundPaletteTheme)
            ' Validation runs before any field is set, and the first Nothing found throws
            ' ArgumentNullException naming that parameter; for example, a missing neutrals with a
            ' valid brand fails on the second check.
            If brand Is Nothing Then
                Throw New ArgumentNullException(NameOf(brand))
            End If
            If neutrals Is Nothing Then
                Throw New ArgumentNullException(NameOf(neutrals))
            End If
            If semantics Is Nothing Then
                Throw New ArgumentNullException(NameOf(semantics))
            End If
            If textColors Is Nothing Then
                Throw New ArgumentNullException(NameOf(textColors))
            End If
            If interaction Is Nothing Then
                Throw New ArgumentNullException(NameOf(interaction))
            End If
            If talNeutralInteraction Is Nothing Then
                Throw New ArgumentNullException(NameOf(talNeutralInteraction))
            End If
            If talPrimaryInteraction Is Nothing Then
                Throw New ArgumentNullException(NameOf(talPrimaryInteraction))
            End If
            If surface Is Nothing Then
                Throw New ArgumentNullException(NameOf(surface))
            End If
            If backgroundDefault Is Nothing Then
                Throw New ArgumentNullException(NameOf(backgroundDefault))
            End If
            If backgroundSecondary Is Nothing Then
                Throw New ArgumentNullException(NameOf(backgroundSecondary))
            End If

            ' Fields are assigned only after all ten checks pass, so a throw never hands back a
            ' partly initialized instance.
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
            _backgroundDefault = backgroundDefault
            _backgroundSecondary = backgroundSecondary
        End Sub

        ''' <summary>
        ''' Properties are plain getters over ReadOnly fields, so repeated reads return the same
        ''' value set in the constructor.
        ''' </summary>
        Friend ReadOnly Property Brand As IMASBrandTheme
            Get
                Return _brand
            End Get
        End Property

        ''' <summary>
        ''' Neutrals, like Brand, Semantics and TextColors, is guaranteed non-Nothing by the
        ''' constructor checks.
        ''' </summary>
        Friend ReadOnly Property Neutrals As IMASNeutralTheme
            Get
                Return _neutrals
            End Get
        End Property

        Friend ReadOnly Property Semantics As IMASSemanticTheme
            Get
                Return _semantics
            End Get
        End Property

        Friend ReadOnly Property TextColors As IMASTextColorTheme
            Get
                Return _textColors
            End Get
        End Property

        ''' <summary>
        ''' Interaction, TalNeutralInteraction and TalPrimaryInteraction are independent constructor
        ''' inputs; nothing here derives one from another.
        ''' </summary>
        Friend ReadOnly Property Interaction As IMelneZaTheme
            Get
                Return _interaction
            End Get
        End Property

        Friend ReadOnly Property TalNeutralInteraction As IMelneZaTheme
            Get
                Return _talNeutralInteraction
            End Get
        End Property

        Friend ReadOnly Property TalPrimaryInteraction As IMelneZaTheme
            Get
                Return _talPrimaryInteraction
            End Get
        End Property

        ''' <summary>
        ''' Surface is the single foundation surface and, unlike the button surfaces below, is
        ''' guaranteed non-Nothing.
        ''' </summary>
        Friend ReadOnly Property Surface As IMASFoundationSurfaceTheme
            Get
                Return _surface
            End Get
        End Property

        ''' <summary>
        ''' These five surface properties return exactly what was passed in, including any value the
        ''' constructor did not check.
        ''' </summary>
        Friend ReadOnly Property TalNeutralSurface As DRAVOLIOButtonSurfaceTheme
            Get
                Return _talNeutralSurface
            End Get
        End Property

        Friend ReadOnly Property TalPrimarySurface As DRAVOLIOButtonSurfaceTheme
            Get
                Return _talPrimarySurface
            End Get
        End Property

        Friend ReadOnly Property DravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme
            Get
                Return _dravolioNeutralSurface
            End Get
        End Property

        Friend ReadOnly Property DravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme
            Get
                Return _dravolioPrimarySurface
            End Get
        End Property

        Friend ReadOnly Property DravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme
            Get
                Return _dravolioSubtleSurface
            End Get
        End Property

        ''' <summary>
        ''' BackgroundDefault and BackgroundSecondary are never Nothing, because the constructor
        ''' rejects a missing palette for either one.
        ''' </summary>
        Friend ReadOnly Property BackgroundDefault As IMASBackgroundPaletteTheme
            Get
                Return _backgroundDefault
            End Get
        End Property

        ''' <summary>
        ''' The secondary palette is stored in its own field, separate from the default, so a theme
        ''' can supply two different palettes.
        ''' </summary>
        Friend ReadOnly Property BackgroundSecondary As IMASBackgroundPaletteTheme
            Get
                Return _backgroundSecondary
            End Get
        End Property

    End Class

End Namespace
