' Computes how strongly the fill and ring overlays are drawn for the hover, pressed, selected and
' focused states, plus one disabled fill, for each surface family and each control kind.
' ResolveProfile(family) takes a fixed per-family baseline from ProfileForFamily. It then
' multiplies every enabled layer by factors from the family's personality, which Resolve picks.
' ResolveProfile(kind) then overwrites chosen strengths for particular control kinds. Each result
' goes through ValidateProfile, which throws InvalidOperationException when an enabled layer falls
' outside 0 to 1 or a disabled layer has a nonzero strength. All methods are shared and no field
' is written, so calls need no particular order.
Namespace JalriRex.Values

    ''' <summary>
    ''' Small personality layer on top of the shared family interaction profiles.
    ''' </summary>
    Friend NotInheritable Class InteractionPersonalityProfiles

        ''' <summary>
        ''' Picks the hover fill and ring multipliers in HoverFillMultiplier and
        ''' HoverRingMultiplier. From weakest to strongest: Quiet (0.9 fill, 0.84 ring), NeutralSoft
        ''' (1.0, 0.98), AccentSoft (1.1, 1.1) and Crisp (1.18, 1.22).
        ''' </summary>
        Friend Enum HoverPersonality
            NeutralSoft
            AccentSoft
            Crisp
            ''' <summary>
            ''' Quiet has no case of its own in the hover multiplier functions, so it gets the Case
            ''' Else values there, as would any value outside this enum.
            ''' </summary>
            Quiet
        End Enum

        ''' <summary>
        ''' Every press multiplier is below 1: Flat 0.64/0.62, Tactile 0.84/0.8, Dense 0.96/0.92. A
        ''' pressed layer therefore grows only when StrengthMul exceeds the reciprocal. For a
        ''' Tactile fill that means StrengthMul above 1/0.84 ≈ 1.19, which needs a PressDepth above
        ''' about 0.65.
        ''' </summary>
        Friend Enum PressPersonality
            Flat
            Tactile
            Dense
        End Enum

        ''' <summary>
        ''' Every selected multiplier is above 1: Calm 1.04/1.06, Clear 1.18/1.2, and Assertive
        ''' 1.3/1.34 through Case Else. With StrengthMul at 0.84 or more, selected layers shrink
        ''' only for Calm with a low SelectionStrength.
        ''' </summary>
        Friend Enum SelectedPersonality
            Calm
            Clear
            Assertive
        End Enum

        ''' <summary>
        ''' Focus multipliers are Subtle 0.82/0.88, Sharp 0.96/1.04 and Accessible 1.08/1.2.
        ''' Accessible has no case of its own and comes through Case Else.
        ''' </summary>
        Friend Enum FocusPersonality
            Subtle
            Sharp
            Accessible
        End Enum

        ''' <summary>
        ''' One overlay layer. ValidateLayer keeps this rule: an enabled layer has a finite strength
        ''' from 0.0 to 1.0 inclusive, and a disabled layer has exactly 0.0. Clearing Enabled
        ''' without zeroing Strength makes the next validation throw.
        ''' </summary>
        Friend Structure InteractionLayerTuning
            Public Enabled As Boolean
            Public Strength As Single
        End Structure

        ''' <summary>
        ''' A state's fill and ring are scaled separately, each by its own personality multiplier,
        ''' and a layer that is off is left untouched.
        ''' </summary>
        Friend Structure InteractionStateTuning
            Public Fill As InteractionLayerTuning
            Public Ring As InteractionLayerTuning
        End Structure

        ''' <summary>
        ''' The finished result given to callers: four two-layer states and a single DisabledFill
        ''' layer with no ring. It is a Structure, so each resolve hands back an independent copy.
        ''' </summary>
        Friend Structure InteractionProfile
            Public Hover As InteractionStateTuning
            Public Pressed As InteractionStateTuning
            Public Selected As InteractionStateTuning
            Public Focused As InteractionStateTuning
            ''' <summary>
            ''' The only layer whose Enabled flag the personality can change, through ApplyDisabled;
            ''' the four states keep the Enabled flags set by the baseline or by a kind override.
            ''' </summary>
            Public DisabledFill As InteractionLayerTuning
        End Structure

        ''' <summary>
        ''' Shaping inputs for one family. Each enum field picks a fill/ring multiplier pair for its
        ''' state. The matching Single field (HoverStrength, PressDepth, SelectionStrength,
        ''' FocusClarity) passes through StrengthMul, and the two factors are multiplied.
        ''' </summary>
        Friend Structure InteractionPersonalityProfile
            Public Hover As HoverPersonality
            Public Pressed As PressPersonality
            Public Selected As SelectedPersonality
            Public Focused As FocusPersonality
            Public HoverStrength As Single
            Public PressDepth As Single
            Public SelectionStrength As Single
            Public FocusClarity As Single
            ''' <summary>
            ''' When False, ApplyDisabled turns DisabledFill off and zeroes it, whatever the
            ''' baseline held.
            ''' </summary>
            Public DisabledFillEnabled As Boolean
            ''' <summary>
            ''' Only read while DisabledFillEnabled is True. It is clamped to 0..1 and mapped to a
            ''' factor of 0.74 + value × 0.44, giving 0.74 to 1.18.
            ''' </summary>
            Public DisabledStrength As Single
        End Structure

        ''' <summary>
        ''' The private constructor blocks instantiation, so the type is reached only through its
        ''' shared members.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Constants"

        ''' <summary>
        ''' Besides being the disabled-fill baseline set by ApplyDisabledDefaults, 0.14 is used as a
        ''' plain strength in several baselines and kind overrides, such as the Card pressed fill
        ''' and the Menu selected fill. Changing it moves those states as well.
        ''' </summary>
        Private Const DefaultDisabledFillStrength As Single = 0.14F

#End Region

#Region "Personality Profile Resolve"

        ''' <summary>
        ''' Resolves the runtime personality profile for a render family.
        ''' </summary>
        ''' <param name="fam">The resolved render family to query.</param>
        ''' <returns>The matching personality profile.</returns>
        Friend Shared Function Resolve(ByVal fam As CommonEnums.SurfaceFamily) As InteractionPersonalityProfile
            ' Fields start from BuildDefault, so a family missing from this Select keeps the
            ' default personality. ResolveProfile would still throw for such a family, because
            ' ProfileForFamily has no baseline for it.
            Dim profile = BuildDefault()

            ' Every case except Tooltip sets the eight state fields and leaves the disabled pair
            ' at the defaults (on, 0.54). The disabled fill for those families is scaled by 0.74 +
            ' 0.54 × 0.44 = 0.9776.
            Select Case fam

                Case CommonEnums.SurfaceFamily.Input
                    ' Input hover example: the baseline is fill 0.22 and ring 0.46. NeutralSoft
                    ' gives 1.0/0.98 and StrengthMul(0.66) is 1.1964. The fill becomes 0.22 ×
                    ' 1.1964 ≈ 0.263 and the ring 0.46 × 0.98 × 1.1964 ≈ 0.539.
                    profile.Hover = HoverPersonality.NeutralSoft
                    profile.Pressed = PressPersonality.Tactile
                    profile.Selected = SelectedPersonality.Clear
                    profile.Focused = FocusPersonality.Accessible
                    profile.HoverStrength = 0.66F
                    profile.PressDepth = 0.46F
                    profile.SelectionStrength = 0.8F
                    ' Input focus example: Accessible's ring multiplier is 1.2 and
                    ' StrengthMul(0.94) is 1.3476. The ring works out to 0.86 × 1.2 × 1.3476 ≈
                    ' 1.39, which ScaleStrength clamps to 1.0. The fill gives 0.1 × 1.08 × 1.3476
                    ' ≈ 0.146.
                    profile.FocusClarity = 0.94F

                ' The ComboBox kind later overwrites every state strength with fixed values, so
                ' these settings only reach kinds that map to this family without their own
                ' override.
                Case CommonEnums.SurfaceFamily.ComboBox
                    profile.Hover = HoverPersonality.AccentSoft
                    profile.Pressed = PressPersonality.Tactile
                    profile.Selected = SelectedPersonality.Clear
                    profile.Focused = FocusPersonality.Sharp
                    profile.HoverStrength = 0.7F
                    profile.PressDepth = 0.48F
                    profile.SelectionStrength = 0.82F
                    profile.FocusClarity = 0.86F

                ' Card-group pressed example: the baseline is fill 0.14 and ring 0.24, Flat gives
                ' 0.64/0.62, and StrengthMul(0.3) is 1.002. The fill becomes about 0.090 and the
                ' ring about 0.149.
                Case CommonEnums.SurfaceFamily.Card,
                     CommonEnums.SurfaceFamily.TopBar,
                     CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.PreviewCard,
                     CommonEnums.SurfaceFamily.PreviewCardViewport,
                     CommonEnums.SurfaceFamily.PreviewCardToolbar,
                     CommonEnums.SurfaceFamily.PreviewCardToolbarButton
                    profile.Hover = HoverPersonality.NeutralSoft
                    profile.Pressed = PressPersonality.Flat
                    profile.Selected = SelectedPersonality.Clear
                    profile.Focused = FocusPersonality.Subtle
                    profile.HoverStrength = 0.54F
                    profile.PressDepth = 0.3F
                    profile.SelectionStrength = 0.7F
                    profile.FocusClarity = 0.66F

                ' Same as the Fenster group below except for FocusClarity (0.72 against 0.76).
                ' ProfileForFamily puts both groups in one baseline case, so they differ only in
                ' focus after shaping.
                Case CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.Row
                    profile.Hover = HoverPersonality.AccentSoft
                    profile.Pressed = PressPersonality.Tactile
                    profile.Selected = SelectedPersonality.Assertive
                    profile.Focused = FocusPersonality.Sharp
                    ' The hover baseline for this family is 1.0 on both layers, so lowering
                    ' HoverStrength changes nothing until 1.1 × StrengthMul drops below 1. That
                    ' happens only for HoverStrength under about 0.13.
                    profile.HoverStrength = 0.76F
                    profile.PressDepth = 0.52F
                    profile.SelectionStrength = 0.9F
                    profile.FocusClarity = 0.72F

                Case CommonEnums.SurfaceFamily.Fenster,
                     CommonEnums.SurfaceFamily.DropDown,
                     CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.ListBox,
                     CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu
                    profile.Hover = HoverPersonality.AccentSoft
                    profile.Pressed = PressPersonality.Tactile
                    profile.Selected = SelectedPersonality.Assertive
                    profile.Focused = FocusPersonality.Sharp
                    profile.HoverStrength = 0.76F
                    profile.PressDepth = 0.52F
                    profile.SelectionStrength = 0.9F
                    profile.FocusClarity = 0.76F

                ' ButtonDravolio pressed example: the baseline is 0.2/0.34, Dense gives 0.96/0.92,
                ' and StrengthMul(0.56) is 1.1424. The fill becomes about 0.219 and the ring about
                ' 0.357, but the ButtonDravolio kind override later replaces both with 0.09.
                Case CommonEnums.SurfaceFamily.ButtonDravolio
                    profile.Hover = HoverPersonality.Crisp
                    profile.Pressed = PressPersonality.Dense
                    profile.Selected = SelectedPersonality.Clear
                    profile.Focused = FocusPersonality.Sharp
                    profile.HoverStrength = 0.84F
                    profile.PressDepth = 0.56F
                    profile.SelectionStrength = 0.82F
                    profile.FocusClarity = 0.78F

                ' ButtonTal hover example: the baseline is 0.42/0.18 and AccentSoft gives 1.1.
                ' StrengthMul(0.62) is 1.1748, so the fill becomes about 0.543 and the ring about
                ' 0.233.
                Case CommonEnums.SurfaceFamily.ButtonTal
                    profile.Hover = HoverPersonality.AccentSoft
                    profile.Pressed = PressPersonality.Flat
                    profile.Selected = SelectedPersonality.Calm
                    profile.Focused = FocusPersonality.Subtle
                    profile.HoverStrength = 0.62F
                    profile.PressDepth = 0.28F
                    profile.SelectionStrength = 0.64F
                    profile.FocusClarity = 0.56F

                ' A Tactile press with PressDepth 0.5 gives StrengthMul 1.11, so the pressed fill
                ' comes to 0.2 × 0.84 × 1.11 ≈ 0.186.
                Case CommonEnums.SurfaceFamily.SegmentedControl
                    profile.Hover = HoverPersonality.AccentSoft
                    profile.Pressed = PressPersonality.Tactile
                    profile.Selected = SelectedPersonality.Assertive
                    profile.Focused = FocusPersonality.Sharp
                    profile.HoverStrength = 0.8F
                    profile.PressDepth = 0.5F
                    profile.SelectionStrength = 0.88F
                    profile.FocusClarity = 0.74F

                ' Crisp hover on a 1.0 baseline with HoverStrength 0.88 gives 1.0 × 1.18 × 1.3152,
                ' so both hover layers clamp to 1.0.
                Case CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.TileBox
                    profile.Hover = HoverPersonality.Crisp
                    profile.Pressed = PressPersonality.Dense
                    profile.Selected = SelectedPersonality.Assertive
                    profile.Focused = FocusPersonality.Sharp
                    profile.HoverStrength = 0.88F
                    profile.PressDepth = 0.54F
                    profile.SelectionStrength = 0.88F
                    profile.FocusClarity = 0.72F

                ' Chip pressed example: the baseline is 0.2/0.34, Flat gives 0.64/0.62, and
                ' StrengthMul(0.26) is 0.9804. The fill becomes about 0.125 and the ring about
                ' 0.207.
                Case CommonEnums.SurfaceFamily.Chip
                    profile.Hover = HoverPersonality.Crisp
                    profile.Pressed = PressPersonality.Flat
                    profile.Selected = SelectedPersonality.Assertive
                    profile.Focused = FocusPersonality.Sharp
                    profile.HoverStrength = 0.78F
                    profile.PressDepth = 0.26F
                    profile.SelectionStrength = 0.9F
                    profile.FocusClarity = 0.7F

                ' CheckBox and RadioButton differ only in SelectionStrength (0.8 against 0.82) and
                ' FocusClarity (0.82 against 0.84). Their kind overrides later set the raw
                ' baseline numbers back.
                Case CommonEnums.SurfaceFamily.CheckBox
                    profile.Hover = HoverPersonality.AccentSoft
                    profile.Pressed = PressPersonality.Tactile
                    profile.Selected = SelectedPersonality.Assertive
                    profile.Focused = FocusPersonality.Accessible
                    profile.HoverStrength = 0.6F
                    profile.PressDepth = 0.42F
                    profile.SelectionStrength = 0.8F
                    profile.FocusClarity = 0.82F

                Case CommonEnums.SurfaceFamily.RadioButton
                    profile.Hover = HoverPersonality.AccentSoft
                    profile.Pressed = PressPersonality.Tactile
                    profile.Selected = SelectedPersonality.Assertive
                    profile.Focused = FocusPersonality.Accessible
                    profile.HoverStrength = 0.6F
                    profile.PressDepth = 0.42F
                    profile.SelectionStrength = 0.82F
                    profile.FocusClarity = 0.84F

                ' The ToggleSwitch kind override likewise writes the ToggleSwitch baseline
                ' literals back, so this shaping reaches only other kinds that map to this family.
                Case CommonEnums.SurfaceFamily.ToggleSwitch
                    profile.Hover = HoverPersonality.AccentSoft
                    profile.Pressed = PressPersonality.Tactile
                    profile.Selected = SelectedPersonality.Clear
                    profile.Focused = FocusPersonality.Accessible
                    profile.HoverStrength = 0.58F
                    profile.PressDepth = 0.42F
                    profile.SelectionStrength = 0.72F
                    profile.FocusClarity = 0.82F

                ' The ScrollBar baseline is fill-only, so the ring multipliers are skipped. The
                ' hover fill becomes 0.2 × 0.9 × StrengthMul(0.48) = 0.2 × 0.9 × 1.0992 ≈ 0.198.
                Case CommonEnums.SurfaceFamily.ScrollBar
                    profile.Hover = HoverPersonality.Quiet
                    profile.Pressed = PressPersonality.Tactile
                    profile.Selected = SelectedPersonality.Clear
                    profile.Focused = FocusPersonality.Subtle
                    profile.HoverStrength = 0.48F
                    profile.PressDepth = 0.36F
                    profile.SelectionStrength = 0.6F
                    profile.FocusClarity = 0.4F

                Case CommonEnums.SurfaceFamily.TabStrip
                    profile.Hover = HoverPersonality.NeutralSoft
                    profile.Pressed = PressPersonality.Flat
                    profile.Selected = SelectedPersonality.Clear
                    profile.Focused = FocusPersonality.Subtle
                    profile.HoverStrength = 0.42F
                    profile.PressDepth = 0.22F
                    profile.SelectionStrength = 0.52F
                    profile.FocusClarity = 0.42F

                Case CommonEnums.SurfaceFamily.TabItem
                    profile.Hover = HoverPersonality.Crisp
                    profile.Pressed = PressPersonality.Flat
                    profile.Selected = SelectedPersonality.Assertive
                    profile.Focused = FocusPersonality.Sharp
                    profile.HoverStrength = 0.72F
                    profile.PressDepth = 0.24F
                    profile.SelectionStrength = 0.86F
                    profile.FocusClarity = 0.68F

                ' ProgressBar hover example: 0.12 × 0.9 × StrengthMul(0.34) = 0.12 × 0.9 × 1.0236
                ' ≈ 0.111. Focus is the only ProgressBar state with a ring, so FocusRingMultiplier
                ' matters only there.
                Case CommonEnums.SurfaceFamily.ProgressBar
                    profile.Hover = HoverPersonality.Quiet
                    profile.Pressed = PressPersonality.Flat
                    profile.Selected = SelectedPersonality.Calm
                    profile.Focused = FocusPersonality.Subtle
                    profile.HoverStrength = 0.34F
                    profile.PressDepth = 0.2F
                    profile.SelectionStrength = 0.42F
                    profile.FocusClarity = 0.36F

                ' Toast hover example: 0.14 × 1.1 × StrengthMul(0.58) = 0.14 × 1.1 × 1.1532 ≈
                ' 0.178.
                Case CommonEnums.SurfaceFamily.Toast
                    profile.Hover = HoverPersonality.AccentSoft
                    profile.Pressed = PressPersonality.Tactile
                    profile.Selected = SelectedPersonality.Clear
                    profile.Focused = FocusPersonality.Sharp
                    profile.HoverStrength = 0.58F
                    profile.PressDepth = 0.34F
                    profile.SelectionStrength = 0.62F
                    profile.FocusClarity = 0.62F

                Case CommonEnums.SurfaceFamily.PanelShell
                    profile.Hover = HoverPersonality.AccentSoft
                    profile.Pressed = PressPersonality.Tactile
                    profile.Selected = SelectedPersonality.Clear
                    profile.Focused = FocusPersonality.Sharp
                    profile.HoverStrength = 0.62F
                    profile.PressDepth = 0.44F
                    profile.SelectionStrength = 0.74F
                    profile.FocusClarity = 0.72F

                ' A single personality covers the GroupBox and all color-picker families, matching
                ' their shared baseline case in ProfileForFamily.
                Case CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.ColorPicker,
                     CommonEnums.SurfaceFamily.ColorPickerPreview,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerMarker,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    profile.Hover = HoverPersonality.NeutralSoft
                    profile.Pressed = PressPersonality.Flat
                    profile.Selected = SelectedPersonality.Clear
                    profile.Focused = FocusPersonality.Subtle
                    profile.HoverStrength = 0.52F
                    profile.PressDepth = 0.28F
                    profile.SelectionStrength = 0.64F
                    profile.FocusClarity = 0.58F

                Case CommonEnums.SurfaceFamily.Tooltip
                    profile.Hover = HoverPersonality.Quiet
                    profile.Pressed = PressPersonality.Flat
                    profile.Selected = SelectedPersonality.Calm
                    profile.Focused = FocusPersonality.Subtle
                    ' ProfileForFamily turns every Tooltip state layer off, so the Apply methods
                    ' skip them. These zeros only make StrengthMul yield its floor of 0.84, which
                    ' is never used.
                    profile.HoverStrength = 0.0F
                    profile.PressDepth = 0.0F
                    profile.SelectionStrength = 0.0F
                    profile.FocusClarity = 0.0F
                    ' Tooltip is non-interactive; it should never render a disabled veil.
                    profile.DisabledFillEnabled = False
                    ' DisabledStrength is ignored once DisabledFillEnabled is False, because
                    ' ApplyDisabled then writes 0.0 straight into the layer.
                    profile.DisabledStrength = 0.0F
            End Select

            ' A Structure is returned by value, so callers may change their copy without affecting
            ' later resolves.
            Return profile
        End Function

        ''' <summary>
        ''' Resolves the runtime personality profile for a logical control kind.
        ''' </summary>
        ''' <param name="kind">The logical control kind to query.</param>
        ''' <returns>The matching personality profile.</returns>
        Friend Shared Function Resolve(ByVal kind As CommonEnums.ControlKind) As InteractionPersonalityProfile
            ' The personality depends only on the family, so every kind that MapKindToFamily sends
            ' to the same family gets the same personality.
            Return Resolve(CommonEnums.MapKindToFamily(kind))
        End Function

#End Region

#Region "Shared Interaction Profile"

        ''' <summary>
        ''' Resolves the shared interaction profile for a render family.
        ''' </summary>
        ''' <param name="fam">The resolved render family to query.</param>
        ''' <returns>The matching shared interaction profile.</returns>
        Friend Shared Function ResolveProfile(ByVal fam As CommonEnums.SurfaceFamily) As InteractionProfile
            ' The personality is resolved first and cannot fail. ProfileForFamily may then throw
            ' NotSupportedException for a family with no baseline, before any shaping runs.
            Dim profile = Resolve(fam)
            Dim sharedProfile = ProfileForFamily(fam)

            ' Apply personality adjustments onto the shared base profile.
            ApplyHover(sharedProfile, profile)
            ' Each Apply call touches only its own state, so their order among themselves does not
            ' change the result. ApplyDisabled is the only one that rewrites an Enabled flag.
            ApplyPressed(sharedProfile, profile)
            ApplySelected(sharedProfile, profile)
            ApplyFocused(sharedProfile, profile)
            ApplyDisabled(sharedProfile, profile)

            ' ScaleStrength keeps every shaped enabled layer inside 0 to 1, and disabled layers
            ' are skipped or zeroed. The label carries the family name, so a failure message
            ' points at the family being resolved.
            ValidateProfile(sharedProfile, $"ResolveProfile/family={fam}")
            Return sharedProfile
        End Function

        ''' <summary>
        ''' Resolves the shared interaction profile for a logical control kind.
        ''' </summary>
        ''' <param name="kind">The logical control kind to query.</param>
        ''' <returns>The matching shared interaction profile.</returns>
        Friend Shared Function ResolveProfile(ByVal kind As CommonEnums.ControlKind) As InteractionProfile
            ' The family profile comes back fully shaped and validated before any kind-specific
            ' value is applied.
            Dim fam = CommonEnums.MapKindToFamily(kind)
            Dim profile = ResolveProfile(fam)

            ' Overrides replace the shaped strengths outright and are not scaled by the
            ' personality again. A kind or state with no override keeps the family-shaped value.
            ApplyKindOverrides(kind, profile)

            ' A second validation is needed because the overrides write Strength without looking
            ' at Enabled. A nonzero value on a disabled layer, or a value outside 0 to 1, throws
            ' here with the kind in the label.
            ValidateProfile(profile, $"ResolveProfile/kind={kind}")
            Return profile
        End Function

        ''' <summary>
        ''' Defines the neutral shared interaction baseline for each render family.
        ''' </summary>
        ''' <param name="fam">The resolved render family to query.</param>
        ''' <returns>The family baseline before personality and kind overrides are applied.</returns>
        Private Shared Function ProfileForFamily(ByVal fam As CommonEnums.SurfaceFamily) As InteractionProfile
            ' Starting from BuildEmptyProfile leaves every state off unless a case below sets it,
            ' so a missed assignment still yields a valid profile.
            Dim profile = BuildEmptyProfile()

            ' Every case except Tooltip ends with ApplyDisabledDefaults, so DisabledFill starts
            ' enabled at 0.14 before ApplyDisabled scales it.
            Select Case fam
                Case CommonEnums.SurfaceFamily.Input
                    profile.Hover = CreateFillAndRingState(0.22F, 0.46F)
                    profile.Pressed = CreateFillAndRingState(0.2F, 0.36F)
                    profile.Selected = CreateFillAndRingState(0.28F, 0.62F)
                    profile.Focused = CreateFillAndRingState(0.1F, 0.86F)
                    ApplyDisabledDefaults(profile)

                Case CommonEnums.SurfaceFamily.ComboBox
                    profile.Hover = CreateFillAndRingState(0.22F, 0.46F)
                    profile.Pressed = CreateFillAndRingState(0.2F, 0.36F)
                    profile.Selected = CreateFillAndRingState(0.29F, 0.62F)
                    profile.Focused = CreateFillAndRingState(0.1F, 0.84F)
                    ApplyDisabledDefaults(profile)

                Case CommonEnums.SurfaceFamily.Card,
                     CommonEnums.SurfaceFamily.TopBar,
                     CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.PreviewCard,
                     CommonEnums.SurfaceFamily.PreviewCardViewport,
                     CommonEnums.SurfaceFamily.PreviewCardToolbar,
                     CommonEnums.SurfaceFamily.PreviewCardToolbarButton
                    profile.Hover = CreateFillAndRingState(0.2F, 0.36F)
                    ' The 0.14 here is the shared constant used as an ordinary pressed-fill
                    ' strength.
                    profile.Pressed = CreateFillAndRingState(DefaultDisabledFillStrength, 0.24F)
                    profile.Selected = CreateFillAndRingState(0.26F, 0.52F)
                    profile.Focused = CreateFillAndRingState(0.08F, 0.58F)
                    ApplyDisabledDefaults(profile)

                ' This baseline group is wider than the personality groups in Resolve.
                ' ListSurface, Fenster, Chip, ButtonDravolio, SegmentedControl and Tile share
                ' these numbers but get different multipliers, so they diverge only after shaping.
                Case CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.Row,
                     CommonEnums.SurfaceFamily.Fenster,
                     CommonEnums.SurfaceFamily.DropDown,
                     CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.ListBox,
                     CommonEnums.SurfaceFamily.Chip,
                     CommonEnums.SurfaceFamily.ButtonDravolio,
                     CommonEnums.SurfaceFamily.SegmentedControl,
                     CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu,
                     CommonEnums.SurfaceFamily.TileBox
                    ' With the hover personalities Resolve gives every family in this case, both
                    ' hover layers clamp to 1.0. For example, AccentSoft at HoverStrength 0.76
                    ' gives 1.0 × 1.1 × 1.2504 ≈ 1.375, which becomes 1.0.
                    profile.Hover = CreateFillAndRingState(1.0F, 1.0F)
                    profile.Pressed = CreateFillAndRingState(0.2F, 0.34F)
                    profile.Selected = CreateFillAndRingState(0.32F, 0.66F)
                    profile.Focused = CreateFillAndRingState(0.11F, 0.66F)
                    ApplyDisabledDefaults(profile)

                ' ButtonTal's hover fill (0.42) is well above its ring (0.18), and the pressed
                ' ring reuses the 0.14 constant as a plain strength.
                Case CommonEnums.SurfaceFamily.ButtonTal
                    profile.Hover = CreateFillAndRingState(0.42F, 0.18F)
                    profile.Pressed = CreateFillAndRingState(0.12F, DefaultDisabledFillStrength)
                    profile.Selected = CreateFillAndRingState(0.18F, 0.2F)
                    profile.Focused = CreateFillAndRingState(0.06F, 0.18F)
                    ApplyDisabledDefaults(profile)

                Case CommonEnums.SurfaceFamily.CheckBox
                    profile.Hover = CreateFillAndRingState(0.18F, 0.36F)
                    profile.Pressed = CreateFillAndRingState(DefaultDisabledFillStrength, 0.3F)
                    profile.Selected = CreateFillAndRingState(0.26F, 0.5F)
                    profile.Focused = CreateFillAndRingState(0.08F, 0.6F)
                    ApplyDisabledDefaults(profile)

                Case CommonEnums.SurfaceFamily.RadioButton
                    profile.Hover = CreateFillAndRingState(0.18F, 0.36F)
                    profile.Pressed = CreateFillAndRingState(DefaultDisabledFillStrength, 0.3F)
                    profile.Selected = CreateFillAndRingState(0.26F, 0.52F)
                    profile.Focused = CreateFillAndRingState(0.08F, 0.62F)
                    ApplyDisabledDefaults(profile)

                Case CommonEnums.SurfaceFamily.ToggleSwitch
                    profile.Hover = CreateFillAndRingState(0.18F, 0.18F)
                    profile.Pressed = CreateFillAndRingState(0.22F, 0.18F)
                    profile.Selected = CreateFillAndRingState(0.24F, 0.18F)
                    profile.Focused = CreateFillAndRingState(0.08F, 0.22F)
                    ApplyDisabledDefaults(profile)

                ' The rings stay disabled at 0.0 for all four ScrollBar states. The ScrollBar kind
                ' override replaces whole states with CreateState so that it can switch the rings
                ' on.
                Case CommonEnums.SurfaceFamily.ScrollBar
                    profile.Hover = CreateFillOnlyState(0.2F)
                    profile.Pressed = CreateFillOnlyState(0.18F)
                    profile.Selected = CreateFillOnlyState(0.26F)
                    profile.Focused = CreateFillOnlyState(0.18F)
                    ApplyDisabledDefaults(profile)

                Case CommonEnums.SurfaceFamily.TabStrip
                    profile.Hover = CreateFillAndRingState(0.12F, 0.2F)
                    profile.Pressed = CreateFillAndRingState(0.08F, DefaultDisabledFillStrength)
                    profile.Selected = CreateFillAndRingState(0.16F, 0.26F)
                    profile.Focused = CreateFillAndRingState(0.06F, 0.22F)
                    ApplyDisabledDefaults(profile)

                Case CommonEnums.SurfaceFamily.TabItem
                    profile.Hover = CreateFillAndRingState(0.16F, 0.22F)
                    profile.Pressed = CreateFillAndRingState(0.12F, DefaultDisabledFillStrength)
                    profile.Selected = CreateFillAndRingState(0.22F, 0.2F)
                    profile.Focused = CreateFillAndRingState(0.08F, 0.22F)
                    ApplyDisabledDefaults(profile)

                Case CommonEnums.SurfaceFamily.ProgressBar
                    profile.Hover = CreateFillOnlyState(0.12F)
                    profile.Pressed = CreateFillOnlyState(0.1F)
                    profile.Selected = CreateFillOnlyState(0.16F)
                    ' Focus is the one ProgressBar state given a ring, at 0.18.
                    profile.Focused = CreateFillAndRingState(0.04F, 0.18F)
                    ApplyDisabledDefaults(profile)

                Case CommonEnums.SurfaceFamily.Toast
                    profile.Hover = CreateFillAndRingState(DefaultDisabledFillStrength, 0.28F)
                    profile.Pressed = CreateFillAndRingState(0.12F, 0.22F)
                    profile.Selected = CreateFillAndRingState(0.18F, 0.34F)
                    profile.Focused = CreateFillAndRingState(0.06F, 0.42F)
                    ApplyDisabledDefaults(profile)

                Case CommonEnums.SurfaceFamily.PanelShell
                    profile.Hover = CreateFillAndRingState(0.18F, 0.36F)
                    profile.Pressed = CreateFillAndRingState(DefaultDisabledFillStrength, 0.28F)
                    profile.Selected = CreateFillAndRingState(0.24F, 0.48F)
                    profile.Focused = CreateFillAndRingState(0.08F, 0.56F)
                    ApplyDisabledDefaults(profile)

                Case CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.ColorPicker,
                     CommonEnums.SurfaceFamily.ColorPickerPreview,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerMarker,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    profile.Hover = CreateFillAndRingState(0.16F, 0.24F)
                    profile.Pressed = CreateFillAndRingState(0.12F, 0.18F)
                    profile.Selected = CreateFillAndRingState(0.2F, 0.3F)
                    profile.Focused = CreateFillAndRingState(0.06F, 0.32F)
                    ApplyDisabledDefaults(profile)

                ' Every Tooltip layer is off, and ApplyDisabledDefaults is not called, so
                ' DisabledFill also stays off at 0.0.
                Case CommonEnums.SurfaceFamily.Tooltip
                    profile.Hover = CreateOffState()
                    profile.Pressed = CreateOffState()
                    profile.Selected = CreateOffState()
                    profile.Focused = CreateOffState()
                    profile.DisabledFill = LayerOff()

                ' Any family without a case, Tooltip included only when listed, ends here. The
                ' exception propagates out of ResolveProfile unchanged.
                Case Else
                    Throw New NotSupportedException($"No interaction profile baseline defined for family: {fam}")
            End Select

            ' Validating the raw baseline catches a bad literal before any shaping and labels it
            ' with "ProfileForFamily" and the family.
            ValidateProfile(profile, $"ProfileForFamily/{fam}")
            Return profile
        End Function

        ''' <summary>
        ''' Applies kind-specific interaction overrides on top of the shared family profile.
        ''' </summary>
        ''' <param name="kind">The logical control kind to query.</param>
        ''' <param name="p">The target interaction profile to adjust.</param>
        Private Shared Sub ApplyKindOverrides(ByVal kind As CommonEnums.ControlKind, ByRef p As InteractionProfile)
            ' Only Strength is written here; each layer keeps the Enabled flag it already had,
            ' except in the ScrollBar case, which builds new states. States a case leaves out keep
            ' their family-shaped values, such as Focused for DropDown, Menu, Tile and
            ' SegmentedControl.
            Select Case kind

                ' These three kinds override all eight state strengths, so none of the family
                ' personality shaping survives for them.
                Case CommonEnums.ControlKind.TextBox,
                     CommonEnums.ControlKind.PasswordBox,
                     CommonEnums.ControlKind.NumericInput
                    p.Hover.Fill.Strength = 0.2F
                    p.Hover.Ring.Strength = 0.38F
                    p.Pressed.Fill.Strength = 0.22F
                    p.Pressed.Ring.Strength = 0.4F
                    p.Selected.Fill.Strength = 0.22F
                    p.Selected.Ring.Strength = 0.4F
                    p.Focused.Fill.Strength = 0.22F
                    p.Focused.Ring.Strength = 0.4F

                Case CommonEnums.ControlKind.SearchBox
                    p.Hover.Fill.Strength = 0.2F
                    p.Hover.Ring.Strength = 0.34F
                    p.Pressed.Fill.Strength = 0.22F
                    p.Pressed.Ring.Strength = 0.36F
                    p.Selected.Fill.Strength = 0.22F
                    p.Selected.Ring.Strength = 0.36F
                    p.Focused.Fill.Strength = 0.22F
                    p.Focused.Ring.Strength = 0.36F

                ' The ComboBox kind replaces, for example, the shaped ComboBox hover fill of 0.22
                ' × 1.1 × StrengthMul(0.7) = 0.22 × 1.1 × 1.218 ≈ 0.295 with the 0.14 constant.
                Case CommonEnums.ControlKind.ComboBox
                    p.Hover.Fill.Strength = DefaultDisabledFillStrength
                    p.Hover.Ring.Strength = 0.24F
                    p.Pressed.Fill.Strength = 0.2F
                    p.Pressed.Ring.Strength = 0.28F
                    p.Selected.Fill.Strength = 0.3F
                    p.Selected.Ring.Strength = 0.3F
                    p.Focused.Fill.Strength = 0.1F
                    p.Focused.Ring.Strength = 0.3F

                ' DropDown sets no Focused values, so its focus layers keep the shaped values of
                ' the family it maps to.
                Case CommonEnums.ControlKind.DropDown
                    p.Hover.Fill.Strength = 0.25F
                    p.Hover.Ring.Strength = 0.5F
                    p.Pressed.Fill.Strength = 0.2F
                    p.Pressed.Ring.Strength = 0.36F
                    p.Selected.Fill.Strength = 0.32F
                    p.Selected.Ring.Strength = 0.64F

                ' The rings are set to 0.0 but stay enabled. An enabled layer at 0.0 passes
                ' ValidateStrength, so no Enabled change is needed.
                Case CommonEnums.ControlKind.Menu
                    p.Hover.Fill.Strength = 0.4F
                    p.Hover.Ring.Strength = 0.0F
                    p.Pressed.Fill.Strength = 0.16F
                    p.Pressed.Ring.Strength = 0.0F
                    p.Selected.Fill.Strength = DefaultDisabledFillStrength
                    p.Selected.Ring.Strength = 0.0F

                ' ListRow leaves the focused fill at its shaped value and only zeroes the focused
                ' ring.
                Case CommonEnums.ControlKind.ListRow
                    p.Hover.Fill.Strength = 0.3F
                    p.Hover.Ring.Strength = 0.6F
                    p.Pressed.Fill.Strength = 0.7F
                    p.Pressed.Ring.Strength = 0.6F
                    p.Selected.Fill.Strength = 0.5F
                    p.Selected.Ring.Strength = 0.6F
                    p.Focused.Ring.Strength = 0.0F

                Case CommonEnums.ControlKind.ButtonDravolio
                    ' The focused fill is left at its shaped family value. For the ButtonDravolio
                    ' family that is 0.11 × 0.96 × StrengthMul(0.78) = 0.11 × 0.96 × 1.2612 ≈
                    ' 0.133.
                    p.Hover.Fill.Strength = 0.03F
                    p.Hover.Ring.Strength = 0.03F
                    p.Pressed.Fill.Strength = 0.09F
                    p.Pressed.Ring.Strength = 0.09F
                    p.Selected.Fill.Strength = 0.09F
                    p.Selected.Ring.Strength = 0.09F
                    p.Focused.Ring.Strength = 0.09F

                ' Same eight values as ButtonDravolio. The focused fill keeps the shaped ButtonTal
                ' value of 0.06 × 0.82 × StrengthMul(0.56) = 0.06 × 0.82 × 1.1424 ≈ 0.056.
                Case CommonEnums.ControlKind.ButtonTal
                    p.Hover.Fill.Strength = 0.03F
                    p.Hover.Ring.Strength = 0.03F
                    p.Pressed.Fill.Strength = 0.09F
                    p.Pressed.Ring.Strength = 0.09F
                    p.Selected.Fill.Strength = 0.09F
                    p.Selected.Ring.Strength = 0.09F
                    p.Focused.Ring.Strength = 0.09F

                ' SelectorItem makes selection mostly a fill (0.78) with a faint ring (0.12), and
                ' switches the focus ring to 0.0.
                Case CommonEnums.ControlKind.SelectorItem
                    p.Hover.Fill.Strength = 0.4F
                    p.Hover.Ring.Strength = 0.32F
                    p.Pressed.Fill.Strength = 0.42F
                    p.Pressed.Ring.Strength = 0.32F
                    p.Selected.Fill.Strength = 0.78F
                    p.Selected.Ring.Strength = 0.12F
                    p.Focused.Fill.Strength = 0.12F
                    p.Focused.Ring.Strength = 0.0F

                ' These numbers equal the CheckBox baseline literals in ProfileForFamily, so this
                ' kind ends with the unshaped baseline strengths. RadioButton and ToggleSwitch
                ' below do the same with their own baselines.
                Case CommonEnums.ControlKind.CheckBox
                    p.Hover.Fill.Strength = 0.18F
                    p.Hover.Ring.Strength = 0.36F
                    p.Pressed.Fill.Strength = DefaultDisabledFillStrength
                    p.Pressed.Ring.Strength = 0.3F
                    p.Selected.Fill.Strength = 0.26F
                    p.Selected.Ring.Strength = 0.5F
                    p.Focused.Fill.Strength = 0.08F
                    p.Focused.Ring.Strength = 0.6F

                Case CommonEnums.ControlKind.RadioButton
                    p.Hover.Fill.Strength = 0.18F
                    p.Hover.Ring.Strength = 0.36F
                    p.Pressed.Fill.Strength = DefaultDisabledFillStrength
                    p.Pressed.Ring.Strength = 0.3F
                    p.Selected.Fill.Strength = 0.26F
                    p.Selected.Ring.Strength = 0.52F
                    p.Focused.Fill.Strength = 0.08F
                    p.Focused.Ring.Strength = 0.62F

                Case CommonEnums.ControlKind.ToggleSwitch
                    p.Hover.Fill.Strength = 0.18F
                    p.Hover.Ring.Strength = 0.18F
                    p.Pressed.Fill.Strength = 0.22F
                    p.Pressed.Ring.Strength = 0.18F
                    p.Selected.Fill.Strength = 0.24F
                    p.Selected.Ring.Strength = 0.18F
                    p.Focused.Fill.Strength = 0.08F
                    p.Focused.Ring.Strength = 0.22F

                Case CommonEnums.ControlKind.ToastHost
                    p.Hover.Fill.Strength = 0.12F
                    p.Hover.Ring.Strength = 0.2F
                    p.Pressed.Fill.Strength = 0.16F
                    p.Pressed.Ring.Strength = 0.2F
                    p.Selected.Fill.Strength = 0.18F
                    p.Selected.Ring.Strength = 0.26F
                    p.Focused.Fill.Strength = 0.06F
                    p.Focused.Ring.Strength = 0.34F

                ' Tile sets no Focused values, so the shaped focus of the family it maps to is
                ' kept.
                Case CommonEnums.ControlKind.Tile
                    p.Hover.Fill.Strength = 0.34F
                    p.Hover.Ring.Strength = 0.34F
                    p.Pressed.Fill.Strength = 0.44F
                    p.Pressed.Ring.Strength = 0.42F
                    p.Selected.Fill.Strength = 0.74F
                    p.Selected.Ring.Strength = 0.44F

                Case CommonEnums.ControlKind.SegmentedControl
                    p.Hover.Fill.Strength = 0.18F
                    p.Hover.Ring.Strength = 0.18F
                    p.Pressed.Fill.Strength = 0.22F
                    p.Pressed.Ring.Strength = 0.18F
                    p.Selected.Fill.Strength = 0.24F
                    p.Selected.Ring.Strength = 0.18F

                Case CommonEnums.ControlKind.TopBar
                    p.Hover.Fill.Strength = 0.18F
                    p.Hover.Ring.Strength = 0.32F
                    p.Pressed.Fill.Strength = 0.12F
                    p.Pressed.Ring.Strength = 0.22F
                    p.Selected.Fill.Strength = 0.24F
                    p.Selected.Ring.Strength = 0.44F
                    p.Focused.Fill.Strength = 0.08F
                    p.Focused.Ring.Strength = 0.52F

                ' ScrollBar replaces whole states instead of writing strengths, so both layers are
                ' enabled even when the family baseline had the ring off. LayerOn validates 0.82,
                ' 0.64 and 0.24 as the states are built, and Selected and Focused become fully
                ' off.
                Case CommonEnums.ControlKind.ScrollBar
                    p.Hover = CreateState(LayerOn(0.82F), LayerOn(0.24F))
                    p.Pressed = CreateState(LayerOn(0.64F), LayerOn(0.24F))
                    p.Selected = CreateOffState()
                    p.Focused = CreateOffState()

                ' TabControl uses 0.14 as a plain hover-ring strength and keeps every value at or
                ' below 0.18.
                Case CommonEnums.ControlKind.TabControl
                    p.Hover.Fill.Strength = 0.08F
                    p.Hover.Ring.Strength = DefaultDisabledFillStrength
                    p.Pressed.Fill.Strength = 0.06F
                    p.Pressed.Ring.Strength = 0.1F
                    p.Selected.Fill.Strength = 0.12F
                    p.Selected.Ring.Strength = 0.18F
                    p.Focused.Fill.Strength = 0.04F
                    p.Focused.Ring.Strength = 0.18F

                Case CommonEnums.ControlKind.TabItem
                    p.Hover.Fill.Strength = 0.18F
                    p.Hover.Ring.Strength = 0.24F
                    p.Pressed.Fill.Strength = DefaultDisabledFillStrength
                    p.Pressed.Ring.Strength = 0.16F
                    p.Selected.Fill.Strength = 0.24F
                    p.Selected.Ring.Strength = 0.22F
                    p.Focused.Fill.Strength = 0.08F
                    p.Focused.Ring.Strength = 0.22F

                ' Same values as the Menu kind; the rings stay enabled at 0.0.
                Case CommonEnums.ControlKind.DropDownMenu,
                     CommonEnums.ControlKind.ContextMenu
                    p.Hover.Fill.Strength = 0.4F
                    p.Hover.Ring.Strength = 0.0F
                    p.Pressed.Fill.Strength = 0.16F
                    p.Pressed.Ring.Strength = 0.0F
                    p.Selected.Fill.Strength = DefaultDisabledFillStrength
                    p.Selected.Ring.Strength = 0.0F

                Case CommonEnums.ControlKind.PreviewCardToolbarButton
                    p.Hover.Fill.Strength = 0.28F
                    p.Hover.Ring.Strength = 0.24F
                    p.Pressed.Fill.Strength = 0.18F
                    p.Pressed.Ring.Strength = 0.18F
                    p.Selected.Fill.Strength = 0.24F
                    p.Selected.Ring.Strength = 0.22F
                    p.Focused.Fill.Strength = 0.08F
                    p.Focused.Ring.Strength = 0.28F

                Case CommonEnums.ControlKind.PanelShell
                    p.Hover.Fill.Strength = 0.18F
                    p.Hover.Ring.Strength = 0.3F
                    p.Pressed.Fill.Strength = 0.12F
                    p.Pressed.Ring.Strength = 0.24F
                    p.Selected.Fill.Strength = 0.22F
                    p.Selected.Ring.Strength = 0.42F
                    p.Focused.Fill.Strength = 0.08F
                    p.Focused.Ring.Strength = 0.52F
            End Select
        End Sub

#End Region

#Region "Layer And State Factory"

        ''' <summary>
        ''' Creates one disabled static layer.
        ''' </summary>
        ''' <returns>The disabled layer tuning.</returns>
        Friend Shared Function LayerOff() As InteractionLayerTuning
            ' Strength must be exactly 0.0 for a disabled layer to pass ValidateLayer.
            Return New InteractionLayerTuning With {.Enabled = False, .Strength = 0.0F}
        End Function

        ''' <summary>
        ''' Creates one enabled static layer with a validated strength.
        ''' </summary>
        ''' <param name="strength">The layer strength.</param>
        ''' <returns>The enabled layer tuning.</returns>
        Friend Shared Function LayerOn(ByVal strength As Single) As InteractionLayerTuning
            ' Validation runs as the layer is built, so an out-of-range literal throws with
            ' "LayerOn" as the source, before any profile exists.
            ValidateStrength(strength, NameOf(LayerOn))
            Return New InteractionLayerTuning With {.Enabled = True, .Strength = strength}
        End Function

        ''' <summary>
        ''' Creates one interaction state from two validated layers.
        ''' </summary>
        ''' <param name="fill">The fill layer.</param>
        ''' <param name="ring">The ring layer.</param>
        ''' <returns>The interaction state.</returns>
        Friend Shared Function CreateState(ByVal fill As InteractionLayerTuning,
                                           ByVal ring As InteractionLayerTuning) As InteractionStateTuning
            ' Each layer is validated under its own label, "CreateState/Fill" or
            ' "CreateState/Ring", so a failure names the side at fault.
            ValidateLayer(fill, NameOf(CreateState) & "/Fill")
            ValidateLayer(ring, NameOf(CreateState) & "/Ring")
            Return New InteractionStateTuning With {.Fill = fill, .Ring = ring}
        End Function

        ''' <summary>
        ''' Creates one fill-only interaction state.
        ''' </summary>
        ''' <param name="fillStrength">The fill strength.</param>
        ''' <returns>The interaction state.</returns>
        Friend Shared Function CreateFillOnlyState(ByVal fillStrength As Single) As InteractionStateTuning
            ' The ring is built with LayerOff, so its strength is 0.0 and the Apply methods skip
            ' it.
            Return CreateState(LayerOn(fillStrength), LayerOff())
        End Function

        ''' <summary>
        ''' Creates one ring-only interaction state.
        ''' </summary>
        ''' <param name="ringStrength">The ring strength.</param>
        ''' <returns>The interaction state.</returns>
        Friend Shared Function CreateRingOnlyState(ByVal ringStrength As Single) As InteractionStateTuning
            Return CreateState(LayerOff(), LayerOn(ringStrength))
        End Function

        ''' <summary>
        ''' Creates one interaction state containing both fill and ring.
        ''' </summary>
        ''' <param name="fillStrength">The fill strength.</param>
        ''' <param name="ringStrength">The ring strength.</param>
        ''' <returns>The interaction state.</returns>
        Friend Shared Function CreateFillAndRingState(ByVal fillStrength As Single,
                                                      ByVal ringStrength As Single) As InteractionStateTuning
            ' Both strengths go through LayerOn, so either one outside 0 to 1 throws before the
            ' state is returned.
            Return CreateState(LayerOn(fillStrength), LayerOn(ringStrength))
        End Function

        ''' <summary>
        ''' Creates one fully disabled interaction state.
        ''' </summary>
        ''' <returns>The interaction state.</returns>
        Friend Shared Function CreateOffState() As InteractionStateTuning
            ' Both layers are off at 0.0; the Apply methods skip such a state entirely.
            Return CreateState(LayerOff(), LayerOff())
        End Function

