' Turns a component contract and a requested interaction state into an overlay spec for drawing
' that state with a theme. The two public Build overloads collect the contract and its allowed
' states, either from the contract itself or, for a descriptor, from the registry contract and
' MelneZaStateResolver. Both pass them to the private Build, which checks the contract, reduces
' the state to a single flag, tests that flag against the role registry and the allowed set, and
' hands it to the scenario builder. The Resolve helpers run the same consumability and support
' checks before looking up a profile by surface family.
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Architecture
    Friend NotInheritable Class MelneZaResolver
        Private Sub New()
        End Sub

        Friend Shared Function Build(contract As DRAVOLIOResolvedComponentContract,
                                     state As MelneZaState,
                                     theme As IMASAppTheme,
                                     Optional intent As DRAVOLIOVisualInteractionIntent = DRAVOLIOVisualInteractionIntent.Normal) _
        As DRAVOLIOVisualInteractionOverlaySpec
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            contract.AssertConsumable()
            ' Here the allowed states are the contract's own InteractionStates.
            Return Build(contract, contract.InteractionStates, state, theme, intent)
        End Function

        ''' <summary>
        ''' The contract comes from the registry, but the allowed states are rebuilt from the
        ''' descriptor by MelneZaStateResolver and not taken from the contract.
        ''' </summary>
        Friend Shared Function Build(descriptor As DRAVOLIOComponentDescriptor,
                                     state As MelneZaState,
                                     theme As IMASAppTheme,
                                     Optional intent As DRAVOLIOVisualInteractionIntent = DRAVOLIOVisualInteractionIntent.Normal) _
        As DRAVOLIOVisualInteractionOverlaySpec
            If descriptor Is Nothing Then Throw New ArgumentNullException(NameOf(descriptor))

            Dim contract = DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(descriptor)
            Dim allowedStates = MelneZaStateResolver.Resolve(descriptor)
            Return Build(contract, allowedStates, state, theme, intent)
        End Function

        Private Shared Function Build(contract As DRAVOLIOResolvedComponentContract,
                                      allowedStates As MelneZaStateSet,
                                      state As MelneZaState,
                                      theme As IMASAppTheme,
                                      intent As DRAVOLIOVisualInteractionIntent) _
        As DRAVOLIOVisualInteractionOverlaySpec
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' The theme is checked even when the state reduces to None and no theme is used.
            If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))

            contract.AssertConsumable()
            ' The role and surface-family pair is checked before the state is looked at, so an
            ' unsupported pair throws even for an empty state.
            EnsureSupported(contract)

            ' Combined flags reduce to one state, so the checks below and the scenario builder
            ' only ever see a single flag.
            Dim normalizedState = NormalizeState(state)

            ' A state that reduces to None returns an empty spec before the legality checks, so it
            ' can never throw for being disallowed.
            If normalizedState = MelneZaState.None Then
                Return EmptySpec()
            End If

            ' There are two separate gates. The registry decides whether the role may ever take
            ' this state, and the allowed set decides whether this component declared it.
            If Not MelneZaContractRegistry.AllowsState(contract.InteractionRole, normalizedState) Then Throw New InvalidOperationException("Interaction state is not legal for role. Role=" & contract.InteractionRole.ToString() & ", State=" & normalizedState.ToString())

            If Not allowedStates.Has(normalizedState) Then Throw New InvalidOperationException("Interaction state was requested but is not declared by the resolved contract: " & normalizedState.ToString())

            ' Only a state that passed both gates reaches the scenario builder, together with the
            ' checked contract, theme and intent.
            Return DRAVOLIOVisualInteractionScenarios.Build(contract, normalizedState, theme, intent)
        End Function

        Friend Shared Function ResolveProfile(contract As DRAVOLIOResolvedComponentContract) As InteractionPersonalityProfiles.InteractionProfile
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            EnsureSupported(contract)
            ' Profile, personality and geometry are all looked up by SurfaceFamily alone. The
            ' interaction role only affects the support check.
            Return InteractionPersonalityProfiles.ResolveProfile(contract.SurfaceFamily)
        End Function

        Friend Shared Function ResolvePersonality(contract As DRAVOLIOResolvedComponentContract) As InteractionPersonalityProfiles.InteractionPersonalityProfile
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            EnsureSupported(contract)
            Return InteractionPersonalityProfiles.Resolve(contract.SurfaceFamily)
        End Function

        Friend Shared Function ResolveGeometry(contract As DRAVOLIOResolvedComponentContract) As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryProfile
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            contract.AssertConsumable()
            EnsureSupported(contract)
            Return DRAVOLIOVisualInteractionGeometryProfiles.Resolve(contract.SurfaceFamily)
        End Function

        Private Shared Sub EnsureSupported(contract As DRAVOLIOResolvedComponentContract)
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            If Not MelneZaContractRegistry.IsSupported(contract.InteractionRole, contract.SurfaceFamily) Then _
                Throw New InvalidOperationException("Unsupported interaction contract. Role=" & contract.InteractionRole.ToString() & ", SurfaceFamily=" & contract.SurfaceFamily.ToString())
        End Sub

        ''' <summary>
        ''' The priority is Disabled, then Pressed, Selected, Focused and Hovered. For example,
        ''' Hovered Or Pressed Or Focused becomes Pressed. Flags outside these five, such as Visible
        ''' Or Enabled, become None.
        ''' </summary>
        Friend Shared Function NormalizeState(state As MelneZaState) As MelneZaState
            If Has(state, MelneZaState.Disabled) Then Return MelneZaState.Disabled
            If Has(state, MelneZaState.Pressed) Then Return MelneZaState.Pressed
            If Has(state, MelneZaState.Selected) Then Return MelneZaState.Selected
            If Has(state, MelneZaState.Focused) Then Return MelneZaState.Focused
            If Has(state, MelneZaState.Hovered) Then Return MelneZaState.Hovered

            Return MelneZaState.None
        End Function

        Private Shared Function Has(value As MelneZaState, state As MelneZaState) As Boolean
            ' The test is true only when every bit of the given state is set in value.
            Return (value And state) = state
        End Function

        Private Shared Function EmptySpec() As DRAVOLIOVisualInteractionOverlaySpec
            ' Fill and ring are both disabled and transparent, so drawing this spec shows nothing.
            Return New DRAVOLIOVisualInteractionOverlaySpec With {.FillEnabled = False, .RingEnabled = False, .Fill = SkiaSharp.SKColors.Transparent, .Ring = SkiaSharp.SKColors.Transparent, .FillBlendMode = SkiaSharp.SKBlendMode.SrcOver, .ExtraFillInsetPx = 0.0F, .ExtraRingInsetPx = 0.0F, .Shape = DRAVOLIOVisualInteractionOverlayShape.Closed, .State = MelneZaState.None}
        End Function
    End Class
End Namespace
