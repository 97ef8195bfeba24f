' Holds the colour data a button is drawn from and assembles it into complete themes. Two
' read-only structures carry the resting surface colours and the text and icon colours. A sealed
' class carries the state colours for hover, press, selection, focus and disabled, with Danger
' counterparts, and ButtonVariantRecipe bundles one of each for a single intent.
' RenleVelButtonThemeFactory.Create asks RenleVelButtonThemeRecipeFactory for a DRAVOLIO recipe
' and a Tal recipe from the same foundation, then wraps each in a ButtonPersonalityTheme and pairs
' them in a ButtonTheme. RenleVelBackgroundThemeRecipeFactory separately merges two ThemeColors
' backgrounds with the values resolved for a preset into a BackgroundThemeRecipe.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Theming

    ''' <summary>
    ''' Nine read-only colours for a button's resting surface. They can only be set through the
    ''' constructor, and because this is a Structure, every assignment copies all nine colours
    ''' rather than sharing them.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOButtonSurfaceTheme

        Friend ReadOnly FillTop As SKColor
        Friend ReadOnly FillBottom As SKColor
        Friend ReadOnly BorderOuter As SKColor
        Friend ReadOnly BorderInner As SKColor
        Friend ReadOnly InnerHighlight As SKColor
        Friend ReadOnly InnerShade As SKColor
        Friend ReadOnly MaterialWash As SKColor
        Friend ReadOnly BodyGlow As SKColor
        Friend ReadOnly TopSheen As SKColor

        ''' <summary>
        ''' Arguments map to fields by position. All nine are SKColor, so swapping two of them at a
        ''' call site still compiles and only shows up as wrong colours.
        ''' </summary>
        Friend Sub New(
            ByVal fillTop As SKColor,
            ByVal fillBottom As SKColor,
            ByVal borderOuter As SKColor,
            ByVal borderInner As SKColor,
            ByVal innerHighlight As SKColor,
            ByVal innerShade As SKColor,
            ByVal materialWash As SKColor,
            ByVal bodyGlow As SKColor,
            ByVal topSheen As SKColor
        )
            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
            Me.BorderOuter = borderOuter
            Me.BorderInner = borderInner
            Me.InnerHighlight = innerHighlight
            Me.InnerShade = innerShade
            Me.MaterialWash = materialWash
            Me.BodyGlow = bodyGlow
            Me.TopSheen = topSheen
        End Sub

    End Structure


    ''' <summary>
    ''' Text and icon colours for the enabled and disabled states, four read-only values that are
    ''' copied on assignment like the surface structure.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOButtonTextTheme

        Friend ReadOnly Text As SKColor
        Friend ReadOnly Icon As SKColor
        Friend ReadOnly DisabledText As SKColor
        Friend ReadOnly DisabledIcon As SKColor

        ''' <summary>
        ''' Four positional SKColor arguments with no type distinction, so their order at the call
        ''' site decides which colour lands where.
        ''' </summary>
        Friend Sub New(
            ByVal text As SKColor,
            ByVal icon As SKColor,
            ByVal disabledText As SKColor,
            ByVal disabledIcon As SKColor
        )
            Me.Text = text
            Me.Icon = icon
            Me.DisabledText = disabledText
            Me.DisabledIcon = disabledIcon
        End Sub

    End Structure

    ''' <summary>
    ''' Seventeen state colours for one intent. It is a sealed class rather than a structure, so
    ''' ButtonPersonalityTheme keeps a reference to the same instance. Hover, pressed, selected and
    ''' focused each have a fill and a ring plus Danger-prefixed counterparts, while DisabledFill is
    ''' the single disabled colour with no Danger version.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOButtonInteractionTheme

        ''' <summary>
        ''' Each property only returns a private ReadOnly field that is assigned in the constructor,
        ''' so an instance's colours cannot change after construction.
        ''' </summary>
        Friend ReadOnly Property HoverFill As SKColor
            Get
                Return _HoverFill
            End Get
        End Property
        Private ReadOnly _HoverFill As SKColor

        Friend ReadOnly Property HoverRing As SKColor
            Get
                Return _HoverRing
            End Get
        End Property
        Private ReadOnly _HoverRing As SKColor

        Friend ReadOnly Property PressedFill As SKColor
            Get
                Return _PressedFill
            End Get
        End Property
        Private ReadOnly _PressedFill As SKColor

        Friend ReadOnly Property PressedRing As SKColor
            Get
                Return _PressedRing
            End Get
        End Property
        Private ReadOnly _PressedRing As SKColor

        Friend ReadOnly Property SelectedFill As SKColor
            Get
                Return _SelectedFill
            End Get
        End Property
        Private ReadOnly _SelectedFill As SKColor

        Friend ReadOnly Property SelectedRing As SKColor
            Get
                Return _SelectedRing
            End Get
        End Property
        Private ReadOnly _SelectedRing As SKColor

        Friend ReadOnly Property FocusedFill As SKColor
            Get
                Return _FocusedFill
            End Get
        End Property
        Private ReadOnly _FocusedFill As SKColor

        Friend ReadOnly Property FocusedRing As SKColor
            Get
                Return _FocusedRing
            End Get
        End Property
        Private ReadOnly _FocusedRing As SKColor

        Friend ReadOnly Property DisabledFill As SKColor
            Get
                Return _DisabledFill
            End Get
        End Property
        Private ReadOnly _DisabledFill As SKColor

        ''' <summary>
        ''' The Danger-prefixed pairs repeat hover, pressed, selected and focused, giving a separate
        ''' colour set for destructive actions within the same instance.
        ''' </summary>
        Friend ReadOnly Property DangerHoverFill As SKColor
            Get
                Return _DangerHoverFill
            End Get
        End Property
        Private ReadOnly _DangerHoverFill As SKColor

        Friend ReadOnly Property DangerHoverRing As SKColor
            Get
                Return _DangerHoverRing
            End Get
        End Property
        Private ReadOnly _DangerHoverRing As SKColor

        Friend ReadOnly Property DangerPressedFill As SKColor
            Get
                Return _DangerPressedFill
            End Get
        End Property
        Private ReadOnly _DangerPressedFill As SKColor

        Friend ReadOnly Property DangerPressedRing As SKColor
            Get
                Return _DangerPressedRing
            End Get
        End Property
        Private ReadOnly _DangerPressedRing As SKColor

        Friend ReadOnly Property DangerSelectedFill As SKColor
            Get
                Return _DangerSelectedFill
            End Get
        End Property
        Private ReadOnly _DangerSelectedFill As SKColor

        Friend ReadOnly Property DangerSelectedRing As SKColor
            Get
                Return _DangerSelectedRing
            End Get
        End Property
        Private ReadOnly _DangerSelectedRing As SKColor

        Friend ReadOnly Property DangerFocusedFill As SKColor
            Get
                Return _DangerFocusedFill
            End Get
        End Property
        Private ReadOnly _DangerFocusedFill As SKColor

        Friend ReadOnly Property DangerFocusedRing As SKColor
            Get
                Return _DangerFocusedRing
            End Get
        End Property
        Private ReadOnly _DangerFocusedRing As SKColor

        ''' <summary>
        ''' Seventeen positional SKColor arguments, in the order hover, pressed, selected, focused,
        ''' disabled, then the four Danger pairs. A misordered call compiles and silently swaps
        ''' colours.
        ''' </summary>
        Friend Sub New(
            ByVal hoverFill As SKColor,
            ByVal hoverRing As SKColor,
            ByVal pressedFill As SKColor,
            ByVal pressedRing As SKColor,
            ByVal selectedFill As SKColor,
            ByVal selectedRing As SKColor,
            ByVal focusedFill As SKColor,
            ByVal focusedRing As SKColor,
            ByVal disabledFill As SKColor,
            ByVal dangerHoverFill As SKColor,
            ByVal dangerHoverRing As SKColor,
            ByVal dangerPressedFill As SKColor,
            ByVal dangerPressedRing As SKColor,
            ByVal dangerSelectedFill As SKColor,
            ByVal dangerSelectedRing As SKColor,
            ByVal dangerFocusedFill As SKColor,
            ByVal dangerFocusedRing As SKColor
        )

            _HoverFill = hoverFill
            _HoverRing = hoverRing
            _PressedFill = pressedFill
            _PressedRing = pressedRing
            _SelectedFill = selectedFill
            _SelectedRing = selectedRing
            _FocusedFill = focusedFill
            _FocusedRing = focusedRing
            _DisabledFill = disabledFill
            _DangerHoverFill = dangerHoverFill
            _DangerHoverRing = dangerHoverRing
            _DangerPressedFill = dangerPressedFill
            _DangerPressedRing = dangerPressedRing
            _DangerSelectedFill = dangerSelectedFill
            _DangerSelectedRing = dangerSelectedRing
            _DangerFocusedFill = dangerFocusedFill
            _DangerFocusedRing = dangerFocusedRing

        End Sub

    End Class

    ''' <summary>
    ''' Groups the surface, text and interaction colours for one intent. Surface and text are
    ''' structures copied in, while interaction is held by reference. A Nothing interaction is
    ''' accepted here and is first rejected when ButtonPersonalityTheme is built from the recipe.
    ''' </summary>
    Friend NotInheritable Class ButtonVariantRecipe
        Private ReadOnly _Surface As DRAVOLIOButtonSurfaceTheme
        Private ReadOnly _Text As DRAVOLIOButtonTextTheme
        Private ReadOnly _Interaction As DRAVOLIOButtonInteractionTheme
        Friend Sub New(
            ByVal surface As DRAVOLIOButtonSurfaceTheme,
            ByVal text As DRAVOLIOButtonTextTheme,
            ByVal interaction As DRAVOLIOButtonInteractionTheme
        )
            _Surface = surface
            _Text = text
            _Interaction = interaction
        End Sub
        ''' <summary>
        ''' Returns a copy of the stored structure, so callers cannot alter the recipe's surface
        ''' colours through it.
        ''' </summary>
        Friend ReadOnly Property Surface As DRAVOLIOButtonSurfaceTheme
            Get
                Return _Surface
            End Get
        End Property
        Friend ReadOnly Property Text As DRAVOLIOButtonTextTheme
            Get
                Return _Text
            End Get
        End Property
        Friend ReadOnly Property Interaction As DRAVOLIOButtonInteractionTheme
            Get
                Return _Interaction
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Builds the button theme for both personalities from one foundation, so DRAVOLIO and Tal draw on
    ''' the same base colours.
    ''' </summary>
    Friend NotInheritable Class RenleVelButtonThemeFactory

        ''' <summary>
        ''' A private constructor keeps the class from being instantiated, so the Shared Create is
        ''' its only entry point.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Both personalities are built from the one foundation, DRAVOLIO first and then Tal, by
        ''' passing a different recipe kind each time. Each ButtonPersonalityTheme constructor
        ''' validates its recipe, so a recipe missing a variant or interaction throws
        ''' InvalidOperationException here, before any ButtonTheme exists.
        ''' </summary>
        Friend Shared Function Create(
            ByVal foundation As IJalriRexFoundation
        ) As IMASButtonTheme

            ' The foundation is checked before either recipe is requested, so Nothing fails with
            ' ArgumentNullException rather than inside the recipe factory.
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim dravolio As New ButtonPersonalityTheme(
                RenleVelButtonThemeRecipeFactory.Create(foundation, RenleVelButtonRecipeKind.Dravolio)
            )

            Dim tal As New ButtonPersonalityTheme(
                RenleVelButtonThemeRecipeFactory.Create(foundation, RenleVelButtonRecipeKind.Tal)
            )

            ' ButtonTheme takes DRAVOLIO first and Tal second. Both arguments have the same type,
            ' so swapping them would compile and serve each personality the other's colours.
            Return New ButtonTheme(dravolio, tal)
        End Function

    End Class

    ''' <summary>
    ''' Turns theme colours and a preset into background drawing parameters. Like the button
    ''' factory, it only exposes a Shared Create.
    ''' </summary>
    Friend NotInheritable Class RenleVelBackgroundThemeRecipeFactory

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Only colors is checked for Nothing. The preset is passed straight to ResolveBackground,
        ''' which supplies every numeric and flag value.
        ''' </summary>
        Friend Shared Function Create(
            ByVal colors As ThemeColors,
            ByVal preset As ZenleNor.Values.DRAVOLIOVisualEffectIntensityProfiles.ThemePreset
        ) As BackgroundThemeRecipe

            If colors Is Nothing Then
                Throw New ArgumentNullException(NameOf(colors))
            End If

            ' The two colours come from colors, and everything else in the result comes from the
            ' value resolved here for the preset.
            Dim p = ZenleNor.Values.DRAVOLIOVisualEffectIntensityProfiles.ResolveBackground(preset)

            ' Twenty-one positional arguments: the two background colours followed by nineteen
            ' preset values. This order must match BackgroundThemeRecipe's constructor, because
            ' several neighbours share a type and a swap would not be caught at compile time.
            Return New BackgroundThemeRecipe(
                colors.BackgroundDefault,
                colors.BackgroundSecondary,
                p.TopLift,
                p.BottomCool,
                p.VignetteAlpha,
                p.NoiseEnabled,
                p.NoiseAlpha,
                p.NoiseFrequency,
                p.NoiseOctaves,
                p.OverlayTintStrength,
                p.OverlayTintMix,
                p.OverlayGrainAlpha,
                p.OverlayGrainScale,
                p.OverlayNoiseFrequency,
                p.OverlayNoiseOctaves,
                p.VignetteRadiusFactor,
                p.TopGlowHeightBias,
                p.VignetteCenterLiftMul,
                p.VignetteInnerStopBase,
                p.VignetteInnerStopLiftMul,
                p.VignetteInnerStopMax
            )
        End Function

    End Class

End Namespace