#End Region

#Region "Personality Apply"

        ''' <summary>
        ''' Applies hover-related personality shaping to the shared interaction profile.
        ''' </summary>
        ''' <param name="profile">The shared interaction profile.</param>
        ''' <param name="personality">The resolved personality profile.</param>
        Private Shared Sub ApplyHover(ByRef profile As InteractionProfile,
                                      ByVal personality As InteractionPersonalityProfile)
            ' The factor applied to each layer is the personality multiplier times StrengthMul.
            ' For the default AccentSoft at 0.66, that is 1.1 × 1.1964 ≈ 1.316 for fill and ring
            ' alike.
            Dim fillMultiplier = HoverFillMultiplier(personality.Hover)
            Dim ringMultiplier = HoverRingMultiplier(personality.Hover)
            Dim strengthMultiplier = StrengthMul(personality.HoverStrength)

            ' The Enabled checks leave disabled layers at 0.0, which ValidateLayer requires.
            ' Without them a disabled layer would stay 0 anyway, since ScaleStrength of 0 is 0,
            ' but its flag would be the only thing keeping it valid.
            If profile.Hover.Fill.Enabled Then
                profile.Hover.Fill.Strength = ScaleStrength(profile.Hover.Fill.Strength,
                                                            fillMultiplier * strengthMultiplier)
            End If

            If profile.Hover.Ring.Enabled Then
                profile.Hover.Ring.Strength = ScaleStrength(profile.Hover.Ring.Strength,
                                                            ringMultiplier * strengthMultiplier)
            End If
        End Sub

        ''' <summary>
        ''' Applies pressed-state personality shaping to the shared interaction profile.
        ''' </summary>
        ''' <param name="profile">The shared interaction profile.</param>
        ''' <param name="personality">The resolved personality profile.</param>
        Private Shared Sub ApplyPressed(ByRef profile As InteractionProfile,
                                        ByVal personality As InteractionPersonalityProfile)
            ' Input example: Tactile gives 0.84/0.8 and StrengthMul(0.46) is 1.0884. The pressed
            ' fill goes from 0.2 to about 0.183 and the ring from 0.36 to about 0.313.
            Dim fillMultiplier = PressFillMultiplier(personality.Pressed)
            Dim ringMultiplier = PressRingMultiplier(personality.Pressed)
            Dim strengthMultiplier = StrengthMul(personality.PressDepth)

            If profile.Pressed.Fill.Enabled Then
                profile.Pressed.Fill.Strength = ScaleStrength(profile.Pressed.Fill.Strength,
                                                              fillMultiplier * strengthMultiplier)
            End If

            If profile.Pressed.Ring.Enabled Then
                profile.Pressed.Ring.Strength = ScaleStrength(profile.Pressed.Ring.Strength,
                                                              ringMultiplier * strengthMultiplier)
            End If
        End Sub

        ''' <summary>
        ''' Applies selected-state personality shaping to the shared interaction profile.
        ''' </summary>
        ''' <param name="profile">The shared interaction profile.</param>
        ''' <param name="personality">The resolved personality profile.</param>
        Private Shared Sub ApplySelected(ByRef profile As InteractionProfile,
                                         ByVal personality As InteractionPersonalityProfile)
            ' Input example: Clear gives 1.18/1.2 and StrengthMul(0.8) is 1.272. The selected fill
            ' goes from 0.28 to about 0.420 and the ring from 0.62 to about 0.946.
            Dim fillMultiplier = SelectedFillMultiplier(personality.Selected)
            Dim ringMultiplier = SelectedRingMultiplier(personality.Selected)
            Dim strengthMultiplier = StrengthMul(personality.SelectionStrength)

            If profile.Selected.Fill.Enabled Then
                profile.Selected.Fill.Strength = ScaleStrength(profile.Selected.Fill.Strength,
                                                               fillMultiplier * strengthMultiplier)
            End If

            If profile.Selected.Ring.Enabled Then
                profile.Selected.Ring.Strength = ScaleStrength(profile.Selected.Ring.Strength,
                                                               ringMultiplier * strengthMultiplier)
            End If
        End Sub

        ''' <summary>
        ''' Applies focused-state personality shaping to the shared interaction profile.
        ''' </summary>
        ''' <param name="profile">The shared interaction profile.</param>
        ''' <param name="personality">The resolved personality profile.</param>
        Private Shared Sub ApplyFocused(ByRef profile As InteractionProfile,
                                        ByVal personality As InteractionPersonalityProfile)
            ' Only the fill and ring multipliers differ between focus personalities. The shared
            ' FocusClarity factor ranges from 0.84 to 1.38.
            Dim fillMultiplier = FocusFillMultiplier(personality.Focused)
            Dim ringMultiplier = FocusRingMultiplier(personality.Focused)
            Dim strengthMultiplier = StrengthMul(personality.FocusClarity)

            If profile.Focused.Fill.Enabled Then
                profile.Focused.Fill.Strength = ScaleStrength(profile.Focused.Fill.Strength,
                                                              fillMultiplier * strengthMultiplier)
            End If

            If profile.Focused.Ring.Enabled Then
                profile.Focused.Ring.Strength = ScaleStrength(profile.Focused.Ring.Strength,
                                                              ringMultiplier * strengthMultiplier)
            End If
        End Sub

        ''' <summary>
        ''' Applies disabled-state personality shaping to the shared interaction profile.
        ''' </summary>
        ''' <param name="profile">The shared interaction profile.</param>
        ''' <param name="personality">The resolved personality profile.</param>
        Private Shared Sub ApplyDisabled(ByRef profile As InteractionProfile,
                                         ByVal personality As InteractionPersonalityProfile)
            ' The Enabled flag is taken from the personality and overwrites the baseline's. If a
            ' baseline had left DisabledFill off at 0.0, enabling it here keeps the strength at
            ' 0.0 × factor = 0.0, which still validates.
            profile.DisabledFill.Enabled = personality.DisabledFillEnabled

            If profile.DisabledFill.Enabled Then
                ' The factor runs from 0.74 to 1.18. With the default DisabledStrength of 0.54 it
                ' is 0.9776, turning the 0.14 baseline into about 0.137.
                profile.DisabledFill.Strength = ScaleStrength(
                    profile.DisabledFill.Strength,
                    0.74F + Clamp01(personality.DisabledStrength) * 0.44F)
            Else
                ' Zeroing is needed because a disabled layer holding any leftover strength would
                ' fail ValidateLayer in ResolveProfile.
                profile.DisabledFill.Strength = 0.0F
            End If
        End Sub

        ''' <summary>
        ''' Creates the default personality profile.
        ''' </summary>
        ''' <returns>The default personality profile.</returns>
        Private Shared Function BuildDefault() As InteractionPersonalityProfile
            ' Resolve overwrites the eight state fields for every listed family. Only Tooltip also
            ' changes the two disabled fields, so for all other listed families these disabled
            ' values are the ones used.
            Return New InteractionPersonalityProfile With {
                .Hover = HoverPersonality.AccentSoft,
                .Pressed = PressPersonality.Tactile,
                .Selected = SelectedPersonality.Clear,
                .Focused = FocusPersonality.Sharp,
                .HoverStrength = 0.66F,
                .PressDepth = 0.44F,
                .SelectionStrength = 0.78F,
                .FocusClarity = 0.66F,
                .DisabledFillEnabled = True,
                .DisabledStrength = 0.54F}
        End Function

        ''' <summary>
        ''' Applies standard disabled strengths for normal interactive families.
        ''' </summary>
        ''' <param name="p">The target interaction profile to adjust.</param>
        Private Shared Sub ApplyDisabledDefaults(ByRef p As InteractionProfile)
            ' LayerOn validates the 0.14 constant. Every baseline case except Tooltip calls this.
            p.DisabledFill = LayerOn(DefaultDisabledFillStrength)
        End Sub

        ''' <summary>
        ''' Creates an empty interaction profile placeholder.
        ''' </summary>
        ''' <returns>The empty interaction profile.</returns>
        Private Shared Function BuildEmptyProfile() As InteractionProfile
            ' Every state and DisabledFill start off at 0.0. This is a valid profile that
            ' ProfileForFamily then fills in case by case.
            Return New InteractionProfile With {
                .Hover = CreateOffState(),
                .Pressed = CreateOffState(),
                .Selected = CreateOffState(),
                .Focused = CreateOffState(),
                .DisabledFill = LayerOff()}
        End Function

#End Region

#Region "Validation"

        ''' <summary>
        ''' Validates one interaction profile.
        ''' </summary>
        ''' <param name="profile">The profile to validate.</param>
        ''' <param name="source">The validation source label.</param>
        Private Shared Sub ValidateProfile(ByVal profile As InteractionProfile,
                                           ByVal source As String)
            ' The labels build a path such as "ResolveProfile/kind=TextBox/Hover/Fill", so an
            ' exception names the profile, state and layer that failed.
            ValidateState(profile.Hover, $"{source}/Hover")
            ValidateState(profile.Pressed, $"{source}/Pressed")
            ValidateState(profile.Selected, $"{source}/Selected")
            ValidateState(profile.Focused, $"{source}/Focused")
            ValidateLayer(profile.DisabledFill, $"{source}/DisabledFill")
        End Sub

        ''' <summary>
        ''' Validates one interaction state.
        ''' </summary>
        ''' <param name="state">The state to validate.</param>
        ''' <param name="source">The validation source label.</param>
        Private Shared Sub ValidateState(ByVal state As InteractionStateTuning,
                                         ByVal source As String)
            ValidateLayer(state.Fill, $"{source}/Fill")
            ValidateLayer(state.Ring, $"{source}/Ring")
        End Sub

        ''' <summary>
        ''' Validates one interaction layer.
        ''' </summary>
        ''' <param name="layer">The layer to validate.</param>
        ''' <param name="source">The validation source label.</param>
        Private Shared Sub ValidateLayer(ByVal layer As InteractionLayerTuning,
                                         ByVal source As String)
            ' Only enabled layers have their range checked.
            If layer.Enabled Then
                ValidateStrength(layer.Strength, source)
            ElseIf layer.Strength <> 0.0F Then
                ' A disabled layer with any nonzero strength throws here, even a value inside 0 to
                ' 1.
                Throw New InvalidOperationException(
                    $"Disabled interaction layer must use 0.0 strength at {source}.")
            End If
        End Sub

        ''' <summary>
        ''' Validates one static strength value.
        ''' </summary>
        ''' <param name="v">The strength value.</param>
        ''' <param name="source">The validation source label.</param>
        Private Shared Sub ValidateStrength(ByVal v As Single,
                                            ByVal source As String)
            ' The explicit IsNaN test is needed because every comparison with NaN is false, so NaN
            ' would otherwise slip past both range checks. The range 0.0 to 1.0 is inclusive.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0.0F OrElse v > 1.0F Then
                Throw New InvalidOperationException(
                    $"Strength must be finite and between 0.0 and 1.0 at {source}.")
            End If
        End Sub

#End Region

#Region "Value Helpers"

        ''' <summary>
        ''' Clamps a strength into the normalized range 0.0 to 1.0.
        ''' </summary>
        ''' <param name="v">The strength value.</param>
        ''' <returns>The normalized strength.</returns>
        Private Shared Function Clamp01(ByVal v As Single) As Single
            ' NaN and both infinities map to 0.0, so positive infinity becomes 0.0 rather than
            ' 1.0.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' Scales one strength by a bounded multiplier and clamps it again.
        ''' </summary>
        ''' <param name="v">The base strength.</param>
        ''' <param name="mul">The multiplier.</param>
        ''' <returns>The scaled strength.</returns>
        Private Shared Function ScaleStrength(ByVal v As Single,
                                              ByVal mul As Single) As Single
            ' The inner clamp bounds the base, Math.Max turns a negative multiplier into 0, and
            ' the outer clamp caps products above 1. For example, 0.86 × 1.2 × 1.3476 ≈ 1.39
            ' returns 1.0.
            Return Clamp01(Clamp01(v) * Math.Max(0.0F, mul))
        End Function

        ''' <summary>
        ''' Converts a normalized strength into a soft global strength multiplier.
        ''' </summary>
        ''' <param name="v">The strength value.</param>
        ''' <returns>The global strength multiplier.</returns>
        Private Shared Function StrengthMul(ByVal v As Single) As Single
            ' The input is clamped first, so it maps linearly from 0.84 (at 0) through 1.11 (at
            ' 0.5) to 1.38 (at 1). Out-of-range inputs hit an end, e.g. 2.0 gives 1.38, and NaN
            ' gives 0.84.
            v = Clamp01(v)
            Return 0.84F + (v * 0.54F)
        End Function

#End Region

#Region "Personality Multipliers"

        ''' <summary>
        ''' Resolves the hover fill multiplier for a personality.
        ''' </summary>
        ''' <param name="personality">The hover personality.</param>
        ''' <returns>The fill multiplier.</returns>
        Private Shared Function HoverFillMultiplier(ByVal personality As HoverPersonality) As Single
            ' The multiplier functions all follow one pattern: explicit cases for the first
            ' members and Case Else for the last member, which also covers any value outside the
            ' enum.
            Select Case personality
                Case HoverPersonality.NeutralSoft
                    Return 1.0F
                Case HoverPersonality.AccentSoft
                    Return 1.1F
                Case HoverPersonality.Crisp
                    Return 1.18F
                Case Else
                    Return 0.9F
            End Select
        End Function

        ''' <summary>
        ''' Resolves the hover ring multiplier for a personality.
        ''' </summary>
        ''' <param name="personality">The hover personality.</param>
        ''' <returns>The ring multiplier.</returns>
        Private Shared Function HoverRingMultiplier(ByVal personality As HoverPersonality) As Single
            ' The ring multiplier spreads wider than the fill one: 0.84 to 1.22 against 0.9 to
            ' 1.18. Crisp sharpens rings more than fills and Quiet dims them more.
            Select Case personality
                Case HoverPersonality.NeutralSoft
                    Return 0.98F
                Case HoverPersonality.AccentSoft
                    Return 1.1F
                Case HoverPersonality.Crisp
                    Return 1.22F
                Case Else
                    Return 0.84F
            End Select
        End Function

        ''' <summary>
        ''' Resolves the pressed fill multiplier for a personality.
        ''' </summary>
        ''' <param name="personality">The press personality.</param>
        ''' <returns>The fill multiplier.</returns>
        Private Shared Function PressFillMultiplier(ByVal personality As PressPersonality) As Single
            ' Dense, the last member, falls to Case Else at 0.96, the mildest reduction.
            Select Case personality
                Case PressPersonality.Flat
                    Return 0.64F
                Case PressPersonality.Tactile
                    Return 0.84F
                Case Else
                    Return 0.96F
            End Select
        End Function

        ''' <summary>
        ''' Resolves the pressed ring multiplier for a personality.
        ''' </summary>
        ''' <param name="personality">The press personality.</param>
        ''' <returns>The ring multiplier.</returns>
        Private Shared Function PressRingMultiplier(ByVal personality As PressPersonality) As Single
            Select Case personality
                Case PressPersonality.Flat
                    Return 0.62F
                Case PressPersonality.Tactile
                    Return 0.8F
                Case Else
                    Return 0.92F
            End Select
        End Function

        ''' <summary>
        ''' Resolves the selected fill multiplier for a personality.
        ''' </summary>
        ''' <param name="personality">The selected personality.</param>
        ''' <returns>The fill multiplier.</returns>
        Private Shared Function SelectedFillMultiplier(ByVal personality As SelectedPersonality) As Single
            ' Assertive, the last member, falls to Case Else at 1.3. Every value is above 1, so
            ' selection fills are always boosted before StrengthMul.
            Select Case personality
                Case SelectedPersonality.Calm
                    Return 1.04F
                Case SelectedPersonality.Clear
                    Return 1.18F
                Case Else
                    Return 1.3F
            End Select
        End Function

        ''' <summary>
        ''' Resolves the selected ring multiplier for a personality.
        ''' </summary>
        ''' <param name="personality">The selected personality.</param>
        ''' <returns>The ring multiplier.</returns>
        Private Shared Function SelectedRingMultiplier(ByVal personality As SelectedPersonality) As Single
            Select Case personality
                Case SelectedPersonality.Calm
                    Return 1.06F
                Case SelectedPersonality.Clear
                    Return 1.2F
                Case Else
                    Return 1.34F
            End Select
        End Function

        ''' <summary>
        ''' Resolves the focused fill multiplier for a personality.
        ''' </summary>
        ''' <param name="personality">The focus personality.</param>
        ''' <returns>The fill multiplier.</returns>
        Private Shared Function FocusFillMultiplier(ByVal personality As FocusPersonality) As Single
            ' Accessible, the last member, falls to Case Else at 1.08. It is the only focus
            ' personality that raises the fill by itself.
            Select Case personality
                Case FocusPersonality.Subtle
                    Return 0.82F
                Case FocusPersonality.Sharp
                    Return 0.96F
                Case Else
                    Return 1.08F
            End Select
        End Function

        ''' <summary>
        ''' Resolves the focused ring multiplier for a personality.
        ''' </summary>
        ''' <param name="personality">The focus personality.</param>
        ''' <returns>The ring multiplier.</returns>
        Private Shared Function FocusRingMultiplier(ByVal personality As FocusPersonality) As Single
            ' Only Subtle lowers the focus ring (0.88); Sharp raises it slightly (1.04) and
            ' Accessible the most (1.2).
            Select Case personality
                Case FocusPersonality.Subtle
                    Return 0.88F
                Case FocusPersonality.Sharp
                    Return 1.04F
                Case Else
                    Return 1.2F
            End Select
        End Function

#End Region

    End Class

End Namespace
