' Builds the overlay a control draws for its current interaction state: whether a fill and a ring
' show, their colors, the fill blend mode, the shape and extra insets. Build starts from a
' resolved component contract, while BuildByKind and BuildByFamily start from a control kind or
' surface family. All three end in BuildFromProfile, which combines a tuning profile, the theme's
' interaction palette and a geometry profile. For each state the tuning decides whether fill and
' ring may show and scales their alpha, the theme supplies base colors, and the geometry supplies
' shape and insets. Every spec-building entry point rejects a theme whose foundation lacks
' interaction colors.
Imports ZenleNor.Architecture
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Values.CommonEnums
Imports ZenleNor.Values.InteractionPersonalityProfiles
Imports SkiaSharp

Namespace ZenleNor.General
Friend NotInheritable Class DRAVOLIOVisualInteractionScenarios

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, since every member is
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the overlay for a component whose contract is already resolved. Tuning, personality
    ''' and geometry all come from the contract rather than from a kind or family lookup.
    ''' </summary>
    Friend Shared Function Build(contract As DRAVOLIOResolvedComponentContract,
                                 state As MelneZaState,
                                 theme As IMASAppTheme,
                                 Optional intent As DRAVOLIOVisualInteractionIntent = DRAVOLIOVisualInteractionIntent.Normal) _
                                 As DRAVOLIOVisualInteractionOverlaySpec

        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        ' The contract is asserted consumable before the theme is looked at, so an unusable
        ' contract fails even when the theme is also missing.
        contract.AssertConsumable()

        If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))

        ' The foundation is fetched once and its interaction palette is reused below, unlike the
        ' kind and family paths, which fetch it again when building.
        Dim foundation = DRAVOLIOAppThemeContracts.Foundation(theme)

        If foundation.Interaction Is Nothing Then
            Throw New InvalidOperationException($"Theme '{theme.Id}' does not provide interaction colors.")
        End If

        ' The resolver derives all three inputs from the same contract, so tuning, personality and
        ' geometry stay consistent for one component.
        Dim resolvedProfile As InteractionProfile = MelneZaResolver.ResolveProfile(contract)
        Dim resolvedPersonality As InteractionPersonalityProfile = MelneZaResolver.ResolvePersonality(contract)
        Dim resolvedGeometry As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryProfile = MelneZaResolver.ResolveGeometry(contract)

        Return BuildFromProfile(
            MelneZaResolver.NormalizeState(state),
            resolvedProfile,
            foundation.Interaction,
            resolvedPersonality,
            resolvedGeometry,
            intent)

    End Function

    ''' <summary>
    ''' Maps the control kind to a surface family and then takes the family path, so two kinds that
    ''' map to the same family get identical overlays.
    ''' </summary>
    Friend Shared Function BuildByKind(state As MelneZaState,
                                       kind As ControlKind,
                                       theme As IMASAppTheme,
                                       Optional intent As DRAVOLIOVisualInteractionIntent = DRAVOLIOVisualInteractionIntent.Normal) _
                                       As DRAVOLIOVisualInteractionOverlaySpec

        If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))
        ' The theme is checked before the kind is mapped, so a theme without interaction colors
        ' fails first regardless of the kind passed.
        If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction Is Nothing Then
            Throw New InvalidOperationException($"Theme '{theme.Id}' does not provide interaction colors.")
        End If

        Dim mappedFamily As SurfaceFamily = MapKindToFamily(kind)

        Return BuildByFamily(state, mappedFamily, theme, intent)

    End Function

    ''' <summary>
    ''' Builds an overlay from a surface family, with tuning, personality and geometry each looked
    ''' up by that family.
    ''' </summary>
    Friend Shared Function BuildByFamily(state As MelneZaState,
                                         family As SurfaceFamily,
                                         theme As IMASAppTheme,
                                         Optional intent As DRAVOLIOVisualInteractionIntent = DRAVOLIOVisualInteractionIntent.Normal) _
                                         As DRAVOLIOVisualInteractionOverlaySpec

        If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))
        If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction Is Nothing Then
            Throw New InvalidOperationException($"Theme '{theme.Id}' does not provide interaction colors.")
        End If

        Dim resolvedProfile As InteractionProfile = InteractionPersonalityProfiles.ResolveProfile(family)
        Dim resolvedPersonality As InteractionPersonalityProfile = InteractionPersonalityProfiles.Resolve(family)
        Dim resolvedGeometry As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryProfile = DRAVOLIOVisualInteractionGeometryProfiles.Resolve(family)

        Return BuildFromProfile(
            MelneZaResolver.NormalizeState(state),
            resolvedProfile,
            DRAVOLIOAppThemeContracts.Foundation(theme).Interaction,
            resolvedPersonality,
            resolvedGeometry,
            intent)

    End Function

    ''' <summary>
    ''' Returns only the shape and inset data for a kind and state, letting callers query geometry
    ''' without a theme or building a full spec.
    ''' </summary>
    Friend Shared Function ResolveGeometryStateByKind(kind As ControlKind,
                                                      state As MelneZaState) _
                                                      As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryStateProfile
        Return DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(kind, state)
    End Function

    Friend Shared Function ResolveGeometryStateByFamily(family As SurfaceFamily,
                                                        state As MelneZaState) _
                                                        As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryStateProfile
        Return DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(family, state)
    End Function

    ''' <summary>
    ''' Shared core of every build path. The spec starts fully off, and each state then switches on
    ''' only what both the tuning profile and the theme allow.
    ''' </summary>
    Private Shared Function BuildFromProfile(state As MelneZaState,
                                             interactionProfile As InteractionProfile,
                                             themeInteraction As IMelneZaTheme,
                                             personality As InteractionPersonalityProfile,
                                             geometry As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryProfile,
                                             intent As DRAVOLIOVisualInteractionIntent) _
                                             As DRAVOLIOVisualInteractionOverlaySpec

        Dim normalizedState As MelneZaState = MelneZaResolver.NormalizeState(state)
        ' These defaults are the complete answer for None: no fill, no ring, transparent colors,
        ' SrcOver, zero insets and a Closed shape.
        Dim spec As New DRAVOLIOVisualInteractionOverlaySpec With {
            .FillEnabled = False,
            .RingEnabled = False,
            .Fill = SKColors.Transparent,
            .Ring = SKColors.Transparent,
            .FillBlendMode = SKBlendMode.SrcOver,
            .ExtraFillInsetPx = 0!,
            .ExtraRingInsetPx = 0!,
            .Shape = DRAVOLIOVisualInteractionOverlayShape.Closed,
            .State = normalizedState
        }

        Select Case normalizedState
            Case MelneZaState.None
                Return spec

            ' The order matters: ApplyState sets FillEnabled first, then the behavior step picks
            ' the blend mode, then geometry overwrites shape and insets.
            Case MelneZaState.Hovered
                ApplyState(spec, interactionProfile.Hover, ResolveThemeState(themeInteraction, normalizedState, intent))
                ApplyHoverBehavior(spec, personality)
                ApplyGeometryState(spec, DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(geometry, normalizedState))

            ' ApplyPressedBehavior reads the FillEnabled value ApplyState has just set, so
            ' swapping these two calls would choose the blend mode from the default False.
            Case MelneZaState.Pressed
                ApplyState(spec, interactionProfile.Pressed, ResolveThemeState(themeInteraction, normalizedState, intent))
                ApplyPressedBehavior(spec, personality)
                ApplyGeometryState(spec, DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(geometry, normalizedState))

            Case MelneZaState.Selected
                ApplyState(spec, interactionProfile.Selected, ResolveThemeState(themeInteraction, normalizedState, intent))
                ApplySelectedBehavior(spec, personality)
                ApplyGeometryState(spec, DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(geometry, normalizedState))

            Case MelneZaState.Focused
                ApplyState(spec, interactionProfile.Focused, ResolveThemeState(themeInteraction, normalizedState, intent))
                ApplyFocusedBehavior(spec, personality)
                ApplyGeometryState(spec, DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(geometry, normalizedState))

            ' Disabled skips ApplyState and geometry, so the shape stays Closed with zero insets
            ' and the ring is forced off. The fill shows only when both the profile and the theme
            ' enable the disabled fill.
            Case MelneZaState.Disabled
                spec.FillEnabled = interactionProfile.DisabledFill.Enabled AndAlso _
                                   themeInteraction.DisabledFill.Enabled
                spec.RingEnabled = False
                spec.Fill = If(spec.FillEnabled,
                               ApplyStrength(themeInteraction.DisabledFill.Color, interactionProfile.DisabledFill.Strength),
                               SKColors.Transparent)
                spec.Ring = SKColors.Transparent
                spec.FillBlendMode = SKBlendMode.SrcOver

            ' Any state value outside the six handled cases throws instead of producing an empty
            ' overlay.
            Case Else
                Throw New NotSupportedException($"Unsupported interaction state: {CInt(normalizedState)}")

        End Select

        Return spec

    End Function

    ''' <summary>
    ''' Picks the theme's color pair for a state under the given intent. Danger swaps in the theme's
    ''' danger palette for the same four states.
    ''' </summary>
    Private Shared Function ResolveThemeState(themeInteraction As IMelneZaTheme,
                                              state As MelneZaState,
                                              intent As DRAVOLIOVisualInteractionIntent) _
                                              As MelneZaThemeState

        If themeInteraction Is Nothing Then Throw New ArgumentNullException(NameOf(themeInteraction))

        Select Case intent
            Case DRAVOLIOVisualInteractionIntent.Normal
                Select Case state
                    Case MelneZaState.Hovered : Return themeInteraction.Hover
                    Case MelneZaState.Pressed : Return themeInteraction.Pressed
                    Case MelneZaState.Selected : Return themeInteraction.Selected
                    Case MelneZaState.Focused : Return themeInteraction.Focused
                    ' None and Disabled fall through to MelneZaThemeState.None; BuildFromProfile
                    ' never asks for them, since it handles those states itself.
                    Case Else : Return MelneZaThemeState.None
                End Select

            Case DRAVOLIOVisualInteractionIntent.Danger
                Select Case state
                    Case MelneZaState.Hovered : Return themeInteraction.DangerHover
                    Case MelneZaState.Pressed : Return themeInteraction.DangerPressed
                    Case MelneZaState.Selected : Return themeInteraction.DangerSelected
                    Case MelneZaState.Focused : Return themeInteraction.DangerFocused
                    Case Else : Return MelneZaThemeState.None
                End Select

            Case Else
                ' An intent other than Normal or Danger is rejected here, even for states that
                ' would otherwise map to None.
                Throw New NotSupportedException($"Unsupported interaction intent: {CInt(intent)}")
        End Select

    End Function

    ''' <summary>
    ''' Fill and ring are switched on independently, each only when tuning and theme both enable it,
    ''' and a disabled channel is reset to Transparent. ByRef lets the changes reach the caller's
    ''' variable whether the spec is a class or a structure.
    ''' </summary>
    Private Shared Sub ApplyState(ByRef spec As DRAVOLIOVisualInteractionOverlaySpec,
                                  tuning As InteractionStateTuning,
                                  themed As MelneZaThemeState)

        spec.FillEnabled = tuning.Fill.Enabled AndAlso themed.Fill.Enabled
        spec.RingEnabled = tuning.Ring.Enabled AndAlso themed.Ring.Enabled

        If spec.FillEnabled Then
            spec.Fill = ApplyStrength(themed.Fill.Color, tuning.Fill.Strength)
        Else
            spec.Fill = SKColors.Transparent
        End If

        If spec.RingEnabled Then
            spec.Ring = ApplyStrength(themed.Ring.Color, tuning.Ring.Strength)
        Else
            spec.Ring = SKColors.Transparent
        End If

    End Sub

    ''' <summary>
    ''' Copies the state's shape and converts its inset units to pixels, replacing the defaults set
    ''' in BuildFromProfile.
    ''' </summary>
    Private Shared Sub ApplyGeometryState(ByRef spec As DRAVOLIOVisualInteractionOverlaySpec,
                                          stateProfile As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryStateProfile)

        spec.Shape = stateProfile.Shape
        spec.ExtraFillInsetPx = UnitsToPx(stateProfile.ExtraFillInsetUnits)
        spec.ExtraRingInsetPx = UnitsToPx(stateProfile.ExtraRingInsetUnits)
    End Sub

    ''' <summary>
    ''' Converts inset units to pixels in half-pixel steps. For example, 3 units become 3 × 0.5 =
    ''' 1.5 px.
    ''' </summary>
    Private Shared Function UnitsToPx(units As Single) As Single
        Dim snapStepPx As Single = 0.5!
        If Single.IsNaN(snapStepPx) OrElse Single.IsInfinity(snapStepPx) OrElse snapStepPx <= 0 Then
            Throw New InvalidOperationException("Tokens.SurfaceFx.SnapStepPx must be a valid positive value.")
        End If

        ' Zero, negative, NaN or infinite units collapse to 0 px, so an inset can never pull the
        ' overlay outward.
        If Single.IsNaN(units) OrElse Single.IsInfinity(units) OrElse units <= 0 Then
            Return 0!
        End If

        Return units * snapStepPx
    End Function

    ''' <summary>
    ''' A pressed fill uses Multiply, so it darkens the surface beneath it instead of painting over
    ''' it. With the fill off, SrcOver is kept.
    ''' </summary>
    Private Shared Sub ApplyPressedBehavior(ByRef spec As DRAVOLIOVisualInteractionOverlaySpec, personality As InteractionPersonalityProfile)
        If Not spec.FillEnabled Then
            spec.FillBlendMode = SKBlendMode.SrcOver
            Return
        End If

        spec.FillBlendMode = SKBlendMode.Multiply
    End Sub

    ''' <summary>
    ''' Hover keeps the fill composited over the surface with plain SrcOver.
    ''' </summary>
    Private Shared Sub ApplyHoverBehavior(ByRef spec As DRAVOLIOVisualInteractionOverlaySpec, personality As InteractionPersonalityProfile)
        spec.FillBlendMode = SKBlendMode.SrcOver
    End Sub

    Private Shared Sub ApplySelectedBehavior(ByRef spec As DRAVOLIOVisualInteractionOverlaySpec, personality As InteractionPersonalityProfile)
        spec.FillBlendMode = SKBlendMode.SrcOver
    End Sub

    Private Shared Sub ApplyFocusedBehavior(ByRef spec As DRAVOLIOVisualInteractionOverlaySpec, personality As InteractionPersonalityProfile)
        spec.FillBlendMode = SKBlendMode.SrcOver
    End Sub

    ''' <summary>
    ''' Scales the color's alpha by strength and keeps its RGB. Strength must be finite and within 0
    ''' to 1, or the build throws.
    ''' </summary>
    Private Shared Function ApplyStrength(color As SKColor, strength As Single) As SKColor
        If Single.IsNaN(strength) OrElse Single.IsInfinity(strength) Then
            Throw New InvalidOperationException("Interaction strength must be finite.")
        End If

        If strength < 0 OrElse strength > 1 Then
            Throw New InvalidOperationException("Interaction strength must be between 0.0 and 1.0.")
        End If

        Dim baseAlpha As Integer = color.Alpha
        ' An alpha of zero is treated as fully opaque, so a theme color given without alpha still
        ' yields a visible tint.
        If baseAlpha <= 0 Then baseAlpha = 255
        ' For example, an alpha of 200 at strength 0.4 gives CInt(80.0) = 80. An alpha of 255 at
        ' strength 0.5 gives 127.5, which CInt rounds to the even 128.
        Dim adjustedAlpha As Integer = CInt(baseAlpha * strength)
        If adjustedAlpha < 0 Then adjustedAlpha = 0
        If adjustedAlpha > 255 Then adjustedAlpha = 255

        Return ColorMath.WithAlpha(color, CByte(adjustedAlpha))
    End Function

    ''' <summary>
    ''' Input fields use the TextBox kind's overlay, so they follow whatever family TextBox maps to.
    ''' </summary>
    Friend Shared Function BuildInputSpec(state As MelneZaState,
                                          theme As IMASAppTheme,
                                          Optional intent As DRAVOLIOVisualInteractionIntent = DRAVOLIOVisualInteractionIntent.Normal) _
                                          As DRAVOLIOVisualInteractionOverlaySpec
        Return BuildByKind(state, ControlKind.TextBox, theme, intent)
    End Function

End Class

End Namespace
