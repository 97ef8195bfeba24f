' Works out how an interactive control's overlay looks for the state flags it currently has. The
' first class reduces a combination of MelneZaState flags to one dominant state. It then reads the
' fill and ring colours for that state from the theme's foundation Interaction layer, and the fill
' and ring strengths from the interaction personality profile for the control kind. The second
' class maps a surface family or control kind to a four-state geometry profile of extra inset
' units, checks that every inset is finite and non-negative, and returns the entry for one state.
' Both classes are stateless, and each call rebuilds its result from scratch.
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.General

    '''<summary>
    ''' Canonical foundation for Interaction Colors.
    ''' 
    ''' Purpose:
    ''' - resolves state-driven interaction fill and ring colors from the theme foundation layer
    ''' - normalizes combined state flags to one dominant visual state
    ''' - provides validated personality-driven strength values for runtime rendering
    ''' 
    ''' Notes:
    ''' - this type owns interaction color and strength resolution only
    ''' - geometry progression is intentionally not resolved here; overlays consume that contract separately
    ''' </summary>
    Friend NotInheritable Class MelneZaStateVisualResolver

        ''' <summary>
        ''' A private constructor with no other instance members, so the class is used only through
        ''' its Shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a fully transparent colour whenever there is nothing to paint, so callers can
        ''' draw the result without a null or enabled check of their own. The kind argument does not
        ''' affect the result here.
        ''' </summary>
        Friend Shared Function ResolveFillColor(theme As IMASAppTheme, kind As CommonEnums.ControlKind, state As MelneZaState, Optional danger As Boolean = False) As SKColor
            ' A missing theme is treated like a theme with no interaction layer: no overlay rather
            ' than an exception.
            If theme Is Nothing Then Return SKColors.Transparent

            ' The colours come from the theme foundation's Interaction section, which is the
            ' single source for every state-driven colour picked below.
            Dim visual = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction
            If visual Is Nothing Then Return SKColors.Transparent

            ' The state is normalized first, so combined flags such as Pressed plus Hovered choose
            ' exactly one branch. Under the priority in NormalizeVisualState, that example takes
            ' Pressed.
            Select Case NormalizeVisualState(state)
                Case MelneZaState.Disabled
                    ' Disabled has no danger variant, so the danger flag has no effect on a
                    ' disabled control.
                    If visual.DisabledFill.Enabled Then Return visual.DisabledFill.Color
                Case MelneZaState.Pressed
                    ' When danger is set, only the danger layer is consulted. If that layer is
                    ' disabled, the code falls through to transparent rather than to the normal
                    ' Pressed colour, and the same holds for the Selected, Focused and Hovered
                    ' branches below.
                    If danger Then
                        If visual.DangerPressed.Fill.Enabled Then Return visual.DangerPressed.Fill.Color
                    Else
                        If visual.Pressed.Fill.Enabled Then Return visual.Pressed.Fill.Color
                    End If
                Case MelneZaState.Selected
                    If danger Then
                        If visual.DangerSelected.Fill.Enabled Then Return visual.DangerSelected.Fill.Color
                    Else
                        If visual.Selected.Fill.Enabled Then Return visual.Selected.Fill.Color
                    End If
                Case MelneZaState.Focused
                    If danger Then
                        If visual.DangerFocused.Fill.Enabled Then Return visual.DangerFocused.Fill.Color
                    Else
                        If visual.Focused.Fill.Enabled Then Return visual.Focused.Fill.Color
                    End If
                Case MelneZaState.Hovered
                    If danger Then
                        If visual.DangerHover.Fill.Enabled Then Return visual.DangerHover.Fill.Color
                    Else
                        If visual.Hover.Fill.Enabled Then Return visual.Hover.Fill.Color
                    End If
            End Select

            ' Reached for None, and for any state whose chosen layer has Enabled set to False.
            Return SKColors.Transparent
        End Function

        ''' <summary>
        ''' Mirrors ResolveFillColor for the outline ring, with the same transparent results for a
        ''' missing theme or a missing interaction layer.
        ''' </summary>
        Friend Shared Function ResolveRingColor(theme As IMASAppTheme, kind As CommonEnums.ControlKind, state As MelneZaState, Optional danger As Boolean = False) As SKColor
            If theme Is Nothing Then Return SKColors.Transparent

            Dim visual = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction
            If visual Is Nothing Then Return SKColors.Transparent

            ' Disabled has no case here, so a disabled control, or one whose flags include
            ' Disabled, always gets a transparent ring.
            Select Case NormalizeVisualState(state)
                Case MelneZaState.Pressed
                    If danger Then
                        If visual.DangerPressed.Ring.Enabled Then Return visual.DangerPressed.Ring.Color
                    Else
                        If visual.Pressed.Ring.Enabled Then Return visual.Pressed.Ring.Color
                    End If
                Case MelneZaState.Selected
                    If danger Then
                        If visual.DangerSelected.Ring.Enabled Then Return visual.DangerSelected.Ring.Color
                    Else
                        If visual.Selected.Ring.Enabled Then Return visual.Selected.Ring.Color
                    End If
                Case MelneZaState.Focused
                    If danger Then
                        If visual.DangerFocused.Ring.Enabled Then Return visual.DangerFocused.Ring.Color
                    Else
                        If visual.Focused.Ring.Enabled Then Return visual.Focused.Ring.Color
                    End If
                Case MelneZaState.Hovered
                    If danger Then
                        If visual.DangerHover.Ring.Enabled Then Return visual.DangerHover.Ring.Color
                    Else
                        If visual.Hover.Ring.Enabled Then Return visual.Hover.Ring.Color
                    End If
            End Select

            ' Covers None, Disabled, and any state whose ring layer is switched off in the theme.
            Return SKColors.Transparent
        End Function

        ''' <summary>
        ''' Strength is chosen by control kind alone, independently of the theme. The result always
        ''' lies in the range 0 to 1, so a renderer can use it directly as an opacity factor.
        ''' </summary>
        Friend Shared Function ResolveFillStrength(kind As CommonEnums.ControlKind, state As MelneZaState) As Single
            Dim normalized As MelneZaState = NormalizeVisualState(state)
            ' The personality profile supplies per-state tuning, each with an Enabled flag and a
            ' raw Strength, which ResolveLayerStrength reduces to a usable value.
            Dim p As InteractionPersonalityProfiles.InteractionProfile = InteractionPersonalityProfiles.ResolveProfile(kind)
            Select Case normalized
                Case MelneZaState.Hovered : Return ResolveLayerStrength(p.Hover.Fill)
                Case MelneZaState.Pressed : Return ResolveLayerStrength(p.Pressed.Fill)
                Case MelneZaState.Selected : Return ResolveLayerStrength(p.Selected.Fill)
                Case MelneZaState.Focused : Return ResolveLayerStrength(p.Focused.Fill)
                ' Disabled uses a separate DisabledFill entry, parallel to the DisabledFill colour
                ' read in ResolveFillColor.
                Case MelneZaState.Disabled : Return ResolveLayerStrength(p.DisabledFill)
                Case Else : Return 0.0F
            End Select
        End Function

        ''' <summary>
        ''' Follows the same pattern as ResolveFillStrength, but for the ring layer.
        ''' </summary>
        Friend Shared Function ResolveRingStrength(kind As CommonEnums.ControlKind, state As MelneZaState) As Single
            Dim normalized As MelneZaState = NormalizeVisualState(state)
            Dim p As InteractionPersonalityProfiles.InteractionProfile = InteractionPersonalityProfiles.ResolveProfile(kind)
            Select Case normalized
                Case MelneZaState.Hovered : Return ResolveLayerStrength(p.Hover.Ring)
                Case MelneZaState.Pressed : Return ResolveLayerStrength(p.Pressed.Ring)
                Case MelneZaState.Selected : Return ResolveLayerStrength(p.Selected.Ring)
                Case MelneZaState.Focused : Return ResolveLayerStrength(p.Focused.Ring)
                ' Disabled and None both fall through to 0, which matches ResolveRingColor
                ' returning transparent for those states.
                Case Else : Return 0.0F
            End Select
        End Function

        ' -----------------------------------------------------------------------------
        ' Normalize combined MelneZaState into one dominant visual state.
        ' Priority chain: Disabled > Pressed > Selected > Focused > Hovered > None.
        ' -----------------------------------------------------------------------------
        Friend Shared Function NormalizeVisualState(state As MelneZaState) As MelneZaState
            ' Checks run from the highest priority down, and the first match wins. For example,
            ' flags Selected, Focused and Hovered together return Selected, and any combination
            ' that includes Disabled returns Disabled.
            If Has(state, MelneZaState.Disabled) Then Return MelneZaState.Disabled
            If Has(state, MelneZaState.Pressed) Then Return MelneZaState.Pressed
            If Has(state, MelneZaState.Selected) Then Return MelneZaState.Selected
            If Has(state, MelneZaState.Focused) Then Return MelneZaState.Focused
            If Has(state, MelneZaState.Hovered) Then Return MelneZaState.Hovered
            Return MelneZaState.None
        End Function

        ''' <summary>
        ''' True only when every bit of state is set in value.
        ''' </summary>
        Private Shared Function Has(value As MelneZaState, state As MelneZaState) As Boolean
            ' Uses a bitwise And, so MelneZaState is expected to be a flags enum whose members are
            ' distinct bits.
            Return (value And state) = state
        End Function

        ''' <summary>
        ''' A disabled layer counts as strength 0, whatever its stored Strength says.
        ''' </summary>
        Private Shared Function ResolveLayerStrength(layer As InteractionPersonalityProfiles.InteractionLayerTuning) As Single
            ' The check happens before clamping, so a switched-off layer with Strength 0.7 still
            ' yields 0.
            If Not layer.Enabled Then Return 0.0F
            Return Clamp01(layer.Strength)
        End Function

        ''' <summary>
        ''' Keeps a strength inside the range 0 to 1. For example, 1.3 becomes 1.0, -0.2 becomes
        ''' 0.0, and 0.45 passes through unchanged.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            ' Non-finite values are mapped to 0 rather than to a bound, so NaN or positive
            ' infinity produce no effect instead of full strength.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

    End Class

    '''<summary>
    ''' Canonical foundation for Interaction Geometry.
    ''' 
    ''' Purpose:
    ''' - defines the semantic overlay shape progression for hover, pressed, selected and focused states
    ''' - resolves family or control-kind specific geometry profiles in design-unit space
    ''' - validates that geometry profiles are complete and use safe non-negative inset values
    ''' 
    ''' Notes:
    ''' - this type contains no rendering logic; overlay painting consumes the resolved profile
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVisualInteractionGeometryProfiles

        ''' <summary>
        ''' Another private constructor, so the class only exposes Shared factory and lookup
        ''' functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' One geometry entry for each interactive state. None and Disabled have no field, because
        ''' ResolveState builds a zero entry for them.
        ''' </summary>
        Friend Structure InteractionGeometryProfile
            Friend Hover As InteractionGeometryStateProfile
            Friend Pressed As InteractionGeometryStateProfile
            Friend Selected As InteractionGeometryStateProfile
            Friend Focused As InteractionGeometryStateProfile
        End Structure

        ''' <summary>
        ''' Holds one state's overlay shape and its extra fill and ring insets, in design units.
        ''' Every creation path in this class requires the insets to be finite and non-negative.
        ''' </summary>
        Friend Structure InteractionGeometryStateProfile
            Friend Shape As DRAVOLIOVisualInteractionOverlayShape
            Friend ExtraFillInsetUnits As Single
            Friend ExtraRingInsetUnits As Single
        End Structure

        ' -----------------------------------------------------------------------------
        ' Resolve the geometry contract by surface family.
        ' Use this overload for Container, Multi-Element and Standalone surfaces.
        ' -----------------------------------------------------------------------------
        Friend Shared Function Resolve(fam As CommonEnums.SurfaceFamily) As InteractionGeometryProfile
            ' ResolveFamilyBaseline throws NotSupportedException for a family that has no
            ' baseline, so this overload never returns a guessed profile.
            Dim profile As InteractionGeometryProfile = ResolveFamilyBaseline(fam)
            ' The source text, such as family=Card, is carried into any validation error message
            ' so the failing profile can be identified.
            ValidateProfile(profile, $"family={fam}")
            Return profile
        End Function

        ' -----------------------------------------------------------------------------
        ' Resolve the geometry contract by control kind.
        ' controlKind-specific overrides, such as ListRow and ToggleSwitch,
        ' always win over the generic family baseline.
        ' -----------------------------------------------------------------------------
        Friend Shared Function Resolve(kind As CommonEnums.ControlKind) As InteractionGeometryProfile
            ' The family baseline is resolved before the kind overrides are applied. A kind whose
            ' mapped family has no baseline therefore throws, even if that kind is listed in one
            ' of the override cases below.
            Dim profile As InteractionGeometryProfile = ResolveFamilyBaseline(CommonEnums.MapKindToFamily(kind))

            ' Any kind not listed here keeps its family baseline unchanged.
            Select Case kind
                Case CommonEnums.ControlKind.ListRow,
                     CommonEnums.ControlKind.TreeRow,
                     CommonEnums.ControlKind.ListViewRow,
                     CommonEnums.ControlKind.ListViewHeader
                    profile = BuildListRowProfile()

                ' These kinds take the regular closed profile, with a pressed fill inset of 0.9
                ' and a ring inset of 0.6, regardless of the baseline their family would give.
                Case CommonEnums.ControlKind.ToggleSwitch,
                     CommonEnums.ControlKind.TreeView,
                     CommonEnums.ControlKind.ListView
                    profile = BuildRegularClosedProfile()
            End Select

            ' Validation runs on the final profile, after any override, so the override builders
            ' are held to the same rules as the baselines.
            ValidateProfile(profile, $"kind={kind}")
            Return profile
        End Function

        ' -----------------------------------------------------------------------------
        ' Resolve one visual state from a family-level geometry contract.
        ' Normalization is handled by ResolveState(profile, state).
        ' -----------------------------------------------------------------------------
        Friend Shared Function ResolveState(fam As CommonEnums.SurfaceFamily, state As MelneZaState) As InteractionGeometryStateProfile
            ' Resolves and validates the whole family profile, then picks out one state. Unknown
            ' families throw before any state is looked at.
            Return ResolveState(Resolve(fam), state)
        End Function

        ' -----------------------------------------------------------------------------
        ' Resolve one visual state from a control-kind geometry contract.
        ' Normalization is handled by ResolveState(profile, state).
        ' -----------------------------------------------------------------------------
        Friend Shared Function ResolveState(kind As CommonEnums.ControlKind, state As MelneZaState) As InteractionGeometryStateProfile
            ' Applies the same sequence as the family overload, including the kind overrides from
            ' Resolve(kind).
            Return ResolveState(Resolve(kind), state)
        End Function

        ' -----------------------------------------------------------------------------
        ' Resolve and normalize one visual state from a complete geometry profile.
        ' Disabled interacts like None and therefore resolves an empty overlay contract.
        ' -----------------------------------------------------------------------------
        Friend Shared Function ResolveState(profile As InteractionGeometryProfile, state As MelneZaState) As InteractionGeometryStateProfile
            ' This uses MelneZaResolver.NormalizeState, not NormalizeVisualState from the
            ' colour resolver. Geometry follows whichever state that call returns, and any value
            ' outside the six cases below throws NotSupportedException.
            Dim normalized As MelneZaState = MelneZaResolver.NormalizeState(state)

            ' Each of the four interactive states returns its profile entry as it stands. For
            ' example, Pressed on a list row gives a fill inset of 0.35 and a ring inset of 0.
            Select Case normalized
                Case MelneZaState.Hovered
                    Return profile.Hover
                Case MelneZaState.Pressed
                    Return profile.Pressed
                Case MelneZaState.Selected
                    Return profile.Selected
                Case MelneZaState.Focused
                    Return profile.Focused
                ' None and Disabled share a fresh closed entry with zero insets, so no extra inset
                ' is applied in those states.
                Case MelneZaState.None,
                     MelneZaState.Disabled
                    Return MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
                ' The exception message reports the numeric value of the state that could not be
                ' mapped.
                Case Else
                    Throw New NotSupportedException($"Unsupported interaction state: {CInt(normalized)}")
            End Select
        End Function

        ' -----------------------------------------------------------------------------
        ' Resolve the family-level geometry baseline.
        ' Keep specific controlKind overrides such as ListRow out of this function.
        ' The resolver must not guess geometry for unknown families.
        ' -----------------------------------------------------------------------------
        Private Shared Function ResolveFamilyBaseline(fam As CommonEnums.SurfaceFamily) As InteractionGeometryProfile
            ' Maps each surface family to one of four builders: regular closed, Tal button, list
            ' row, or none.
            Select Case fam
                Case CommonEnums.SurfaceFamily.Card,
                     CommonEnums.SurfaceFamily.TopBar,
                     CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.Fenster,
                     CommonEnums.SurfaceFamily.DropDown,
                     CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.Chip,
                     CommonEnums.SurfaceFamily.ButtonDravolio,
                     CommonEnums.SurfaceFamily.SegmentedControl,
                     CommonEnums.SurfaceFamily.Input,
                     CommonEnums.SurfaceFamily.ComboBox,
                     CommonEnums.SurfaceFamily.ScrollBar,
                     CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.CheckBox,
                     CommonEnums.SurfaceFamily.RadioButton,
                     CommonEnums.SurfaceFamily.ToggleSwitch,
                     CommonEnums.SurfaceFamily.TabStrip,
                     CommonEnums.SurfaceFamily.Toast,
                     CommonEnums.SurfaceFamily.TabItem,
                     CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.ColorPicker,
                     CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu,
                     CommonEnums.SurfaceFamily.TileBox,
                     CommonEnums.SurfaceFamily.ColorPickerPreview,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerMarker,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate,
                     CommonEnums.SurfaceFamily.PanelShell,
                     CommonEnums.SurfaceFamily.Chart,
                     CommonEnums.SurfaceFamily.Media
                    Return BuildRegularClosedProfile()

                ' Tal buttons use smaller pressed insets than the regular profile: 0.55 for fill
                ' and 0.35 for ring, against 0.9 and 0.6.
                Case CommonEnums.SurfaceFamily.ButtonTal
                    Return BuildTalButtonProfile()

                ' List-like surfaces share the profile that the ListRow kinds get as an override,
                ' so rows look the same whether they are resolved by family or by kind.
                Case CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.Row,
                     CommonEnums.SurfaceFamily.ListBox,
                     CommonEnums.SurfaceFamily.DataGrid,
                     CommonEnums.SurfaceFamily.PropertyGrid
                    Return BuildListRowProfile()

                ' Tooltips get all-zero insets in every state.
                Case CommonEnums.SurfaceFamily.Tooltip
                    Return BuildNoneProfile()

                ' Any family not listed above, including one added to the enum later, throws until
                ' it is given a case here.
                Case Else
                    ' Leave this as a hard guardrail, not a silent style default.
                    Throw New NotSupportedException($"No interaction geometry baseline defined for family: {fam}")
            End Select
        End Function

        ''' <summary>
        ''' Only the Pressed state has non-zero insets: 0.9 units for fill and 0.6 for ring. Hover,
        ''' Selected and Focused all have zero insets.
        ''' </summary>
        Private Shared Function BuildRegularClosedProfile() As InteractionGeometryProfile
            Return New InteractionGeometryProfile With {
                .Hover = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Pressed = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.9F, 0.6F),
                .Selected = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Focused = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            }
        End Function

        ''' <summary>
        ''' Shares the regular profile's shape, with Pressed insets of 0.55 for fill and 0.35 for
        ''' ring.
        ''' </summary>
        Private Shared Function BuildTalButtonProfile() As InteractionGeometryProfile
            Return New InteractionGeometryProfile With {
                .Hover = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Pressed = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.55F, 0.35F),
                .Selected = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Focused = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            }
        End Function

        ''' <summary>
        ''' Pressed adds a 0.35 fill inset and no ring inset, so a row's ring stays in place while
        ''' only its fill moves inward.
        ''' </summary>
        Private Shared Function BuildListRowProfile() As InteractionGeometryProfile
            Return New InteractionGeometryProfile With {
                .Hover = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Pressed = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.35F, 0.0F),
                .Selected = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Focused = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            }
        End Function

        ''' <summary>
        ''' Every state has zero insets. Callers still receive a complete profile, so they never
        ''' need a special case for a missing entry.
        ''' </summary>
        Private Shared Function BuildNoneProfile() As InteractionGeometryProfile
            Return New InteractionGeometryProfile With {
                .Hover = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Pressed = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Selected = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Focused = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            }
        End Function

        ' -----------------------------------------------------------------------------
        ' Build a generic closed-overlay profile from explicit unit insets.
        ' Structured per state and validates the resulting profile before returning it.
        ' -----------------------------------------------------------------------------
        Friend Shared Function BuildClosedUniformProfile(hoverFillUnits As Single,
                                              hoverRingUnits As Single,
                                              pressedFillUnits As Single,
                                              pressedRingUnits As Single,
                                              selectedFillUnits As Single,
                                              selectedRingUnits As Single,
                                              focusedFillUnits As Single,
                                              focusedRingUnits As Single) As InteractionGeometryProfile
            ' Every inset passes through MakeState, so a negative or non-finite argument throws
            ' InvalidOperationException there with a generic message, before ValidateProfile can
            ' add the BuildClosedUniformProfile source path.
            Dim profile As InteractionGeometryProfile

            profile = New InteractionGeometryProfile With {
                .Hover = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, hoverFillUnits, hoverRingUnits),
                .Pressed = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, pressedFillUnits, pressedRingUnits),
                .Selected = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, selectedFillUnits, selectedRingUnits),
                .Focused = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, focusedFillUnits, focusedRingUnits)
            }

            ' Checks all four states, including the Shape field, before the profile is handed out.
            ValidateProfile(profile, "BuildClosedUniformProfile")
            Return profile
        End Function

        ''' <summary>
        ''' Validates each state separately and appends the state name to the source, producing
        ''' messages such as kind=ListRow/Pressed.
        ''' </summary>
        Private Shared Sub ValidateProfile(profile As InteractionGeometryProfile, source As String)
            ValidateState(profile.Hover, $"{source}/Hover")
            ValidateState(profile.Pressed, $"{source}/Pressed")
            ValidateState(profile.Selected, $"{source}/Selected")
            ValidateState(profile.Focused, $"{source}/Focused")
        End Sub

        Private Shared Sub ValidateState(state As InteractionGeometryStateProfile, source As String)
            ' The structure's fields are Friend and can be set directly without MakeState, so an
            ' enum value cast from an arbitrary integer is caught here.
            If Not [Enum].IsDefined(GetType(DRAVOLIOVisualInteractionOverlayShape), state.Shape) Then
                Throw New InvalidOperationException($"Invalid interaction overlay shape at {source}.")
            End If

            ' NaN and infinity are rejected explicitly, because NaN fails every comparison and
            ' would slip past the check for a value below 0.
            If Single.IsNaN(state.ExtraFillInsetUnits) OrElse
               Single.IsInfinity(state.ExtraFillInsetUnits) OrElse
               state.ExtraFillInsetUnits < 0.0F Then
                Throw New InvalidOperationException($"Invalid ExtraFillInsetUnits at {source}.")
            End If

            If Single.IsNaN(state.ExtraRingInsetUnits) OrElse
               Single.IsInfinity(state.ExtraRingInsetUnits) OrElse
               state.ExtraRingInsetUnits < 0.0F Then
                Throw New InvalidOperationException($"Invalid ExtraRingInsetUnits at {source}.")
            End If
        End Sub

        ''' <summary>
        ''' This is the single place where state entries are built, so every inset it stores has
        ''' already passed SafeNonNegative.
        ''' </summary>
        Private Shared Function MakeState(shape As DRAVOLIOVisualInteractionOverlayShape, extraFillInsetUnits As Single, extraRingInsetUnits As Single) As InteractionGeometryStateProfile
            Return New InteractionGeometryStateProfile With {
                .Shape = shape,
                .ExtraFillInsetUnits = SafeNonNegative(extraFillInsetUnits),
                .ExtraRingInsetUnits = SafeNonNegative(extraRingInsetUnits)
            }
        End Function

        ''' <summary>
        ''' Throws instead of clamping, unlike Clamp01 in the colour resolver, so bad geometry units
        ''' surface as an error rather than being silently corrected.
        ''' </summary>
        Private Shared Function SafeNonNegative(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0.0F Then
                Throw New InvalidOperationException("Interaction geometry units must be finite and non-negative.")
            End If
            Return v
        End Function

    End Class

End Namespace
