' Derives a capability bit mask for a component descriptor from its input, focus, interaction,
' overlay, float and category roles and its control kind. Resolve ORs together six private
' mappers, and each one starts from None and looks at one aspect. Because the results are only
' ORed, their order does not matter, and a bit reached two ways (Dialog from both an overlay role
' and a category, for example) just merges. ResolveAll applies Resolve to each non-null registry
' entry.
Namespace ZenleNor.Architecture
Friend NotInheritable Class DRAVOLIOCapabilityResolver
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Null registry entries are skipped, so the list can be shorter than the registry. Unlike the
    ''' query methods, this reads the registry without calling
    ''' DRAVOLIOArchitectureRuntime.EnsureValidated.
    ''' </summary>
    Friend Shared Function ResolveAll() As IReadOnlyList(Of DRAVOLIOComponentCapabilities)
        Dim list As New List(Of DRAVOLIOComponentCapabilities)()

        For Each descriptor In DRAVOLIOComponentRegistry.Components
            If descriptor Is Nothing Then Continue For
            list.Add(New DRAVOLIOComponentCapabilities(descriptor.ComponentType, Resolve(descriptor)))
        Next

        Return list
    End Function

    ''' <summary>
    ''' The descriptor must not be null, because every mapper reads its members. Example: InputRole
    ''' TextInput with ControlKind SearchBox yields PointerInput, KeyboardInput, TextInput,
    ''' TextEditing and SearchEditing, which are bits 0, 1, 2, 11 and 14. That gives
    ''' 1+2+4+2048+16384 = 18439.
    ''' </summary>
    Friend Shared Function Resolve(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOCapabilitySet
        Dim result As DRAVOLIOCapability = DRAVOLIOCapability.None
        result = result Or ResolveInputCapabilities(descriptor)
        result = result Or ResolveInteractionCapabilities(descriptor)
        result = result Or ResolveOverlayCapabilities(descriptor)
        result = result Or ResolveCategoryCapabilities(descriptor)
        result = result Or ResolveControlKindCapabilities(descriptor)
        result = result Or ResolveFloatCapabilities(descriptor)
        Return New DRAVOLIOCapabilitySet(result)
    End Function

    ''' <summary>
    ''' The FloatContent bit comes from the category, independent of the role. Picker and Explorer
    ''' both add Dialog on top of their file bit, while Panel and Blocking count as dialog-type.
    ''' Float roles not listed add nothing.
    ''' </summary>
    Private Shared Function ResolveFloatCapabilities(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOCapability
        Dim result As DRAVOLIOCapability = DRAVOLIOCapability.None

        ' Category-level
        If descriptor.Category = DRAVOLIOComponentCategory.FloatContent Then
            result = result Or DRAVOLIOCapability.FloatContent
        End If

        Select Case descriptor.FloatRole
            ' Popup-type float surfaces
            Case DRAVOLIOFloatRole.Popup,
                 DRAVOLIOFloatRole.Menu,
                 DRAVOLIOFloatRole.Flyout
                result = result Or DRAVOLIOCapability.Popup

            ' Dialog-type float surfaces
            Case DRAVOLIOFloatRole.Dialog,
                 DRAVOLIOFloatRole.Blocking,
                 DRAVOLIOFloatRole.Panel
                result = result Or DRAVOLIOCapability.Dialog

            Case DRAVOLIOFloatRole.Picker
                result = result Or DRAVOLIOCapability.Dialog
                result = result Or DRAVOLIOCapability.FilePicking

            Case DRAVOLIOFloatRole.Explorer
                result = result Or DRAVOLIOCapability.Dialog
                result = result Or DRAVOLIOCapability.FileBrowsing
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Text input roles also imply pointer and keyboard input, so Supports(PointerInput) holds for
    ''' text fields. RoutedContainer sets only Container and no input bits. The two focus scope
    ''' roles count as Focusable just like Focusable itself.
    ''' </summary>
    Private Shared Function ResolveInputCapabilities(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOCapability
        Dim result As DRAVOLIOCapability = DRAVOLIOCapability.None

        Select Case descriptor.InputRole
            Case DRAVOLIOInputRole.PointerOnly
                result = result Or DRAVOLIOCapability.PointerInput

            Case DRAVOLIOInputRole.PointerAndKeyboard
                result = result Or DRAVOLIOCapability.PointerInput
                result = result Or DRAVOLIOCapability.KeyboardInput

            Case DRAVOLIOInputRole.TextInput,
                 DRAVOLIOInputRole.IMETextInput
                result = result Or DRAVOLIOCapability.PointerInput
                result = result Or DRAVOLIOCapability.KeyboardInput
                result = result Or DRAVOLIOCapability.TextInput
                result = result Or DRAVOLIOCapability.TextEditing

            Case DRAVOLIOInputRole.RoutedContainer
                result = result Or DRAVOLIOCapability.Container
        End Select

        Select Case descriptor.FocusRole
            Case DRAVOLIOFocusRole.Focusable,
                 DRAVOLIOFocusRole.FocusScope,
                 DRAVOLIOFocusRole.ModalFocusScope
                result = result Or DRAVOLIOCapability.Focusable
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Each listed interaction role maps to exactly one bit, and any other value contributes
    ''' nothing.
    ''' </summary>
    Private Shared Function ResolveInteractionCapabilities(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOCapability
        Dim result As DRAVOLIOCapability = DRAVOLIOCapability.None

        Select Case descriptor.InteractionRole
            Case MelneZaRole.Selectable
                result = result Or DRAVOLIOCapability.Selectable

            Case MelneZaRole.Draggable
                result = result Or DRAVOLIOCapability.Draggable

            Case MelneZaRole.Composite
                result = result Or DRAVOLIOCapability.Composite
        End Select

        Return result
    End Function

    ''' <summary>
    ''' The OverlayContent bit is taken from the category, while the overlay role separately decides
    ''' Popup (ContextMenu included) or Dialog.
    ''' </summary>
    Private Shared Function ResolveOverlayCapabilities(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOCapability
        Dim result As DRAVOLIOCapability = DRAVOLIOCapability.None

        If descriptor.Category = DRAVOLIOComponentCategory.OverlayContent Then
            result = result Or DRAVOLIOCapability.OverlayContent
        End If

        Select Case descriptor.OverlayRole
            Case DRAVOLIOOverlayRole.Popup,
                 DRAVOLIOOverlayRole.ContextMenu,
                 DRAVOLIOOverlayRole.Menu,
                 DRAVOLIOOverlayRole.Flyout
                result = result Or DRAVOLIOCapability.Popup

            Case DRAVOLIOOverlayRole.Dialog,
                 DRAVOLIOOverlayRole.Blocking
                result = result Or DRAVOLIOCapability.Dialog
        End Select

        Return result
    End Function

    ''' <summary>
    ''' The DialogContent category alone is enough to set Dialog, even when no overlay or float role
    ''' says so.
    ''' </summary>
    Private Shared Function ResolveCategoryCapabilities(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOCapability
        Dim result As DRAVOLIOCapability = DRAVOLIOCapability.None

        Select Case descriptor.Category
            Case DRAVOLIOComponentCategory.DialogContent
                result = result Or DRAVOLIOCapability.Dialog
            Case DRAVOLIOComponentCategory.CompositeContent
                result = result Or DRAVOLIOCapability.Composite
        End Select

        Return result
    End Function

    ''' <summary>
    ''' A null ControlKind gives None. List-like kinds set three bits at once: Selectable (16),
    ''' Scrollable (4194304) and ListPresentation (131072), which is 4325392. TreeView and TileBox
    ''' get only their presentation bit.
    ''' </summary>
    Private Shared Function ResolveControlKindCapabilities(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOCapability
        If Not descriptor.ControlKind.HasValue Then
            Return DRAVOLIOCapability.None
        End If

        Select Case descriptor.ControlKind.Value
            Case Values.CommonEnums.ControlKind.ListBox,
                 Values.CommonEnums.ControlKind.ListView,
                 Values.CommonEnums.ControlKind.DataGrid
                Return DRAVOLIOCapability.Selectable Or DRAVOLIOCapability.Scrollable Or DRAVOLIOCapability.ListPresentation

            Case Values.CommonEnums.ControlKind.TreeView
                Return DRAVOLIOCapability.TreePresentation

            Case Values.CommonEnums.ControlKind.TileBox
                Return DRAVOLIOCapability.TilePresentation

            Case Values.CommonEnums.ControlKind.ColorPicker
                Return DRAVOLIOCapability.ColorEditing

            Case Values.CommonEnums.ControlKind.NumericInput
                Return DRAVOLIOCapability.NumericEditing

            Case Values.CommonEnums.ControlKind.PathTextBox,
                 Values.CommonEnums.ControlKind.PathDisplayBox
                Return DRAVOLIOCapability.PathEditing

            Case Values.CommonEnums.ControlKind.SearchBox
                Return DRAVOLIOCapability.SearchEditing

            Case Values.CommonEnums.ControlKind.PasswordBox
                Return DRAVOLIOCapability.PasswordEditing

            Case Else
                Return DRAVOLIOCapability.None
        End Select
    End Function

End Class
End Namespace
