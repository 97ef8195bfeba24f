' Maps a surface family or control kind to per-state overlay geometry: a shape plus extra fill and
' ring insets for the hover, pressed, selected and focused states. Resolve picks a family baseline
' from a fixed set of builder functions. The kind overload then swaps in a row or regular profile
' for a few kinds, and both overloads validate the result before returning it. ResolveState
' reduces a flag combination with MelneZaResolver.NormalizeState and returns one of the four
' entries, or a zero-inset closed state for none and disabled. Every builder goes through
' MakeState, so invalid inset values throw at construction, before ValidateProfile sees them.
Imports JalriRex.Architecture
Imports JalriRex.Values

Namespace JalriRex.General
    Friend NotInheritable Class InteractionGeometryProfiles

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Geometry for one interaction state. Every builder here sets the inset fields through
        ''' MakeState, and ValidateState requires them to be finite and non-negative.
        ''' </summary>
        Friend Structure InteractionGeometryStateProfile
            Public Shape As InteractionOverlayShape
            Public ExtraFillInsetUnits As Single
            Public ExtraRingInsetUnits As Single
        End Structure

        ''' <summary>
        ''' Holds one state profile per interaction state. There is no entry for none or disabled;
        ''' ResolveState answers those with a fixed zero-inset closed state.
        ''' </summary>
        Friend Structure InteractionGeometryProfile
            Public Hover As InteractionGeometryStateProfile
            Public Pressed As InteractionGeometryStateProfile
            Public Selected As InteractionGeometryStateProfile
            Public Focused As InteractionGeometryStateProfile
        End Structure

        ''' <summary>
        ''' Returns the family baseline unchanged after validation. A family not listed in
        ''' ResolveFamilyBaseline throws NotSupportedException.
        ''' </summary>
        Friend Shared Function Resolve(fam As CommonEnums.SurfaceFamily) As InteractionGeometryProfile
            Dim profile = ResolveFamilyBaseline(fam)
            ValidateProfile(profile, $"family={fam}")
            Return profile
        End Function

        Friend Shared Function Resolve(kind As CommonEnums.ControlKind) As InteractionGeometryProfile
            ' The family baseline is resolved first, so the family mapped from the kind must have
            ' a baseline even when the kind is replaced below. Otherwise NotSupportedException is
            ' thrown before the override is reached.
            Dim profile = ResolveFamilyBaseline(CommonEnums.MapKindToFamily(kind))

            ' Kinds not listed keep their family baseline. For example, ListViewHeader gets the
            ' row profile, whose pressed state insets the fill by 0.35 and the ring by 0.
            Select Case kind
                Case CommonEnums.ControlKind.ListRow,
                     CommonEnums.ControlKind.TreeRow,
                     CommonEnums.ControlKind.ListViewRow,
                     CommonEnums.ControlKind.ListViewHeader
                    profile = BuildListRowProfile()

                ' ToggleSwitch, TreeView and ListView all get the regular profile, whatever their
                ' mapped family would have given.
                Case CommonEnums.ControlKind.ToggleSwitch
                    profile = BuildRegularClosedProfile()

                Case CommonEnums.ControlKind.TreeView,
                     CommonEnums.ControlKind.ListView
                    profile = BuildRegularClosedProfile()

            End Select

            ' The source tag makes a failure name both the kind and the state, such as
            ' kind=ListRow/Pressed.
            ValidateProfile(profile, $"kind={kind}")
            Return profile
        End Function

        ''' <summary>
        ''' These convenience overloads resolve and validate the full profile, then pick one state.
        ''' The whole profile is rebuilt on every call.
        ''' </summary>
        Friend Shared Function ResolveState(fam As CommonEnums.SurfaceFamily,
                                            state As MelneZaState) As InteractionGeometryStateProfile
            Return ResolveState(Resolve(fam), state)
        End Function

        Friend Shared Function ResolveState(kind As CommonEnums.ControlKind,
                                            state As MelneZaState) As InteractionGeometryStateProfile
            Return ResolveState(Resolve(kind), state)
        End Function

        Friend Shared Function ResolveState(profile As InteractionGeometryProfile,
                                            state As MelneZaState) As InteractionGeometryStateProfile
            ' This uses MelneZaResolver.NormalizeState, not
            ' InteractionStateVisuals.NormalizeVisualState. Geometry and colour pick the same
            ' state only while both reduce flags the same way.
            Dim n = MelneZaResolver.NormalizeState(state)

            ' Only the five single values listed here are matched. Any other value returned by the
            ' normalizer throws NotSupportedException.
            Select Case n
                Case MelneZaState.Hovered : Return profile.Hover
                Case MelneZaState.Pressed : Return profile.Pressed
                Case MelneZaState.Selected : Return profile.Selected
                Case MelneZaState.Focused : Return profile.Focused
                ' None and disabled ignore the profile and return a closed shape with zero insets.
                ' A disabled control therefore gets no extra inset, even when the profile defines
                ' a pressed inset.
                Case MelneZaState.None, MelneZaState.Disabled
                    Return MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F)
                Case Else
                    Throw New NotSupportedException($"Unsupported interaction state: {CInt(n)}")
            End Select
        End Function

        ''' <summary>
        ''' Families are grouped onto one builder each. Any family not listed throws
        ''' NotSupportedException rather than falling back to a default profile.
        ''' </summary>
        Private Shared Function ResolveFamilyBaseline(fam As CommonEnums.SurfaceFamily) As InteractionGeometryProfile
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
                     CType(10, CommonEnums.SurfaceFamily),
                     CType(11, CommonEnums.SurfaceFamily),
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
                     CommonEnums.SurfaceFamily.PreviewCard,
                     CommonEnums.SurfaceFamily.ColorPickerPreview,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerMarker,
                     CommonEnums.SurfaceFamily.PreviewCardViewport,
                     CommonEnums.SurfaceFamily.PreviewCardToolbar,
                     CommonEnums.SurfaceFamily.PreviewCardToolbarButton,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate,
                     CommonEnums.SurfaceFamily.PanelShell
                    Return BuildRegularClosedProfile()

                Case CommonEnums.SurfaceFamily.ButtonTal
                    Return BuildTalButtonProfile()

                Case CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.Row,
                     CommonEnums.SurfaceFamily.ListBox
                    Return BuildListRowProfile()

                ' Tooltip gets zero insets in every state.
                Case CommonEnums.SurfaceFamily.Tooltip
                    Return BuildNoneProfile()

                Case Else
                    Throw New NotSupportedException($"No interaction geometry baseline defined for family: {fam}")
            End Select
        End Function

        ''' <summary>
        ''' Only the pressed state is non-zero here, with a fill inset of 0.9 and a ring inset of
        ''' 0.6. These are the largest pressed insets among the fixed profiles.
        ''' </summary>
        Private Shared Function BuildRegularClosedProfile() As InteractionGeometryProfile
            Return New InteractionGeometryProfile With {
                .Hover = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Pressed = MakeState(InteractionOverlayShape.Closed, 0.9F, 0.6F),
                .Selected = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Focused = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F)
            }
        End Function

        ''' <summary>
        ''' Matches the regular profile except for a smaller pressed inset: 0.55 for the fill and
        ''' 0.35 for the ring.
        ''' </summary>
        Private Shared Function BuildTalButtonProfile() As InteractionGeometryProfile
            Return New InteractionGeometryProfile With {
                .Hover = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Pressed = MakeState(InteractionOverlayShape.Closed, 0.55F, 0.35F),
                .Selected = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Focused = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F)
            }
        End Function

        ''' <summary>
        ''' Pressed insets only the fill, by 0.35. The ring inset stays 0 in every state.
        ''' </summary>
        Private Shared Function BuildListRowProfile() As InteractionGeometryProfile
            Return New InteractionGeometryProfile With {
                .Hover = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Pressed = MakeState(InteractionOverlayShape.Closed, 0.35F, 0.0F),
                .Selected = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Focused = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F)
            }
        End Function

        Private Shared Function BuildNoneProfile() As InteractionGeometryProfile
            Return New InteractionGeometryProfile With {
                .Hover = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Pressed = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Selected = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F),
                .Focused = MakeState(InteractionOverlayShape.Closed, 0.0F, 0.0F)
            }
        End Function

        ''' <summary>
        ''' Builds a caller-tuned profile with the closed shape in all four states. A negative, NaN
        ''' or infinite argument throws from SafeNonNegative inside MakeState with its generic
        ''' message. The ValidateProfile call below, tagged BuildClosedUniformProfile, therefore
        ''' only runs on values that have already passed that check.
        ''' </summary>
        Friend Shared Function BuildClosedUniformProfile(hoverFillUnits As Single,
                                                        hoverRingUnits As Single,
                                                        pressedFillUnits As Single,
                                                        pressedRingUnits As Single,
                                                        selectedFillUnits As Single,
                                                        selectedRingUnits As Single,
                                                        focusedFillUnits As Single,
                                                        focusedRingUnits As Single) As InteractionGeometryProfile
            Dim profile As New InteractionGeometryProfile With {
                .Hover = MakeState(InteractionOverlayShape.Closed, hoverFillUnits, hoverRingUnits),
                .Pressed = MakeState(InteractionOverlayShape.Closed, pressedFillUnits, pressedRingUnits),
                .Selected = MakeState(InteractionOverlayShape.Closed, selectedFillUnits, selectedRingUnits),
                .Focused = MakeState(InteractionOverlayShape.Closed, focusedFillUnits, focusedRingUnits)
            }

            ValidateProfile(profile, "BuildClosedUniformProfile")

            Return profile
        End Function

        ''' <summary>
        ''' Checks the states in a fixed order from hover to focused, so the first invalid state in
        ''' that order is the one reported.
        ''' </summary>
        Private Shared Sub ValidateProfile(profile As InteractionGeometryProfile, source As String)
            ValidateState(profile.Hover, $"{source}/Hover")
            ValidateState(profile.Pressed, $"{source}/Pressed")
            ValidateState(profile.Selected, $"{source}/Selected")
            ValidateState(profile.Focused, $"{source}/Focused")
        End Sub

        Private Shared Sub ValidateState(state As InteractionGeometryStateProfile, source As String)
            ' Enum.IsDefined rejects a shape value outside the declared members. This is the only
            ' check that MakeState does not also perform.
            If Not [Enum].IsDefined(GetType(InteractionOverlayShape), state.Shape) Then
                Throw New System.InvalidOperationException($"Invalid interaction overlay shape at {source}.")
            End If

            ' The NaN test is needed because comparisons with NaN are always false, so the v < 0
            ' test alone would let NaN through.
            If Single.IsNaN(state.ExtraFillInsetUnits) OrElse
               Single.IsInfinity(state.ExtraFillInsetUnits) OrElse
               state.ExtraFillInsetUnits < 0 Then
                Throw New System.InvalidOperationException($"Invalid ExtraFillInsetUnits at {source}.")
            End If

            If Single.IsNaN(state.ExtraRingInsetUnits) OrElse
               Single.IsInfinity(state.ExtraRingInsetUnits) OrElse
               state.ExtraRingInsetUnits < 0 Then
                Throw New System.InvalidOperationException($"Invalid ExtraRingInsetUnits at {source}.")
            End If
        End Sub

        ''' <summary>
        ''' The shape is passed through unchecked; only the two insets are checked here. Any
        ''' rejection throws immediately inside the builder that called it.
        ''' </summary>
        Private Shared Function MakeState(shape As InteractionOverlayShape,
                                          extraFillInsetUnits As Single,
                                          extraRingInsetUnits As Single) As InteractionGeometryStateProfile
            Return New InteractionGeometryStateProfile With {
                .Shape = shape,
                .ExtraFillInsetUnits = SafeNonNegative(extraFillInsetUnits),
                .ExtraRingInsetUnits = SafeNonNegative(extraRingInsetUnits)
            }
        End Function

        ''' <summary>
        ''' Returns its argument unchanged. It rejects bad values rather than clamping them, so -0.1
        ''' throws instead of becoming 0.
        ''' </summary>
        Private Shared Function SafeNonNegative(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0 Then Throw New InvalidOperationException("Interaction geometry units must be finite and non-negative.")
            Return v
        End Function

    End Class
End Namespace
