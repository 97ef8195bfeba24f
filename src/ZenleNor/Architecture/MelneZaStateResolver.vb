' Works out which interaction states a component may show from its descriptor's roles. Resolve
' starts with Visible, adds Enabled and Disabled for any interaction role except None, then ORs in
' the flags from the input, focus, interaction, overlay and float roles. ResolveAll does this for
' each non-null registry descriptor and pairs the result with the component type. MelneZaResolver
' uses the result as a descriptor's set of allowed states. Each role helper throws
' NotSupportedException for a value it does not list, so new enum members must be added here as
' well.
Namespace ZenleNor.Architecture
    Friend NotInheritable Class MelneZaStateResolver
        Private Sub New()
        End Sub

        Friend Shared Function ResolveAll() As IReadOnlyList(Of DRAVOLIOComponentStateSnapshot)
            ' A new list is made on each call, so callers do not share snapshots between calls.
            Dim result As New List(Of DRAVOLIOComponentStateSnapshot)()

            For Each descriptor In DRAVOLIOComponentRegistry.Components
                ' Null entries are skipped, so the snapshot count can be smaller than the registry
                ' count.
                If descriptor Is Nothing Then Continue For

                result.Add(New DRAVOLIOComponentStateSnapshot(descriptor.ComponentType, Resolve(descriptor)))
            Next

            Return result
        End Function

        ''' <summary>
        ''' Visible is always present. Enabled and Disabled are added for every role except None,
        ''' Passive included. The union makes overlapping contributions harmless. For example,
        ''' Button with PointerAndKeyboard and Focusable gives Visible, Enabled, Disabled,
        ''' Hovered, Pressed and Focused.
        ''' </summary>
        Friend Shared Function Resolve(descriptor As DRAVOLIOComponentDescriptor) As MelneZaStateSet
            If descriptor Is Nothing Then Throw New ArgumentNullException(NameOf(descriptor))
            Dim states = MelneZaState.Visible
            If descriptor.InteractionRole <> MelneZaRole.None Then
                states = states Or MelneZaState.Enabled Or MelneZaState.Disabled
            End If

            ' Each helper returns flags that are combined by OR, so the helpers can run in any
            ' order and overlapping flags do no harm.
            states = states Or ResolveInputStates(descriptor)
            states = states Or ResolveFocusStates(descriptor)
            states = states Or ResolveRoleStates(descriptor)
            states = states Or ResolveOverlayStates(descriptor)
            states = states Or ResolveFloatStates(descriptor)
            Return New MelneZaStateSet(states)
        End Function

        Private Shared Function ResolveInputStates(descriptor As DRAVOLIOComponentDescriptor) As MelneZaState
            Select Case descriptor.InputRole
                ' Pointer and text input add Hovered. KeyboardOnly and RoutedContainer add
                ' nothing.
                Case DRAVOLIOInputRole.PointerOnly, DRAVOLIOInputRole.PointerAndKeyboard, DRAVOLIOInputRole.TextInput, DRAVOLIOInputRole.IMETextInput
                    Return MelneZaState.Hovered
                Case DRAVOLIOInputRole.None, DRAVOLIOInputRole.Passive, DRAVOLIOInputRole.KeyboardOnly, DRAVOLIOInputRole.RoutedContainer
                    Return MelneZaState.None
                Case Else
                    Throw New NotSupportedException("Unsupported input role: " & descriptor.InputRole.ToString())
            End Select
        End Function
        ''' <summary>
        ''' Only Focusable, FocusScope and ModalFocusScope contribute Focused.
        ''' </summary>
        Private Shared Function ResolveFocusStates(descriptor As DRAVOLIOComponentDescriptor) As MelneZaState
            Select Case descriptor.FocusRole
                Case DRAVOLIOFocusRole.None, DRAVOLIOFocusRole.NotFocusable
                    Return MelneZaState.None
                ' These three roles add Focused, the same roles that get the Focus render layer.
                Case DRAVOLIOFocusRole.Focusable, DRAVOLIOFocusRole.FocusScope, DRAVOLIOFocusRole.ModalFocusScope
                    Return MelneZaState.Focused
                Case Else
                    Throw New NotSupportedException("Unsupported focus role: " & descriptor.FocusRole.ToString())
            End Select
        End Function
        Private Shared Function ResolveRoleStates(descriptor As DRAVOLIOComponentDescriptor) As MelneZaState
            ' Some roles add flags on their own. For example, Input adds Focused even when
            ' FocusRole is NotFocusable, and Button adds Hovered even with a KeyboardOnly input
            ' role.
            Select Case descriptor.InteractionRole
                Case MelneZaRole.None, MelneZaRole.Passive
                    Return MelneZaState.None
                Case MelneZaRole.Button
                    Return MelneZaState.Hovered Or MelneZaState.Pressed
                Case MelneZaRole.Input
                    Return MelneZaState.Hovered Or MelneZaState.Focused Or MelneZaState.Editing
                Case MelneZaRole.Selectable
                    Return MelneZaState.Hovered Or MelneZaState.Pressed Or MelneZaState.Selected Or MelneZaState.Checked
                Case MelneZaRole.Menu
                    Return MelneZaState.Hovered Or MelneZaState.Pressed Or MelneZaState.Selected Or MelneZaState.Opened
                Case MelneZaRole.Floating
                    ' Floating adds only Opened and Closed, so it has no Hovered or Pressed unless
                    ' another role supplies them.
                    Return MelneZaState.Opened Or MelneZaState.Closed
                Case MelneZaRole.Scrollable, MelneZaRole.Draggable
                    ' Scrollable and Draggable share one mapping that includes Dragging.
                    Return MelneZaState.Hovered Or MelneZaState.Pressed Or MelneZaState.Dragging
                Case MelneZaRole.Composite
                    ' Composite combines the most flags of any role and is the only one that adds
                    ' Active.
                    Return MelneZaState.Hovered Or MelneZaState.Pressed Or MelneZaState.Focused Or MelneZaState.Selected Or MelneZaState.Active
                Case Else
                    Throw New NotSupportedException("Unsupported interaction role: " & descriptor.InteractionRole.ToString())
            End Select
        End Function

        Private Shared Function ResolveOverlayStates(descriptor As DRAVOLIOComponentDescriptor) As MelneZaState
            Select Case descriptor.OverlayRole
                Case DRAVOLIOOverlayRole.None
                    Return MelneZaState.None
                Case DRAVOLIOOverlayRole.Dialog, DRAVOLIOOverlayRole.Blocking
                    ' Dialog and Blocking overlays also add Modal, the same overlays that get the
                    ' FloatingDim layer.
                    Return MelneZaState.Opened Or MelneZaState.Closed Or MelneZaState.Modal
                Case DRAVOLIOOverlayRole.Popup, DRAVOLIOOverlayRole.Toast, DRAVOLIOOverlayRole.Tooltip, DRAVOLIOOverlayRole.ContextMenu, DRAVOLIOOverlayRole.Menu, DRAVOLIOOverlayRole.Flyout
                    Return MelneZaState.Opened Or MelneZaState.Closed
                Case Else
                    Throw New NotSupportedException("Unsupported overlay role: " & descriptor.OverlayRole.ToString())
            End Select
        End Function

        Private Shared Function ResolveFloatStates(descriptor As DRAVOLIOComponentDescriptor) As MelneZaState
            Select Case descriptor.FloatRole
                Case DRAVOLIOFloatRole.None
                    Return MelneZaState.None
                Case DRAVOLIOFloatRole.Dialog, DRAVOLIOFloatRole.Blocking, DRAVOLIOFloatRole.Picker, DRAVOLIOFloatRole.Panel, DRAVOLIOFloatRole.Explorer
                    ' Picker, Panel and Explorer floats are modal here as well as dimming, unlike
                    ' the overlay mapping, which has no such values.
                    Return MelneZaState.Opened Or MelneZaState.Closed Or MelneZaState.Modal

                Case DRAVOLIOFloatRole.Popup, DRAVOLIOFloatRole.Menu, DRAVOLIOFloatRole.Tooltip, DRAVOLIOFloatRole.Flyout, DRAVOLIOFloatRole.Toast
                    ' These non-modal floats add only Opened and Closed.
                    Return MelneZaState.Opened Or MelneZaState.Closed

                Case Else
                    Throw New NotSupportedException("Unsupported float role: " & descriptor.FloatRole.ToString())
            End Select
        End Function
    End Class
End Namespace
