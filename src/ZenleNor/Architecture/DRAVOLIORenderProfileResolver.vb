' Maps a component descriptor's role fields to the conceptual render layers it needs. Resolve
' starts an empty layer set, runs nine Add steps that each read one or a few roles, and wraps the
' set in a profile. Because the set ignores duplicates, several steps can add the same layer
' (FloatingChrome comes from the material, overlay and float roles) and the order of the steps
' does not change the result. Each Select Case throws NotSupportedException for a value it does
' not list, so adding an enum member means updating the matching step here.
Namespace ZenleNor.Architecture
    Friend NotInheritable Class DRAVOLIORenderProfileResolver

        Private Sub New()
        End Sub
        ''' <summary>
        ''' Example: MaterialRole Dialog, ShadowRole Dialog, OverlayRole Dialog, FocusRole
        ''' ModalFocusScope, with no radius, typography, interaction or float role and a non-border
        ''' color role, gives Surface, FloatingChrome, Shadow, Focus and FloatingDim. FloatingChrome
        ''' is added twice but stored once.
        ''' </summary>
        Friend Shared Function Resolve(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIORenderProfile
            If descriptor Is Nothing Then Throw New ArgumentNullException(NameOf(descriptor))

            ' A new set is made on each call, so profiles never share their layers.
            Dim layers As New DRAVOLIORenderLayerSet()

            AddSurfaceLayers(descriptor, layers)
            AddMaterialLayers(descriptor, layers)
            AddShadowLayers(descriptor, layers)
            AddBorderLayers(descriptor, layers)
            AddContentLayers(descriptor, layers)
            AddInteractionLayers(descriptor, layers)
            AddFocusLayers(descriptor, layers)
            AddOverlayLayers(descriptor, layers)
            AddFloatLayers(descriptor, layers)

            Return New DRAVOLIORenderProfile(layers)
        End Function

        Private Shared Sub AddSurfaceLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            'Not all components should render a surface.
            'A surface is rendered when the component has a material role or a theme surface role.
            Dim needsSurface = descriptor.MaterialRole <> DRAVOLIOMaterialRole.None OrElse descriptor.ThemeSurfaceRole <> ZenleNorSurfaceRole.None

            ' When both roles are None no Surface is added, and such a component also fails the
            ' material test for a border in AddBorderLayers.
            If needsSurface Then layers.Add(DRAVOLIORenderLayer.Surface)
        End Sub

        Private Shared Sub AddMaterialLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            ' Body materials add nothing in this step. Only the four floating materials add
            ' FloatingChrome.
            Select Case descriptor.MaterialRole
                Case DRAVOLIOMaterialRole.None, DRAVOLIOMaterialRole.Control, DRAVOLIOMaterialRole.Action, DRAVOLIOMaterialRole.Input, DRAVOLIOMaterialRole.ListSurface, DRAVOLIOMaterialRole.Shell, DRAVOLIOMaterialRole.Panel

                    'Normal body rendered by Surface.
                    'Existing control renderers own their internal material layering.

                Case DRAVOLIOMaterialRole.Popup, DRAVOLIOMaterialRole.Dialog, DRAVOLIOMaterialRole.Toast, DRAVOLIOMaterialRole.Tooltip
                    'Floating material attaches a separate chrome/render surface.

                    layers.Add(DRAVOLIORenderLayer.FloatingChrome)

                Case Else
                    ' A material role not listed above stops resolution with an exception instead
                    ' of giving a profile without that layer.
                    Throw New NotSupportedException("Unsupported material role: " & descriptor.MaterialRole.ToString())
            End Select
        End Sub

        Private Shared Sub AddShadowLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)

            ' Every listed shadow role adds the same single Shadow layer, so the kind of shadow
            ' makes no difference to the profile.
            Select Case descriptor.ShadowRole
                Case DRAVOLIOShadowRole.None
                    Return

                Case DRAVOLIOShadowRole.Control,
                 DRAVOLIOShadowRole.Floating,
                 DRAVOLIOShadowRole.Soft,
                 DRAVOLIOShadowRole.Popup,
                 DRAVOLIOShadowRole.Dialog,
                 DRAVOLIOShadowRole.Toast,
                 DRAVOLIOShadowRole.Tooltip,
                 DRAVOLIOShadowRole.Shell

                    layers.Add(DRAVOLIORenderLayer.Shadow)

                Case Else
                    Throw New NotSupportedException("Unsupported shadow role: " & descriptor.ShadowRole.ToString())
            End Select

        End Sub

        Private Shared Sub AddBorderLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            'Explicit border tokens from the theme color role.
            If descriptor.ThemeColorRole = ZenleNorColorRole.Border OrElse descriptor.ThemeColorRole = ZenleNorColorRole.BorderStrong Then

                ' The early return skips the material test below. A border color role alone is
                ' enough, even when MaterialRole is None.
                layers.Add(DRAVOLIORenderLayer.Border)
                Return
            End If

            'Components with a material, a radius and a surface family also get a border layer.
            If descriptor.MaterialRole <> DRAVOLIOMaterialRole.None AndAlso descriptor.RadiusRole <> DRAVOLIORadiusRole.None AndAlso descriptor.SurfaceFamily <> Values.CommonEnums.SurfaceFamily.None Then
                ' All three roles must be non-None. For example, a Panel material with a radius
                ' role but SurfaceFamily None gets no Border.
                layers.Add(DRAVOLIORenderLayer.Border)
            End If
        End Sub

        Private Shared Sub AddContentLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            'Content rendering is mostly a component-family behavior.
            'This method declares the conceptual layer only when the component uses typographyRole.
            If descriptor.TypographyRole <> DRAVOLIOTypographyRole.None Then
                ' Only the Text layer is declared. What the text contains is left to the
                ' component.
                layers.Add(DRAVOLIORenderLayer.Text)
            End If
        End Sub

        Private Shared Sub AddInteractionLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)

            ' Every listed role gets both Hover and Pressed, Input and Scrollable included.
            ' Floating, None and Passive add no interaction layer.
            Select Case descriptor.InteractionRole
                Case MelneZaRole.Button,
                 MelneZaRole.Input,
                 MelneZaRole.Selectable,
                 MelneZaRole.Menu,
                 MelneZaRole.Scrollable,
                 MelneZaRole.Draggable,
                 MelneZaRole.Composite

                    layers.Add(DRAVOLIORenderLayer.Hover)
                    layers.Add(DRAVOLIORenderLayer.Pressed)

                Case MelneZaRole.Floating
                    Return

                Case MelneZaRole.None, MelneZaRole.Passive
                    Return

                Case Else
                    Throw New NotSupportedException("Unsupported interaction role: " & descriptor.InteractionRole.ToString())
            End Select

        End Sub

        ''' <summary>
        ''' Uses the same focusable roles that contribute Focused in MelneZaStateResolver.
        ''' </summary>
        Private Shared Sub AddFocusLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)

            ' This mapping matches ResolveFocusStates: the roles that give the Focused state are
            ' the ones that get the Focus layer.
            Select Case descriptor.FocusRole
                Case DRAVOLIOFocusRole.None, DRAVOLIOFocusRole.NotFocusable
                    Return

                Case DRAVOLIOFocusRole.Focusable,
                 DRAVOLIOFocusRole.FocusScope,
                 DRAVOLIOFocusRole.ModalFocusScope

                    layers.Add(DRAVOLIORenderLayer.Focus)

                Case Else
                    Throw New NotSupportedException("Unsupported focus role: " & descriptor.FocusRole.ToString())
            End Select

        End Sub

        Private Shared Sub AddOverlayLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            Select Case descriptor.OverlayRole
                Case DRAVOLIOOverlayRole.None
                    Return

                ' Dialog and Blocking overlays add a dim layer as well as chrome. The other
                ' overlays add chrome only.
                Case DRAVOLIOOverlayRole.Dialog, DRAVOLIOOverlayRole.Blocking
                    layers.Add(DRAVOLIORenderLayer.FloatingDim)
                    layers.Add(DRAVOLIORenderLayer.FloatingChrome)

                Case DRAVOLIOOverlayRole.Popup,
                 DRAVOLIOOverlayRole.Toast,
                 DRAVOLIOOverlayRole.Tooltip,
                 DRAVOLIOOverlayRole.ContextMenu,
                 DRAVOLIOOverlayRole.Menu,
                 DRAVOLIOOverlayRole.Flyout

                    layers.Add(DRAVOLIORenderLayer.FloatingChrome)

                Case Else
                    Throw New NotSupportedException("Unsupported overlay role: " & descriptor.OverlayRole.ToString())
            End Select

        End Sub

        Private Shared Sub AddFloatLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)

            ' This follows the overlay split, but Picker, Panel and Explorer are also treated as
            ' dimming.
            Select Case descriptor.FloatRole
                Case DRAVOLIOFloatRole.None
                    Return

                Case DRAVOLIOFloatRole.Dialog, DRAVOLIOFloatRole.Blocking, DRAVOLIOFloatRole.Picker, DRAVOLIOFloatRole.Panel, DRAVOLIOFloatRole.Explorer

                    layers.Add(DRAVOLIORenderLayer.FloatingDim)
                    layers.Add(DRAVOLIORenderLayer.FloatingChrome)

                Case DRAVOLIOFloatRole.Popup,
                 DRAVOLIOFloatRole.Menu,
                 DRAVOLIOFloatRole.Tooltip,
                 DRAVOLIOFloatRole.Flyout,
                 DRAVOLIOFloatRole.Toast

                    layers.Add(DRAVOLIORenderLayer.FloatingChrome)

                Case Else
                    ' A float role not listed above throws, the same as the other steps.
                    Throw New NotSupportedException("Unsupported float role: " & descriptor.FloatRole.ToString())
            End Select

        End Sub

    End Class
End Namespace
