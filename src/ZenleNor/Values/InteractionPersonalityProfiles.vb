' Turns a surface family or control kind into a checked set of interaction strengths for the
' hover, pressed, selected, focused and disabled states, where each state has a fill layer and a
' ring layer. Resolve picks a personality for the family: four style enums, four intensities from
' 0 to 1, and disabled-fill settings. ProfileForFamily picks baseline layer strengths, and
' ResolveProfile scales each enabled baseline layer by a style multiplier times an intensity
' multiplier, clamping the result to 0–1. The ControlKind overload then overwrites chosen
' strengths with fixed per-kind values after that scaling. Results are validated at each stage: an
' enabled layer needs a finite strength in 0–1, a disabled one exactly 0.0, and anything else
' throws InvalidOperationException.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Values

Namespace ZenleNor.Values

    ''' <summary>
    ''' Holds only shared members and nested types, so it acts as a static lookup and scaling table.
    ''' All results are value-type structures, which callers receive as independent copies.
    ''' </summary>
    Friend NotInheritable Class InteractionPersonalityProfiles
        ''' <summary>
        ''' The private constructor blocks instantiation, so members are reached only through the
        ''' class name.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Serves as the baseline disabled-fill strength in ApplyDisabledDefaults. It is also
        ''' reused as a plain 0.14 strength in several family baselines (for example the Card
        ''' pressed fill) and in kind overrides (for example the ComboBox hover fill), so changing
        ''' it moves all of those values together.
        ''' </summary>
        Private Const DefaultDisabledFillStrength As Single = 0.14F

        ''' <summary>
        ''' Selects the hover multipliers in HoverFillMultiplier and HoverRingMultiplier. Quiet, and
        ''' any integer outside the declared values, falls to the Case Else branch there (fill 0.9,
        ''' ring 0.84).
        ''' </summary>
        Friend Enum HoverPersonality As Integer
            NeutralSoft = 0
            AccentSoft = 1
            Crisp = 2
            Quiet = 3
        End Enum

        ''' <summary>
        ''' Selects the pressed multipliers. Dense, and any undeclared integer, takes the Case Else
        ''' branch (fill 0.96, ring 0.92), so Flat gives the weakest pressed layers and Dense the
        ''' strongest.
        ''' </summary>
        Friend Enum PressPersonality As Integer
            Flat = 0
            Tactile = 1
            Dense = 2
        End Enum

        ''' <summary>
        ''' Selects the selected-state multipliers, all above 1.0, so every personality strengthens
        ''' selected layers before the intensity factor is applied. Assertive and undeclared values
        ''' take Case Else (fill 1.3, ring 1.34).
        ''' </summary>
        Friend Enum SelectedPersonality As Integer
            Calm = 0
            Clear = 1
            Assertive = 2
        End Enum

        ''' <summary>
        ''' Selects the focus multipliers. Subtle weakens both layers (0.82, 0.88), while Accessible
        ''' and undeclared values take Case Else and strengthen them (1.08, 1.2).
        ''' </summary>
        Friend Enum FocusPersonality As Integer
            Subtle = 0
            Sharp = 1
            Accessible = 2
        End Enum

        ''' <summary>
        ''' Describes how strongly a family reacts, independent of the layer baselines. The enums
        ''' choose a style multiplier, and each Single below is mapped by StrengthMul from 0..1 to a
        ''' factor of 0.84..1.38, so 0.5 leaves a layer at 1.11 times its baseline for a multiplier
        ''' of 1.0.
        ''' </summary>
        Friend Structure InteractionPersonalityProfile
            Friend Hover As HoverPersonality
            Friend Pressed As PressPersonality
            Friend Selected As SelectedPersonality
            Friend Focused As FocusPersonality

            ''' <summary>
            ''' Inputs outside 0–1, or NaN, are clamped by StrengthMul before use, so these fields
            ''' themselves are never validated.
            ''' </summary>
            Friend HoverStrength As Single
            Friend PressDepth As Single
            Friend SelectionStrength As Single
            Friend FocusClarity As Single

            ''' <summary>
            ''' When False, ApplyDisabled turns the disabled fill off and forces its strength to
            ''' 0.0, whatever the baseline held. When True, DisabledStrength (clamped) picks a
            ''' multiplier between 0.74 and 1.18.
            ''' </summary>
            Friend DisabledFillEnabled As Boolean
            Friend DisabledStrength As Single
        End Structure

        ''' <summary>
        ''' One drawable layer. The invariant enforced by ValidateLayer is that Enabled = False
        ''' requires Strength = 0.0 exactly, and Enabled = True requires a finite strength in 0–1.
        ''' </summary>
        Friend Structure InteractionLayerTuning
            Friend Enabled As Boolean
            Friend Strength As Single
        End Structure

        ''' <summary>
        ''' Pairs the fill and ring layers for one interaction state. Each layer is scaled and
        ''' validated on its own.
        ''' </summary>
        Friend Structure InteractionStateTuning
            Friend Fill As InteractionLayerTuning
            Friend Ring As InteractionLayerTuning
        End Structure

        ''' <summary>
        ''' The resolved result: four state tunings plus a single disabled fill layer. The disabled
        ''' state has no ring.
        ''' </summary>
        Friend Structure InteractionProfile
            Friend Hover As InteractionStateTuning
            Friend Pressed As InteractionStateTuning
            Friend Selected As InteractionStateTuning
            Friend Focused As InteractionStateTuning
            Friend DisabledFill As InteractionLayerTuning
        End Structure

        ''' <summary>
        ''' Copies the default personality and then overwrites it per family. Every listed family
        ''' replaces all four enums and all four intensities, but only Tooltip touches the
        ''' disabled-fill fields, so every other family keeps DisabledFillEnabled = True and
        ''' DisabledStrength = 0.54 from BuildDefault.
        ''' </summary>
        Friend Shared Function Resolve(ByVal fam As CommonEnums.SurfaceFamily) As InteractionPersonalityProfile
            Dim p As InteractionPersonalityProfile = BuildDefault()

            Select Case fam
                Case CommonEnums.SurfaceFamily.Input
                    p.Hover = HoverPersonality.NeutralSoft
                    p.Pressed = PressPersonality.Tactile
                    p.Selected = SelectedPersonality.Clear
                    p.Focused = FocusPersonality.Accessible

                    p.HoverStrength = 0.66F
                    p.PressDepth = 0.46F
                    p.SelectionStrength = 0.8F
                    p.FocusClarity = 0.94F

                Case CommonEnums.SurfaceFamily.ComboBox
                    p.Hover = HoverPersonality.AccentSoft
                    p.Pressed = PressPersonality.Tactile
                    p.Selected = SelectedPersonality.Clear
                    p.Focused = FocusPersonality.Sharp

                    p.HoverStrength = 0.7F
                    p.PressDepth = 0.48F
                    p.SelectionStrength = 0.82F
                    p.FocusClarity = 0.86F

                ' These five families share one personality and also share one baseline group in
                ' ProfileForFamily, so they resolve to identical profiles at family level.
                Case CommonEnums.SurfaceFamily.Card, CommonEnums.SurfaceFamily.TopBar, CommonEnums.SurfaceFamily.SelectorItem, CommonEnums.SurfaceFamily.Chart, CommonEnums.SurfaceFamily.Media
                    p.Hover = HoverPersonality.NeutralSoft
                    p.Pressed = PressPersonality.Flat
                    p.Selected = SelectedPersonality.Clear
                    p.Focused = FocusPersonality.Subtle

                    p.HoverStrength = 0.54F
                    p.PressDepth = 0.3F
                    p.SelectionStrength = 0.7F
                    p.FocusClarity = 0.66F

                ' This group and the next share the same enums and the hover, press and selection
                ' values; they differ only in FocusClarity (0.72 here, 0.76 below). Both groups
                ' use the all-1.0 hover baseline in ProfileForFamily.
                Case CommonEnums.SurfaceFamily.ListSurface, CommonEnums.SurfaceFamily.Row, CommonEnums.SurfaceFamily.DataGrid, CommonEnums.SurfaceFamily.PropertyGrid
                    p.Hover = HoverPersonality.AccentSoft
                    p.Pressed = PressPersonality.Tactile
                    p.Selected = SelectedPersonality.Assertive
                    p.Focused = FocusPersonality.Sharp

                    p.HoverStrength = 0.76F
                    p.PressDepth = 0.52F
                    p.SelectionStrength = 0.9F
                    p.FocusClarity = 0.72F

                Case CommonEnums.SurfaceFamily.Fenster, CommonEnums.SurfaceFamily.DropDown, CommonEnums.SurfaceFamily.Menu, CommonEnums.SurfaceFamily.ListBox, CommonEnums.SurfaceFamily.ContextMenu, CommonEnums.SurfaceFamily.DropDownMenu
                    p.Hover = HoverPersonality.AccentSoft
                    p.Pressed = PressPersonality.Tactile
                    p.Selected = SelectedPersonality.Assertive
                    p.Focused = FocusPersonality.Sharp

                    p.HoverStrength = 0.76F
                    p.PressDepth = 0.52F
                    p.SelectionStrength = 0.9F
                    p.FocusClarity = 0.76F

                ' Crisp hover with HoverStrength 0.84 gives a fill factor of 1.18 × (0.84 + 0.84 ×
                ' 0.54) = 1.18 × 1.2936 ≈ 1.526.
                Case CommonEnums.SurfaceFamily.ButtonDravolio
                    p.Hover = HoverPersonality.Crisp
                    p.Pressed = PressPersonality.Dense
                    p.Selected = SelectedPersonality.Clear
                    p.Focused = FocusPersonality.Sharp

                    p.HoverStrength = 0.84F
                    p.PressDepth = 0.56F
                    p.SelectionStrength = 0.82F
                    p.FocusClarity = 0.78F

                Case CommonEnums.SurfaceFamily.ButtonTal
                    p.Hover = HoverPersonality.AccentSoft
                    p.Pressed = PressPersonality.Flat
                    p.Selected = SelectedPersonality.Calm
                    p.Focused = FocusPersonality.Subtle

                    p.HoverStrength = 0.62F
                    p.PressDepth = 0.28F
                    p.SelectionStrength = 0.64F
                    p.FocusClarity = 0.56F

                Case CommonEnums.SurfaceFamily.SegmentedControl
                    p.Hover = HoverPersonality.AccentSoft
                    p.Pressed = PressPersonality.Tactile
                    p.Selected = SelectedPersonality.Assertive
                    p.Focused = FocusPersonality.Sharp

                    p.HoverStrength = 0.8F
                    p.PressDepth = 0.5F
                    p.SelectionStrength = 0.88F
                    p.FocusClarity = 0.74F

                ' Tile and TileBox share this personality. ControlKind.Tile later has its hover,
                ' pressed and selected strengths replaced in ApplyKindOverrides.
                Case CommonEnums.SurfaceFamily.Tile, CommonEnums.SurfaceFamily.TileBox
                    p.Hover = HoverPersonality.Crisp
                    p.Pressed = PressPersonality.Dense
                    p.Selected = SelectedPersonality.Assertive
                    p.Focused = FocusPersonality.Sharp

                    p.HoverStrength = 0.88F
                    p.PressDepth = 0.54F
                    p.SelectionStrength = 0.88F
                    p.FocusClarity = 0.72F

                Case CommonEnums.SurfaceFamily.Chip
                    p.Hover = HoverPersonality.Crisp
                    p.Pressed = PressPersonality.Flat
                    p.Selected = SelectedPersonality.Assertive
                    p.Focused = FocusPersonality.Sharp

                    p.HoverStrength = 0.78F
                    p.PressDepth = 0.26F
                    p.SelectionStrength = 0.9F
                    p.FocusClarity = 0.7F

                Case CommonEnums.SurfaceFamily.CheckBox
                    p.Hover = HoverPersonality.AccentSoft
                    p.Pressed = PressPersonality.Tactile
                    p.Selected = SelectedPersonality.Assertive
                    p.Focused = FocusPersonality.Accessible

                    p.HoverStrength = 0.6F
                    p.PressDepth = 0.42F
                    p.SelectionStrength = 0.8F
                    p.FocusClarity = 0.82F

                Case CommonEnums.SurfaceFamily.RadioButton
                    p.Hover = HoverPersonality.AccentSoft
                    p.Pressed = PressPersonality.Tactile
                    p.Selected = SelectedPersonality.Assertive
                    p.Focused = FocusPersonality.Accessible

                    p.HoverStrength = 0.6F
                    p.PressDepth = 0.42F
                    p.SelectionStrength = 0.82F
                    p.FocusClarity = 0.84F

                Case CommonEnums.SurfaceFamily.ToggleSwitch
                    p.Hover = HoverPersonality.AccentSoft
                    p.Pressed = PressPersonality.Tactile
                    p.Selected = SelectedPersonality.Clear
                    p.Focused = FocusPersonality.Accessible

                    p.HoverStrength = 0.58F
                    p.PressDepth = 0.42F
                    p.SelectionStrength = 0.72F
                    p.FocusClarity = 0.82F

                Case CommonEnums.SurfaceFamily.ScrollBar
                    p.Hover = HoverPersonality.Quiet
                    p.Pressed = PressPersonality.Tactile
                    p.Selected = SelectedPersonality.Clear
                    p.Focused = FocusPersonality.Subtle

                    p.HoverStrength = 0.48F
                    p.PressDepth = 0.36F
                    p.SelectionStrength = 0.6F
                    p.FocusClarity = 0.4F

                Case CommonEnums.SurfaceFamily.TabStrip
                    p.Hover = HoverPersonality.NeutralSoft
                    p.Pressed = PressPersonality.Flat
                    p.Selected = SelectedPersonality.Clear
                    p.Focused = FocusPersonality.Subtle

                    p.HoverStrength = 0.42F
                    p.PressDepth = 0.22F
                    p.SelectionStrength = 0.52F
                    p.FocusClarity = 0.42F

                Case CommonEnums.SurfaceFamily.TabItem
                    p.Hover = HoverPersonality.Crisp
                    p.Pressed = PressPersonality.Flat
                    p.Selected = SelectedPersonality.Assertive
                    p.Focused = FocusPersonality.Sharp

                    p.HoverStrength = 0.72F
                    p.PressDepth = 0.24F
                    p.SelectionStrength = 0.86F
                    p.FocusClarity = 0.68F

                Case CommonEnums.SurfaceFamily.ProgressBar
                    p.Hover = HoverPersonality.Quiet
                    p.Pressed = PressPersonality.Flat
                    p.Selected = SelectedPersonality.Calm
                    p.Focused = FocusPersonality.Subtle

                    p.HoverStrength = 0.34F
                    p.PressDepth = 0.2F
                    p.SelectionStrength = 0.42F
                    p.FocusClarity = 0.36F

                Case CommonEnums.SurfaceFamily.Toast
                    p.Hover = HoverPersonality.AccentSoft
                    p.Pressed = PressPersonality.Tactile
                    p.Selected = SelectedPersonality.Clear
                    p.Focused = FocusPersonality.Sharp

                    p.HoverStrength = 0.58F
                    p.PressDepth = 0.34F
                    p.SelectionStrength = 0.62F
                    p.FocusClarity = 0.62F

                Case CommonEnums.SurfaceFamily.PanelShell
                    p.Hover = HoverPersonality.AccentSoft
                    p.Pressed = PressPersonality.Tactile
                    p.Selected = SelectedPersonality.Clear
                    p.Focused = FocusPersonality.Sharp

                    p.HoverStrength = 0.62F
                    p.PressDepth = 0.44F
                    p.SelectionStrength = 0.74F
                    p.FocusClarity = 0.72F

                Case CommonEnums.SurfaceFamily.GroupBox, CommonEnums.SurfaceFamily.ColorPicker, CommonEnums.SurfaceFamily.ColorPickerPreview, CommonEnums.SurfaceFamily.ColorPickerSVBox, CommonEnums.SurfaceFamily.ColorPickerHueBar, CommonEnums.SurfaceFamily.ColorPickerSlot, CommonEnums.SurfaceFamily.ColorPickerSwatch, CommonEnums.SurfaceFamily.ColorPickerMarker, CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    p.Hover = HoverPersonality.NeutralSoft
                    p.Pressed = PressPersonality.Flat
                    p.Selected = SelectedPersonality.Clear
                    p.Focused = FocusPersonality.Subtle

                    p.HoverStrength = 0.52F
                    p.PressDepth = 0.28F
                    p.SelectionStrength = 0.64F
                    p.FocusClarity = 0.58F

                ' All intensities are zero here, but the Tooltip baseline has every layer off, so
                ' the scaling passes skip them. Only the disabled-fill switch below has an effect,
                ' forcing the disabled fill off with 0.0 strength.
                Case CommonEnums.SurfaceFamily.Tooltip
                    p.Hover = HoverPersonality.Quiet
                    p.Pressed = PressPersonality.Flat
                    p.Selected = SelectedPersonality.Calm
                    p.Focused = FocusPersonality.Subtle

                    p.HoverStrength = 0.0F
                    p.PressDepth = 0.0F
                    p.SelectionStrength = 0.0F
                    p.FocusClarity = 0.0F

                    p.DisabledFillEnabled = False
                    p.DisabledStrength = 0.0F

                ' Unlisted families keep the BuildDefault personality here. ProfileForFamily,
                ' however, throws for any family it does not list, so ResolveProfile fails for
                ' them even though Resolve succeeds.
                Case Else
            End Select

            Return p
        End Function

        ''' <summary>
        ''' Maps the kind through CommonEnums.MapKindToFamily and resolves by family. No
        ''' kind-specific personality exists.
        ''' </summary>
        Friend Shared Function Resolve(ByVal kind As CommonEnums.ControlKind) As InteractionPersonalityProfile
            Return Resolve(CommonEnums.MapKindToFamily(kind))
        End Function

        ''' <summary>
        ''' The baseline that Resolve starts from. Its values survive unchanged only for families
        ''' reaching Case Else, and its disabled-fill settings survive for every family except
        ''' Tooltip.
        ''' </summary>
        Private Shared Function BuildDefault() As InteractionPersonalityProfile
            Dim p As New InteractionPersonalityProfile()

            p.Hover = HoverPersonality.AccentSoft
            p.Pressed = PressPersonality.Tactile
            p.Selected = SelectedPersonality.Clear
            p.Focused = FocusPersonality.Sharp

            p.HoverStrength = 0.66F
            p.PressDepth = 0.44F
            p.SelectionStrength = 0.78F
            p.FocusClarity = 0.66F

            ' With DisabledStrength 0.54, ApplyDisabled multiplies the 0.14 baseline by 0.74 +
            ' 0.54 × 0.44 = 0.9776, giving about 0.1369.
            p.DisabledFillEnabled = True
            p.DisabledStrength = 0.54F

            Return p
        End Function

        ''' <summary>
        ''' Builds the family result in two stages: the baseline layer strengths from
        ''' ProfileForFamily, then personality scaling per state. For Input hover the fill is 0.22 ×
        ''' 1.0 (NeutralSoft) × StrengthMul(0.66) = 0.22 × 1.1964 ≈ 0.2632, and the ring is 0.46 ×
        ''' 0.98 × 1.1964 ≈ 0.5393.
        ''' </summary>
        Friend Shared Function ResolveProfile(ByVal fam As CommonEnums.SurfaceFamily) As InteractionProfile
            Dim personality As InteractionPersonalityProfile = Resolve(fam)
            Dim profile As InteractionProfile = ProfileForFamily(fam)

            ' The five Apply steps each touch a different part of the profile, so their order does
            ' not change the result. Each one relies on ByRef to write into this local copy of the
            ' structure.
            ApplyHover(profile, personality)
            ApplyPressed(profile, personality)
            ApplySelected(profile, personality)
            ApplyFocused(profile, personality)
            ' Runs last among the Apply steps and may switch the disabled fill off even though
            ' ProfileForFamily enabled it.
            ApplyDisabled(profile, personality)

            ' Scaling clamps to 0–1 and scales only enabled layers, so this check mainly guards
            ' the baseline and the disabled-fill switch. The source text names the family for the
            ' exception message.
            ValidateProfile(profile, $"ResolveProfile/family={fam}")
            Return profile
        End Function

        ''' <summary>
        ''' Resolves the family profile (personality scaling included) and then applies kind
        ''' overrides. Override values are therefore final strengths and are not scaled by the
        ''' personality; for example, a TextBox hover fill ends at exactly 0.2.
        ''' </summary>
        Friend Shared Function ResolveProfile(ByVal kind As CommonEnums.ControlKind) As InteractionProfile
            Dim profile As InteractionProfile = ResolveProfile(CommonEnums.MapKindToFamily(kind))
            ' Overrides write Strength directly and bypass LayerOn's check. Apart from the
            ' ScrollBar branch they leave Enabled as it was, so a nonzero strength written onto a
            ' layer the family left off is rejected by the next line.
            ApplyKindOverrides(kind, profile)
            ' The second validation catches override values that break the layer invariant, since
            ' the inner ResolveProfile call validated only the family result.
            ValidateProfile(profile, $"ResolveProfile/kind={kind}")
            Return profile
        End Function

        ''' <summary>
        ''' Builds unscaled baseline strengths per family on top of an all-off profile. Every listed
        ''' family except Tooltip also turns on the 0.14 disabled fill. Each CreateFillAndRingState
        ''' or CreateFillOnlyState call validates its strengths at once, so an out-of-range literal
        ''' here throws InvalidOperationException before the final check.
        ''' </summary>
        Private Shared Function ProfileForFamily(ByVal fam As CommonEnums.SurfaceFamily) As InteractionProfile
            Dim p As InteractionProfile = BuildEmptyProfile()

            Select Case fam
                Case CommonEnums.SurfaceFamily.Input
                    p.Hover = CreateFillAndRingState(0.22F, 0.46F)
                    p.Pressed = CreateFillAndRingState(0.2F, 0.36F)
                    p.Selected = CreateFillAndRingState(0.28F, 0.62F)
                    p.Focused = CreateFillAndRingState(0.1F, 0.86F)
                    ApplyDisabledDefaults(p)

                Case CommonEnums.SurfaceFamily.ComboBox
                    p.Hover = CreateFillAndRingState(0.22F, 0.46F)
                    p.Pressed = CreateFillAndRingState(0.2F, 0.36F)
                    p.Selected = CreateFillAndRingState(0.29F, 0.62F)
                    p.Focused = CreateFillAndRingState(0.1F, 0.84F)
                    ApplyDisabledDefaults(p)

                Case CommonEnums.SurfaceFamily.Card, CommonEnums.SurfaceFamily.TopBar, CommonEnums.SurfaceFamily.SelectorItem, CommonEnums.SurfaceFamily.Chart, CommonEnums.SurfaceFamily.Media
                    p.Hover = CreateFillAndRingState(0.2F, 0.36F)
                    p.Pressed = CreateFillAndRingState(DefaultDisabledFillStrength, 0.24F)
                    p.Selected = CreateFillAndRingState(0.26F, 0.52F)
                    p.Focused = CreateFillAndRingState(0.08F, 0.58F)
                    ApplyDisabledDefaults(p)

                ' Hover for this group starts at 1.0 on both layers, so every hover multiplier
                ' above 1.0 clamps to full strength. For ListSurface the factor is 1.1 × (0.84 +
                ' 0.76 × 0.54) ≈ 1.375, giving fill and ring 1.0, while the other states scale
                ' from smaller bases.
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
                     CommonEnums.SurfaceFamily.TileBox,
                     CommonEnums.SurfaceFamily.DataGrid,
                     CommonEnums.SurfaceFamily.PropertyGrid

                    p.Hover = CreateFillAndRingState(1.0F, 1.0F)
                    p.Pressed = CreateFillAndRingState(0.2F, 0.34F)
                    p.Selected = CreateFillAndRingState(0.32F, 0.66F)
                    p.Focused = CreateFillAndRingState(0.11F, 0.66F)
                    ApplyDisabledDefaults(p)

                ' ButtonTal is the only baseline with a hover fill well above its ring (0.42
                ' against 0.18).
                Case CommonEnums.SurfaceFamily.ButtonTal
                    p.Hover = CreateFillAndRingState(0.42F, 0.18F)
                    p.Pressed = CreateFillAndRingState(0.12F, DefaultDisabledFillStrength)
                    p.Selected = CreateFillAndRingState(0.18F, 0.2F)
                    p.Focused = CreateFillAndRingState(0.06F, 0.18F)
                    ApplyDisabledDefaults(p)

                Case CommonEnums.SurfaceFamily.CheckBox
                    p.Hover = CreateFillAndRingState(0.18F, 0.36F)
                    p.Pressed = CreateFillAndRingState(DefaultDisabledFillStrength, 0.3F)
                    p.Selected = CreateFillAndRingState(0.26F, 0.5F)
                    p.Focused = CreateFillAndRingState(0.08F, 0.6F)
                    ApplyDisabledDefaults(p)

                Case CommonEnums.SurfaceFamily.RadioButton
                    p.Hover = CreateFillAndRingState(0.18F, 0.36F)
                    p.Pressed = CreateFillAndRingState(DefaultDisabledFillStrength, 0.3F)
                    p.Selected = CreateFillAndRingState(0.26F, 0.52F)
                    p.Focused = CreateFillAndRingState(0.08F, 0.62F)
                    ApplyDisabledDefaults(p)

                Case CommonEnums.SurfaceFamily.ToggleSwitch
                    p.Hover = CreateFillAndRingState(0.18F, 0.18F)
                    p.Pressed = CreateFillAndRingState(0.22F, 0.18F)
                    p.Selected = CreateFillAndRingState(0.24F, 0.18F)
                    p.Focused = CreateFillAndRingState(0.08F, 0.22F)
                    ApplyDisabledDefaults(p)

                ' A fill-only state leaves the ring off at 0.0. Overrides that write a nonzero
                ' ring strength here without re-enabling the layer would fail validation, which is
                ' why the ScrollBar kind override rebuilds whole states instead.
                Case CommonEnums.SurfaceFamily.ScrollBar
                    p.Hover = CreateFillOnlyState(0.2F)
                    p.Pressed = CreateFillOnlyState(0.18F)
                    p.Selected = CreateFillOnlyState(0.26F)
                    p.Focused = CreateFillOnlyState(0.18F)
                    ApplyDisabledDefaults(p)

                Case CommonEnums.SurfaceFamily.TabStrip
                    p.Hover = CreateFillAndRingState(0.12F, 0.2F)
                    p.Pressed = CreateFillAndRingState(0.08F, DefaultDisabledFillStrength)
                    p.Selected = CreateFillAndRingState(0.16F, 0.26F)
                    p.Focused = CreateFillAndRingState(0.06F, 0.22F)
                    ApplyDisabledDefaults(p)

                Case CommonEnums.SurfaceFamily.TabItem
                    p.Hover = CreateFillAndRingState(0.16F, 0.22F)
                    p.Pressed = CreateFillAndRingState(0.12F, DefaultDisabledFillStrength)
                    p.Selected = CreateFillAndRingState(0.22F, 0.2F)
                    p.Focused = CreateFillAndRingState(0.08F, 0.22F)
                    ApplyDisabledDefaults(p)

                ' Hover, pressed and selected are fill-only, but focus has a ring, so only the
                ' focused state can draw an outline on this family.
                Case CommonEnums.SurfaceFamily.ProgressBar
                    p.Hover = CreateFillOnlyState(0.12F)
                    p.Pressed = CreateFillOnlyState(0.1F)
                    p.Selected = CreateFillOnlyState(0.16F)
                    p.Focused = CreateFillAndRingState(0.04F, 0.18F)
                    ApplyDisabledDefaults(p)

                Case CommonEnums.SurfaceFamily.Toast
                    p.Hover = CreateFillAndRingState(DefaultDisabledFillStrength, 0.28F)
                    p.Pressed = CreateFillAndRingState(0.12F, 0.22F)
                    p.Selected = CreateFillAndRingState(0.18F, 0.34F)
                    p.Focused = CreateFillAndRingState(0.06F, 0.42F)
                    ApplyDisabledDefaults(p)

                Case CommonEnums.SurfaceFamily.PanelShell
                    p.Hover = CreateFillAndRingState(0.18F, 0.36F)
                    p.Pressed = CreateFillAndRingState(DefaultDisabledFillStrength, 0.28F)
                    p.Selected = CreateFillAndRingState(0.24F, 0.48F)
                    p.Focused = CreateFillAndRingState(0.08F, 0.56F)
                    ApplyDisabledDefaults(p)

                Case CommonEnums.SurfaceFamily.GroupBox, CommonEnums.SurfaceFamily.ColorPicker, CommonEnums.SurfaceFamily.ColorPickerPreview, CommonEnums.SurfaceFamily.ColorPickerSVBox, CommonEnums.SurfaceFamily.ColorPickerHueBar, CommonEnums.SurfaceFamily.ColorPickerSlot, CommonEnums.SurfaceFamily.ColorPickerSwatch, CommonEnums.SurfaceFamily.ColorPickerMarker, CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    p.Hover = CreateFillAndRingState(0.16F, 0.24F)
                    p.Pressed = CreateFillAndRingState(0.12F, 0.18F)
                    p.Selected = CreateFillAndRingState(0.2F, 0.3F)
                    p.Focused = CreateFillAndRingState(0.06F, 0.32F)
                    ApplyDisabledDefaults(p)

                ' Everything is off, including the disabled fill, which matches Resolve turning
                ' the Tooltip disabled fill off.
                Case CommonEnums.SurfaceFamily.Tooltip
                    p.Hover = CreateOffState()
                    p.Pressed = CreateOffState()
                    p.Selected = CreateOffState()
                    p.Focused = CreateOffState()
                    p.DisabledFill = LayerOff()

                ' Any family missing from this Select fails here with NotSupportedException.
                ' Adding a SurfaceFamily value therefore needs a case in this method, or
                ' ResolveProfile throws for it.
                Case Else
                    Throw New NotSupportedException($"No interaction profile baseline defined for family: {fam}")
            End Select

            ' The source path, such as "ProfileForFamily/Input", is carried into nested messages
            ' like ".../Hover/Fill".
            ValidateProfile(p, $"ProfileForFamily/{fam}")
            Return p
        End Function

        ''' <summary>
        ''' Replaces strengths for specific kinds after personality scaling, so the values below are
        ''' absolute. Only fields that are assigned change, and a state left out keeps its scaled
        ''' family value; for example, ButtonDravolio keeps its scaled focus fill, and DropDown
        ''' keeps its whole focused state. Kinds in the final Case, and kinds not listed at all,
        ''' pass through unchanged.
        ''' </summary>
        Private Shared Sub ApplyKindOverrides(ByVal kind As CommonEnums.ControlKind, ByRef p As InteractionProfile)
            Select Case kind
                ' TextBox, PasswordBox and NumericInput receive identical values, and SearchBox
                ' differs only by lower ring strengths (0.34/0.36 against 0.38/0.4).
                Case CommonEnums.ControlKind.TextBox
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

                Case CommonEnums.ControlKind.PasswordBox
                    p.Hover.Fill.Strength = 0.2F
                    p.Hover.Ring.Strength = 0.38F
                    p.Pressed.Fill.Strength = 0.22F
                    p.Pressed.Ring.Strength = 0.4F
                    p.Selected.Fill.Strength = 0.22F
                    p.Selected.Ring.Strength = 0.4F
                    p.Focused.Fill.Strength = 0.22F
                    p.Focused.Ring.Strength = 0.4F

                Case CommonEnums.ControlKind.NumericInput
                    p.Hover.Fill.Strength = 0.2F
                    p.Hover.Ring.Strength = 0.38F
                    p.Pressed.Fill.Strength = 0.22F
                    p.Pressed.Ring.Strength = 0.4F
                    p.Selected.Fill.Strength = 0.22F
                    p.Selected.Ring.Strength = 0.4F
                    p.Focused.Fill.Strength = 0.22F
                    p.Focused.Ring.Strength = 0.4F

                Case CommonEnums.ControlKind.ComboBox
                    p.Hover.Fill.Strength = DefaultDisabledFillStrength
                    p.Hover.Ring.Strength = 0.24F
                    p.Pressed.Fill.Strength = 0.2F
                    p.Pressed.Ring.Strength = 0.28F
                    p.Selected.Fill.Strength = 0.3F
                    p.Selected.Ring.Strength = 0.3F
                    p.Focused.Fill.Strength = 0.1F
                    p.Focused.Ring.Strength = 0.3F

                Case CommonEnums.ControlKind.DropDown
                    p.Hover.Fill.Strength = 0.25F
                    p.Hover.Ring.Strength = 0.5F
                    p.Pressed.Fill.Strength = 0.2F
                    p.Pressed.Ring.Strength = 0.36F
                    p.Selected.Fill.Strength = 0.32F
                    p.Selected.Ring.Strength = 0.64F

                ' The rings are set to 0.0 but stay enabled, which ValidateLayer accepts. The ring
                ' is then invisible by strength rather than by being switched off.
                Case CommonEnums.ControlKind.Menu
                    p.Hover.Fill.Strength = 0.4F
                    p.Hover.Ring.Strength = 0.0F
                    p.Pressed.Fill.Strength = 0.16F
                    p.Pressed.Ring.Strength = 0.0F
                    p.Selected.Fill.Strength = DefaultDisabledFillStrength
                    p.Selected.Ring.Strength = 0.0F

                ' The pressed fill (0.7) is set above the selected fill (0.5). The focus ring is
                ' zeroed, but the focus fill keeps its scaled family value.
                Case CommonEnums.ControlKind.ListRow
                    p.Hover.Fill.Strength = 0.3F
                    p.Hover.Ring.Strength = 0.6F
                    p.Pressed.Fill.Strength = 0.7F
                    p.Pressed.Ring.Strength = 0.6F
                    p.Selected.Fill.Strength = 0.5F
                    p.Selected.Ring.Strength = 0.6F
                    p.Focused.Ring.Strength = 0.0F

                ' Both button kinds get near-zero strengths (0.03 to 0.09), overriding the much
                ' larger scaled family values. Their focus fill is not assigned and keeps the
                ' scaled family value.
                Case CommonEnums.ControlKind.ButtonDravolio, CommonEnums.ControlKind.ButtonTal
                    p.Hover.Fill.Strength = 0.03F
                    p.Hover.Ring.Strength = 0.03F
                    p.Pressed.Fill.Strength = 0.09F
                    p.Pressed.Ring.Strength = 0.09F
                    p.Selected.Fill.Strength = 0.09F
                    p.Selected.Ring.Strength = 0.09F
                    p.Focused.Ring.Strength = 0.09F

                ' The selected fill jumps to 0.78 while the selected ring drops to 0.12, and the
                ' focus ring is zeroed but left enabled.
                Case CommonEnums.ControlKind.SelectorItem
                    p.Hover.Fill.Strength = 0.4F
                    p.Hover.Ring.Strength = 0.32F
                    p.Pressed.Fill.Strength = 0.42F
                    p.Pressed.Ring.Strength = 0.32F
                    p.Selected.Fill.Strength = 0.78F
                    p.Selected.Ring.Strength = 0.12F
                    p.Focused.Fill.Strength = 0.12F
                    p.Focused.Ring.Strength = 0.0F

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

                ' The only branch that replaces whole states instead of single strengths. It turns
                ' on both layers for hover and pressed and switches selected and focused fully
                ' off, so the Enabled flags change too. Every new layer is checked inside
                ' CreateState.
                Case CommonEnums.ControlKind.ScrollBar
                    p.Hover = CreateState(LayerOn(0.82F), LayerOn(0.24F))
                    p.Pressed = CreateState(LayerOn(0.64F), LayerOn(0.24F))
                    p.Selected = CreateOffState()
                    p.Focused = CreateOffState()

                ' The hover ring reuses the 0.14 constant, not a disabled-specific value.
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

                Case CommonEnums.ControlKind.PanelShell
                    p.Hover.Fill.Strength = 0.18F
                    p.Hover.Ring.Strength = 0.3F
                    p.Pressed.Fill.Strength = 0.12F
                    p.Pressed.Ring.Strength = 0.24F
                    p.Selected.Fill.Strength = 0.22F
                    p.Selected.Ring.Strength = 0.42F
                    p.Focused.Fill.Strength = 0.08F
                    p.Focused.Ring.Strength = 0.52F

                Case CommonEnums.ControlKind.ContextMenu, CommonEnums.ControlKind.DropDownMenu
                    p.Hover.Fill.Strength = 0.4F
                    p.Hover.Ring.Strength = 0.0F
                    p.Pressed.Fill.Strength = 0.16F
                    p.Pressed.Ring.Strength = 0.0F
                    p.Selected.Fill.Strength = DefaultDisabledFillStrength
                    p.Selected.Ring.Strength = 0.0F

                ' These kinds are listed with no assignments, so they keep the family profile as
                ' scaled, which is the same result as a kind that is not listed.
                Case CommonEnums.ControlKind.Input,
                     CommonEnums.ControlKind.Card,
                     CommonEnums.ControlKind.Fenster,
                     CommonEnums.ControlKind.List,
                     CommonEnums.ControlKind.SelectorItemChip,
                     CommonEnums.ControlKind.ListBox,
                     CommonEnums.ControlKind.GlyphButton,
                     CommonEnums.ControlKind.Label,
                     CommonEnums.ControlKind.PathTextBox,
                     CommonEnums.ControlKind.MultilineTextBox,
                     CommonEnums.ControlKind.FileExplorerSplitter,
                     CommonEnums.ControlKind.OperationProgressBox,
                     CommonEnums.ControlKind.ProgressBar
            End Select
        End Sub

        ''' <summary>
        ''' An off layer always carries exactly 0.0, the only strength ValidateLayer accepts for a
        ''' disabled layer.
        ''' </summary>
        Friend Shared Function LayerOff() As InteractionLayerTuning
            Return New InteractionLayerTuning With {
                .Enabled = False,
                .Strength = 0.0F
            }
        End Function

        ''' <summary>
        ''' Validates at once and throws InvalidOperationException for NaN, infinities, or values
        ''' outside 0–1. The value is stored unchanged, not clamped.
        ''' </summary>
        Friend Shared Function LayerOn(ByVal strength As Single) As InteractionLayerTuning
            ValidateStrength(strength, "LayerOn")
            Return New InteractionLayerTuning With {
                .Enabled = True,
                .Strength = strength
            }
        End Function

        ''' <summary>
        ''' Both layers are checked again here, so a hand-built layer breaking the on/off-strength
        ''' rule fails at construction rather than later.
        ''' </summary>
        Friend Shared Function CreateState(ByVal fill As InteractionLayerTuning, ByVal ring As InteractionLayerTuning) As InteractionStateTuning
            ValidateLayer(fill, "CreateState/Fill")
            ValidateLayer(ring, "CreateState/Ring")

            Return New InteractionStateTuning With {
                .Fill = fill,
                .Ring = ring
            }
        End Function

        ''' <summary>
        ''' The ring is off, so the personality scaling skips it and its strength stays 0.0.
        ''' </summary>
        Friend Shared Function CreateFillOnlyState(ByVal fillStrength As Single) As InteractionStateTuning
            Return CreateState(LayerOn(fillStrength), LayerOff())
        End Function

        ''' <summary>
        ''' The mirror of CreateFillOnlyState: only the ring is on, and the fill stays 0.0.
        ''' </summary>
        Friend Shared Function CreateRingOnlyState(ByVal ringStrength As Single) As InteractionStateTuning
            Return CreateState(LayerOff(), LayerOn(ringStrength))
        End Function

        ''' <summary>
        ''' Both strengths go through LayerOn, so each must already be in 0–1.
        ''' </summary>
        Friend Shared Function CreateFillAndRingState(ByVal fillStrength As Single, ByVal ringStrength As Single) As InteractionStateTuning
            Return CreateState(LayerOn(fillStrength), LayerOn(ringStrength))
        End Function

        ''' <summary>
        ''' A fully inert state: both layers are off at 0.0 and are skipped by every Apply step.
        ''' </summary>
        Friend Shared Function CreateOffState() As InteractionStateTuning
            Return CreateState(LayerOff(), LayerOff())
        End Function

        ''' <summary>
        ''' Combines the style multiplier for each layer with the shared intensity factor. With
        ''' NeutralSoft and HoverStrength 0.54 the fill factor is 1.0 × (0.84 + 0.54 × 0.54) =
        ''' 1.1316, so a 0.2 Card hover fill becomes about 0.2263.
        ''' </summary>
        Private Shared Sub ApplyHover(ByRef profile As InteractionProfile, ByVal personality As InteractionPersonalityProfile)
            Dim hoverFillMul As Single = HoverFillMultiplier(personality.Hover)
            Dim hoverRingMul As Single = HoverRingMultiplier(personality.Hover)
            Dim strengthMul As Single = InteractionPersonalityProfiles.StrengthMul(personality.HoverStrength)

            ' Disabled layers are skipped, so they keep the 0.0 that validation requires.
            ' ScaleStrength would also return 0.0 here, since 0 × anything is 0.
            If profile.Hover.Fill.Enabled Then
                profile.Hover.Fill.Strength = ScaleStrength(profile.Hover.Fill.Strength, hoverFillMul * strengthMul)
            End If

            If profile.Hover.Ring.Enabled Then
                profile.Hover.Ring.Strength = ScaleStrength(profile.Hover.Ring.Strength, hoverRingMul * strengthMul)
            End If
        End Sub

        ''' <summary>
        ''' Flat and Tactile multipliers are below 1.0, so pressed layers usually shrink. For the
        ''' Card pressed fill: 0.14 × 0.64 × (0.84 + 0.3 × 0.54) = 0.14 × 0.64 × 1.002 ≈ 0.0898.
        ''' </summary>
        Private Shared Sub ApplyPressed(ByRef profile As InteractionProfile, ByVal personality As InteractionPersonalityProfile)
            Dim pressFillMul As Single = PressFillMultiplier(personality.Pressed)
            Dim pressRingMul As Single = PressRingMultiplier(personality.Pressed)
            Dim strengthMul As Single = InteractionPersonalityProfiles.StrengthMul(personality.PressDepth)

            If profile.Pressed.Fill.Enabled Then
                profile.Pressed.Fill.Strength = ScaleStrength(profile.Pressed.Fill.Strength, pressFillMul * strengthMul)
            End If

            If profile.Pressed.Ring.Enabled Then
                profile.Pressed.Ring.Strength = ScaleStrength(profile.Pressed.Ring.Strength, pressRingMul * strengthMul)
            End If
        End Sub

        ''' <summary>
        ''' Selected multipliers exceed 1.0, so high baselines can clamp. For ListSurface with
        ''' Assertive and SelectionStrength 0.9, the factor is 1.3 × 1.326 ≈ 1.724 for fill (0.32
        ''' becomes about 0.5516) and 1.34 × 1.326 ≈ 1.777 for ring (0.66 clamps to 1.0).
        ''' </summary>
        Private Shared Sub ApplySelected(ByRef profile As InteractionProfile, ByVal personality As InteractionPersonalityProfile)
            Dim selectedFillMul As Single = SelectedFillMultiplier(personality.Selected)
            Dim selectedRingMul As Single = SelectedRingMultiplier(personality.Selected)
            Dim strengthMul As Single = InteractionPersonalityProfiles.StrengthMul(personality.SelectionStrength)

            If profile.Selected.Fill.Enabled Then
                profile.Selected.Fill.Strength = ScaleStrength(profile.Selected.Fill.Strength, selectedFillMul * strengthMul)
            End If

            If profile.Selected.Ring.Enabled Then
                profile.Selected.Ring.Strength = ScaleStrength(profile.Selected.Ring.Strength, selectedRingMul * strengthMul)
            End If
        End Sub

        ''' <summary>
        ''' For Input, Accessible with FocusClarity 0.94 gives a factor of 1.0 + 0.94 × 0.54 + … =
        ''' 1.3476, so the focus fill becomes 0.1 × 1.08 × 1.3476 ≈ 0.1455 and the ring becomes 0.86
        ''' × 1.2 × 1.3476 ≈ 1.39, which clamps to 1.0.
        ''' </summary>
        Private Shared Sub ApplyFocused(ByRef profile As InteractionProfile, ByVal personality As InteractionPersonalityProfile)
            Dim focusFillMul As Single = FocusFillMultiplier(personality.Focused)
            Dim focusRingMul As Single = FocusRingMultiplier(personality.Focused)
            Dim strengthMul As Single = InteractionPersonalityProfiles.StrengthMul(personality.FocusClarity)

            If profile.Focused.Fill.Enabled Then
                profile.Focused.Fill.Strength = ScaleStrength(profile.Focused.Fill.Strength, focusFillMul * strengthMul)
            End If

            If profile.Focused.Ring.Enabled Then
                profile.Focused.Ring.Strength = ScaleStrength(profile.Focused.Ring.Strength, focusRingMul * strengthMul)
            End If
        End Sub

        ''' <summary>
        ''' Enabled is taken from the personality, not from the baseline, so this step alone decides
        ''' whether the disabled fill is drawn. The multiplier 0.74 + d × 0.44 ranges from 0.74 to
        ''' 1.18 for d clamped to 0–1.
        ''' </summary>
        Private Shared Sub ApplyDisabled(ByRef profile As InteractionProfile, ByVal personality As InteractionPersonalityProfile)
            profile.DisabledFill.Enabled = personality.DisabledFillEnabled
            ' The personality can re-enable a layer the baseline left off; the baseline strength
            ' there is 0.0, so the scaled strength stays 0.0 and still passes validation.
            If profile.DisabledFill.Enabled Then
                profile.DisabledFill.Strength =
                    ScaleStrength(profile.DisabledFill.Strength, 0.74F + (Clamp01(personality.DisabledStrength) * 0.44F))
            Else
                ' Forcing 0.0 keeps the disabled-layer invariant even when the baseline had a
                ' nonzero strength.
                profile.DisabledFill.Strength = 0.0F
            End If
        End Sub

        ''' <summary>
        ''' Sets the disabled fill on at 0.14 for each family that calls it. ApplyDisabled may later
        ''' scale it or turn it off.
        ''' </summary>
        Private Shared Sub ApplyDisabledDefaults(ByRef p As InteractionProfile)
            p.DisabledFill = LayerOn(DefaultDisabledFillStrength)
        End Sub

        ''' <summary>
        ''' Every layer starts off at 0.0, so any state a family does not assign stays inert and
        ''' valid.
        ''' </summary>
        Private Shared Function BuildEmptyProfile() As InteractionProfile
            Return New InteractionProfile With {
                .Hover = CreateOffState(),
                .Pressed = CreateOffState(),
                .Selected = CreateOffState(),
                .Focused = CreateOffState(),
                .DisabledFill = LayerOff()
            }
        End Function

        ''' <summary>
        ''' Checks all eight state layers and the disabled fill, and throws at the first violation.
        ''' The message path names the state and layer.
        ''' </summary>
        Private Shared Sub ValidateProfile(ByVal profile As InteractionProfile, ByVal source As String)
            ValidateState(profile.Hover, $"{source}/Hover")
            ValidateState(profile.Pressed, $"{source}/Pressed")
            ValidateState(profile.Selected, $"{source}/Selected")
            ValidateState(profile.Focused, $"{source}/Focused")
            ValidateLayer(profile.DisabledFill, $"{source}/DisabledFill")
        End Sub

        Private Shared Sub ValidateState(ByVal state As InteractionStateTuning, ByVal source As String)
            ValidateLayer(state.Fill, $"{source}/Fill")
            ValidateLayer(state.Ring, $"{source}/Ring")
        End Sub

        ''' <summary>
        ''' Enabled layers must hold a finite value in 0–1. Disabled layers must hold exactly 0.0,
        ''' and even a tiny nonzero value throws.
        ''' </summary>
        Private Shared Sub ValidateLayer(ByVal layer As InteractionLayerTuning, ByVal source As String)
            If layer.Enabled Then
                ValidateStrength(layer.Strength, source)
            ElseIf layer.Strength <> 0.0F Then
                Throw New InvalidOperationException($"Disabled interaction layer must use 0.0 strength at {source}.")
            End If
        End Sub

        ''' <summary>
        ''' The NaN check is needed because comparisons with NaN are all False, so NaN would
        ''' otherwise pass both range tests. The bounds 0.0 and 1.0 are themselves allowed.
        ''' </summary>
        Private Shared Sub ValidateStrength(ByVal v As Single, ByVal source As String)
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0.0F OrElse v > 1.0F Then
                Throw New InvalidOperationException($"Strength must be finite and between 0.0 and 1.0 at {source}.")
            End If
        End Sub

        ''' <summary>
        ''' Maps NaN and both infinities to 0.0, including positive infinity, so an infinite input
        ''' switches an effect off rather than to full strength.
        ''' </summary>
        Private Shared Function Clamp01(ByVal v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' Clamps the input, treats a negative multiplier as 0, and clamps the product, so the
        ''' result is always a finite value in 0–1 and the Apply steps can never produce a strength
        ''' that ValidateStrength rejects.
        ''' </summary>
        Private Shared Function ScaleStrength(ByVal v As Single, ByVal mul As Single) As Single
            Return Clamp01(Clamp01(v) * Math.Max(0.0F, mul))
        End Function

        ''' <summary>
        ''' A linear map from 0..1 to 0.84..1.38. For example, 0.66 gives 0.84 + 0.3564 = 1.1964,
        ''' and 0 still gives 0.84, so a zero intensity dampens but never removes a layer.
        ''' </summary>
        Private Shared Function StrengthMul(ByVal v As Single) As Single
            v = Clamp01(v)
            Return 0.84F + (v * 0.54F)
        End Function

        ''' <summary>
        ''' Only NeutralSoft leaves the fill unchanged before the intensity factor is applied.
        ''' </summary>
        Private Shared Function HoverFillMultiplier(ByVal personality As HoverPersonality) As Single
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
        ''' NeutralSoft slightly weakens the ring (0.98) while leaving the fill at 1.0, and Crisp
        ''' boosts the ring more than the fill (1.22 against 1.18).
        ''' </summary>
        Private Shared Function HoverRingMultiplier(ByVal personality As HoverPersonality) As Single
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
        ''' All values are below 1.0, so with the intensity factor capped at 1.38 the largest
        ''' pressed fill factor is 0.96 × 1.38 ≈ 1.325, reached by Dense at full depth.
        ''' </summary>
        Private Shared Function PressFillMultiplier(ByVal personality As PressPersonality) As Single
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
        ''' The ring factors are slightly lower than the matching fill factors, so pressed rings
        ''' fade a little more than pressed fills.
        ''' </summary>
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
        ''' Even Calm enlarges the selected fill (1.04), so the selected fill factor is at least
        ''' 1.04 × 0.84 ≈ 0.874.
        ''' </summary>
        Private Shared Function SelectedFillMultiplier(ByVal personality As SelectedPersonality) As Single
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
        ''' The ring factors run slightly above the fill factors, so selected rings reach the 1.0
        ''' clamp sooner than fills.
        ''' </summary>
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
        ''' Sharp nearly preserves the focus fill (0.96), while Subtle reduces it by 18 percent
        ''' before the intensity factor.
        ''' </summary>
        Private Shared Function FocusFillMultiplier(ByVal personality As FocusPersonality) As Single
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
        ''' Accessible's 1.2, combined with a high FocusClarity, pushes most focus rings for the
        ''' Input, CheckBox and RadioButton families close to or at the 1.0 clamp.
        ''' </summary>
        Private Shared Function FocusRingMultiplier(ByVal personality As FocusPersonality) As Single
            Select Case personality
                Case FocusPersonality.Subtle
                    Return 0.88F
                Case FocusPersonality.Sharp
                    Return 1.04F
                Case Else
                    Return 1.2F
            End Select
        End Function
    End Class
End Namespace
