' Turns an interaction state into an InteractionOverlaySpec: fill and ring colors, a fill blend
' mode, a shape and extra insets for drawing a control's interaction overlay. The Build methods
' check that the theme has interaction colors. They then take the interaction, personality and
' geometry profiles either from a resolved component contract or from a surface family, given
' directly or mapped from a control kind, and pass everything to BuildFromProfile. That method
' starts from a transparent, switched-off spec and, for the given state, layers on theme colors
' scaled by profile strengths, then a blend mode, then geometry. The intent picks between the
' theme's Normal and Danger color sets.
Imports JalriRex.Architecture
Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.General
    ''' <summary>
    ''' Has only shared members; the private constructor keeps it from being instantiated.
    ''' </summary>
    Friend NotInheritable Class InteractionScenarios
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the overlay for a component whose contract is already resolved, so all profile
        ''' choices come from the contract through MelneZaResolver rather than from a family lookup.
        ''' </summary>
        Friend Shared Function Build(
        contract As DRAVOLIOResolvedComponentContract,
        state As MelneZaState,
        theme As IAppTheme,
        Optional intent As InteractionIntent = InteractionIntent.Normal
    ) As InteractionOverlaySpec

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            ' Runs before the theme checks, so an unusable contract is reported even when the
            ' theme is also invalid.
            contract.AssertConsumable()

            If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))
            ' Every build path reads theme.Interaction, so a theme without interaction colors is
            ' rejected here and never reaches ResolveThemeState.
            If theme.Interaction Is Nothing Then
                Throw New InvalidOperationException($"Theme '{theme.Id}' does not provide interaction colors.")
            End If

            Dim profile As InteractionPersonalityProfiles.InteractionProfile =
            MelneZaResolver.ResolveProfile(contract)

            Dim personality As InteractionPersonalityProfiles.InteractionPersonalityProfile =
            MelneZaResolver.ResolvePersonality(contract)

            Dim geometry As InteractionGeometryProfiles.InteractionGeometryProfile =
            MelneZaResolver.ResolveGeometry(contract)

            Return BuildFromProfile(
            MelneZaResolver.NormalizeState(state),
            profile,
            theme.Interaction,
            personality,
            geometry,
            intent)
        End Function


        ''' <summary>
        ''' Builds an interaction overlay spec from an arbitrary state using a representative control kind from the preserved family.
        ''' </summary>
        Friend Shared Function BuildByKind(
            state As MelneZaState,
            kind As CommonEnums.ControlKind,
            theme As IAppTheme,
            Optional intent As InteractionIntent = InteractionIntent.Normal
        ) As InteractionOverlaySpec

            If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))
            If theme.Interaction Is Nothing Then
                Throw New InvalidOperationException($"Theme '{theme.Id}' does not provide interaction colors.")
            End If

            ' The kind is used only to pick a family, so two kinds that map to the same family
            ' always produce identical specs.
            Dim family As CommonEnums.SurfaceFamily = CommonEnums.MapKindToFamily(kind)
            Return BuildByFamily(state, family, theme, intent)
        End Function

        ''' <summary>
        ''' Builds an interaction overlay spec from an arbitrary state using the preserved family profiles.
        ''' </summary>
        Friend Shared Function BuildByFamily(
            state As MelneZaState,
            family As CommonEnums.SurfaceFamily,
            theme As IAppTheme,
            Optional intent As InteractionIntent = InteractionIntent.Normal
        ) As InteractionOverlaySpec

            If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))
            If theme.Interaction Is Nothing Then
                Throw New InvalidOperationException($"Theme '{theme.Id}' does not provide interaction colors.")
            End If

            ' All three profiles depend on the family alone; no contract is involved, so no
            ' AssertConsumable check happens on this path.
            Dim profile As InteractionPersonalityProfiles.InteractionProfile =
            InteractionPersonalityProfiles.ResolveProfile(family)

            Dim personality As InteractionPersonalityProfiles.InteractionPersonalityProfile =
            InteractionPersonalityProfiles.Resolve(family)

            Dim geometry As InteractionGeometryProfiles.InteractionGeometryProfile =
            InteractionGeometryProfiles.Resolve(family)

            Return BuildFromProfile(
            MelneZaResolver.NormalizeState(state),
            profile,
            theme.Interaction,
            personality,
            geometry,
            intent)
        End Function

        ''' <summary>
        ''' Looks up geometry only, without building a spec; unlike the Build methods, it passes the
        ''' state through without NormalizeState.
        ''' </summary>
        Friend Shared Function ResolveGeometryStateByKind(
        kind As CommonEnums.ControlKind,
        state As MelneZaState
    ) As InteractionGeometryProfiles.InteractionGeometryStateProfile

            Return InteractionGeometryProfiles.ResolveState(kind, state)
        End Function

        Friend Shared Function ResolveGeometryStateByFamily(
        family As CommonEnums.SurfaceFamily,
        state As MelneZaState
    ) As InteractionGeometryProfiles.InteractionGeometryStateProfile

            Return InteractionGeometryProfiles.ResolveState(family, state)
        End Function


        Private Shared Function BuildFromProfile(
        state As MelneZaState,
        interactionProfile As InteractionPersonalityProfiles.InteractionProfile,
        themeInteraction As IInteractionTheme,
        personality As InteractionPersonalityProfiles.InteractionPersonalityProfile,
        geometry As InteractionGeometryProfiles.InteractionGeometryProfile,
        intent As InteractionIntent
    ) As InteractionOverlaySpec

            ' The Select below switches on the normalized value, so any value that normalization
            ' does not map to one of the six handled states ends in Case Else.
            Dim normalizedState As MelneZaState = MelneZaResolver.NormalizeState(state)

            ' The spec starts with both layers off, transparent colors, SrcOver, zero insets and a
            ' Closed shape; None returns it as is, and Disabled keeps the Closed shape and zero
            ' insets because it applies no geometry.
            Dim spec As InteractionOverlaySpec = Nothing
            spec.FillEnabled = False
            spec.RingEnabled = False
            spec.Fill = SkiaSharp.SKColors.Transparent
            spec.Ring = SkiaSharp.SKColors.Transparent
            spec.FillBlendMode = SkiaSharp.SKBlendMode.SrcOver
            spec.ExtraFillInsetPx = 0.0F
            spec.ExtraRingInsetPx = 0.0F
            spec.Shape = InteractionOverlayShape.Closed
            spec.State = normalizedState

            Select Case normalizedState

                Case MelneZaState.None
                    Return spec

                Case MelneZaState.Hovered
                    ' In each active state, ApplyState first sets the enable flags and colors, the
                    ' behavior step then picks the blend mode, and geometry comes last; the
                    ' pressed behavior reads FillEnabled, so it must run after ApplyState.
                    ApplyState(
                    spec,
                    interactionProfile.Hover,
                    ResolveThemeState(themeInteraction, normalizedState, intent))
                    ApplyHoverBehavior(
                    spec,
                    personality)
                    ApplyGeometryState(
                    spec,
                    InteractionGeometryProfiles.ResolveState(geometry, normalizedState))

                Case MelneZaState.Pressed
                    ApplyState(
                    spec,
                    interactionProfile.Pressed,
                    ResolveThemeState(themeInteraction, normalizedState, intent))
                    ApplyPressedBehavior(
                    spec,
                    personality)
                    ApplyGeometryState(
                    spec,
                    InteractionGeometryProfiles.ResolveState(geometry, normalizedState))

                Case MelneZaState.Selected
                    ApplyState(
                    spec,
                    interactionProfile.Selected,
                    ResolveThemeState(themeInteraction, normalizedState, intent))
                    ApplySelectedBehavior(
                    spec,
                    personality)
                    ApplyGeometryState(
                    spec,
                    InteractionGeometryProfiles.ResolveState(geometry, normalizedState))

                Case MelneZaState.Focused
                    ApplyState(
                    spec,
                    interactionProfile.Focused,
                    ResolveThemeState(themeInteraction, normalizedState, intent))
                    ApplyFocusedBehavior(
                    spec,
                    personality)
                    ApplyGeometryState(
                    spec,
                    InteractionGeometryProfiles.ResolveState(geometry, normalizedState))

                Case MelneZaState.Disabled
                    ' Disabled reads DisabledFill from the profile and the theme directly instead
                    ' of going through ResolveThemeState, so the intent has no effect here, and
                    ' the ring is always off.
                    spec.FillEnabled =
                    interactionProfile.DisabledFill.Enabled AndAlso
                    themeInteraction.DisabledFill.Enabled
                    spec.RingEnabled = False

                    If spec.FillEnabled Then
                        spec.Fill = ApplyStrength(
                        themeInteraction.DisabledFill.Color,
                        interactionProfile.DisabledFill.Strength)
                    Else
                        spec.Fill = SkiaSharp.SKColors.Transparent
                    End If

                    spec.Ring = SkiaSharp.SKColors.Transparent
                    spec.FillBlendMode = SkiaSharp.SKBlendMode.SrcOver

                ' Reached only by values outside the six handled states; the message includes the
                ' numeric value for diagnosis.
                Case Else
                    Throw New NotSupportedException($"Unsupported interaction state: {CInt(normalizedState)}")
            End Select

            Return spec
        End Function

        ''' <summary>
        ''' Maps a state and an intent to the matching set of theme colors, for example Danger plus
        ''' Pressed gives DangerPressed.
        ''' </summary>
        Private Shared Function ResolveThemeState(
        themeInteraction As IInteractionTheme,
        state As MelneZaState,
        intent As InteractionIntent
    ) As MelneZaThemeState

            If themeInteraction Is Nothing Then
                Throw New ArgumentNullException(NameOf(themeInteraction))
            End If

            Select Case intent
                Case InteractionIntent.Normal
                    Select Case state
                        Case MelneZaState.Hovered
                            Return themeInteraction.Hover
                        Case MelneZaState.Pressed
                            Return themeInteraction.Pressed
                        Case MelneZaState.Selected
                            Return themeInteraction.Selected
                        Case MelneZaState.Focused
                            Return themeInteraction.Focused
                        ' BuildFromProfile calls this only for the four active states, so the None
                        ' result serves as a fallback for anything else.
                        Case Else
                            Return MelneZaThemeState.None
                    End Select
                Case InteractionIntent.Danger
                    Select Case state
                        Case MelneZaState.Hovered
                            Return themeInteraction.DangerHover
                        Case MelneZaState.Pressed
                            Return themeInteraction.DangerPressed
                        Case MelneZaState.Selected
                            Return themeInteraction.DangerSelected
                        Case MelneZaState.Focused
                            Return themeInteraction.DangerFocused
                        Case Else
                            Return MelneZaThemeState.None
                    End Select
                ' An intent other than Normal or Danger throws only when the state is hovered,
                ' pressed, selected or focused, because None and Disabled never call this method.
                Case Else
                    Throw New NotSupportedException($"Unsupported interaction intent: {CInt(intent)}")
            End Select
        End Function

        Private Shared Sub ApplyState(
        ByRef spec As InteractionOverlaySpec,
        tuning As InteractionPersonalityProfiles.InteractionStateTuning,
        themed As MelneZaThemeState
    )

            ' A layer is drawn only when both the profile tuning and the theme enable it; the
            ' theme supplies the color and the tuning supplies the strength.
            spec.FillEnabled = tuning.Fill.Enabled AndAlso themed.Fill.Enabled
            spec.RingEnabled = tuning.Ring.Enabled AndAlso themed.Ring.Enabled

            If spec.FillEnabled Then
                ' A disabled layer is set back to transparent, so a color from an earlier step
                ' cannot leak through.
                spec.Fill = ApplyStrength(themed.Fill.Color, tuning.Fill.Strength)
            Else
                spec.Fill = SkiaSharp.SKColors.Transparent
            End If

            If spec.RingEnabled Then
                spec.Ring = ApplyStrength(themed.Ring.Color, tuning.Ring.Strength)
            Else
                spec.Ring = SkiaSharp.SKColors.Transparent
            End If
        End Sub

        Private Shared Sub ApplyGeometryState(
    ByRef spec As InteractionOverlaySpec,
    stateProfile As InteractionGeometryProfiles.InteractionGeometryStateProfile)
            spec.Shape = stateProfile.Shape
            ' Insets from the geometry profile are in units and are turned into pixels here, and
            ' non-positive or non-finite values become zero.
            spec.ExtraFillInsetPx = UnitsToPx(stateProfile.ExtraFillInsetUnits)
            spec.ExtraRingInsetPx = UnitsToPx(stateProfile.ExtraRingInsetUnits)
        End Sub

        ''' <summary>
        ''' Converts geometry units to pixels at half a pixel per unit, so 3 units become 1.5 px,
        ''' while 0, negative, NaN or infinite units become 0 px.
        ''' </summary>
        Private Shared Function UnitsToPx(units As Single) As Single
            Const SnapStepPx As Single = 0.5F

            If Single.IsNaN(SnapStepPx) OrElse
Single.IsInfinity(SnapStepPx) OrElse
SnapStepPx <= 0 Then
                Throw New InvalidOperationException("Tokens.SurfaceFx.SnapStepPx must be a valid positive value.")
            End If

            If Single.IsNaN(units) OrElse Single.IsInfinity(units) OrElse units <= 0 Then Return 0.0F
            Return units * SnapStepPx
        End Function

        Private Shared Sub ApplyPressedBehavior(
        ByRef spec As InteractionOverlaySpec,
        personality As InteractionPersonalityProfiles.InteractionPersonalityProfile
    )

            ' Multiply is used only when a pressed fill is actually drawn; with no fill, the mode
            ' stays SrcOver so the spec carries no blend change for an empty layer.
            If Not spec.FillEnabled Then
                spec.FillBlendMode = SkiaSharp.SKBlendMode.SrcOver
                Return
            End If

            spec.FillBlendMode = SkiaSharp.SKBlendMode.Multiply
        End Sub

        Private Shared Sub ApplyHoverBehavior(
ByRef spec As InteractionOverlaySpec,
personality As InteractionPersonalityProfiles.InteractionPersonalityProfile
)
            ' Hover, selected and focused all keep normal SrcOver blending, whatever the
            ' personality.
            spec.FillBlendMode = SkiaSharp.SKBlendMode.SrcOver
        End Sub

        Private Shared Sub ApplySelectedBehavior(
ByRef spec As InteractionOverlaySpec,
personality As InteractionPersonalityProfiles.InteractionPersonalityProfile
)
            spec.FillBlendMode = SkiaSharp.SKBlendMode.SrcOver
        End Sub

        Private Shared Sub ApplyFocusedBehavior(
ByRef spec As InteractionOverlaySpec,
personality As InteractionPersonalityProfiles.InteractionPersonalityProfile
)
            spec.FillBlendMode = SkiaSharp.SKBlendMode.SrcOver
        End Sub

        ''' <summary>
        ''' Scales a theme color's alpha by a profile strength, which must be finite and within 0 to
        ''' 1, or this method throws instead of clamping it.
        ''' </summary>
        Private Shared Function ApplyStrength(
        color As SkiaSharp.SKColor,
        strength As Single
    ) As SkiaSharp.SKColor

            If Single.IsNaN(strength) OrElse Single.IsInfinity(strength) Then
                Throw New InvalidOperationException("Interaction strength must be finite.")
            End If

            If strength < 0 OrElse strength > 1 Then
                Throw New InvalidOperationException("Interaction strength must be between 0.0 and 1.0.")
            End If

            Dim baseAlpha As Integer = CInt(color.Alpha)
            ' A theme color with zero alpha is treated as fully opaque, so the strength alone sets
            ' the opacity: strength 0.2 gives alpha 51.
            If baseAlpha <= 0 Then baseAlpha = 255

            ' CInt rounds half to even, so alpha 255 at strength 0.5 gives 127.5, which becomes
            ' 128, and alpha 100 at strength 0.25 gives 25.
            Dim alpha As Integer = CInt(baseAlpha * strength)
            ' Keeps the result within byte range before CByte, which would throw on a value
            ' outside 0 to 255.
            If alpha < 0 Then alpha = 0
            If alpha > 255 Then alpha = 255

            Return Values.ColorMath.WithAlpha(color, CByte(alpha))
        End Function

        ''' <summary>
        ''' Builds the overlay for text-input surfaces using the TextBox kind, so every input shares
        ''' the profile of whatever family TextBox maps to.
        ''' </summary>
        Friend Shared Function BuildInputSpec(
       state As MelneZaState,
       theme As IAppTheme,
       Optional intent As InteractionIntent = InteractionIntent.Normal
   ) As InteractionOverlaySpec
            Return BuildByKind(state, CommonEnums.ControlKind.TextBox, theme, intent)
        End Function
    End Class
End Namespace
