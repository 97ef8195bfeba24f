' Shared vocabulary the component architecture uses to describe itself: role enums, component
' categories and relation kinds, two bit-flag sets and a numbered render-layer scale. All of it is
' Friend to this assembly and holds no logic. The one interface lets a renderer expose the
' resolved contract it works from.
Namespace JalriRex.Architecture

    Friend Interface IMASContractAwareRenderer
        ReadOnly Property ArchitectureContract As DRAVOLIOResolvedComponentContract
    End Interface

    ''' <summary>
    ''' Error is bracketed because it is a Visual Basic keyword; the member is still named Error and
    ''' has the value 2.
    ''' </summary>
    Friend Enum DRAVOLIOArchitectureValidationSeverity
        Info
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' Bit flags: each member owns one bit from 0 to 26, so capabilities combine with Or and are
    ''' tested with And or HasFlag. None is the empty set, and all 27 bits fit in an Integer.
    ''' </summary>
    <Flags>
    Friend Enum DRAVOLIOCapability
        None = 0
        PointerInput = 1 << 0
        KeyboardInput = 1 << 1
        TextInput = 1 << 2
        Focusable = 1 << 3
        Selectable = 1 << 4
        Toggleable = 1 << 5
        Draggable = 1 << 6
        Scrollable = 1 << 7
        OverlayHost = 1 << 8
        OverlayContent = 1 << 9
        Popup = 1 << 10
        Dialog = 1 << 11
        Navigation = 1 << 12
        Composite = 1 << 13
        Container = 1 << 14
        ListPresentation = 1 << 15
        TreePresentation = 1 << 16
        TilePresentation = 1 << 17
        TextEditing = 1 << 18
        NumericEditing = 1 << 19
        PathEditing = 1 << 20
        SearchEditing = 1 << 21
        PasswordEditing = 1 << 22
        ColorEditing = 1 << 23
        FileBrowsing = 1 << 24
        FilePicking = 1 << 25
        FloatContent = 1 << 26
    End Enum

    Friend Enum DRAVOLIOComponentCategory
        Control
        OverlayContent
        PopupContent
        Shell
        MenuContent
        HostContent
        InternalSurface
        DialogContent
        ToastContent
        TooltipContent
        CompositeContent
        FloatContent
    End Enum

    Friend Enum DRAVOLIOComponentRelationKind
        Unknown
        Contains
        Hosts
        Opens
        Uses
        DependsOn
        ProvidesSurface
        InheritsContract
        CompositeChild
    End Enum

    Friend Enum DRAVOLIOFloatRole
        None
        Popup
        Dialog
        Blocking
        Picker
        Panel
        Menu
        Tooltip
        Flyout
        Explorer
        Toast
    End Enum

    Friend Enum DRAVOLIOFocusRole
        None
        NotFocusable
        Focusable
        FocusScope
        ModalFocusScope
    End Enum

    Friend Enum DRAVOLIOInputRole
        None
        Passive
        PointerOnly
        KeyboardOnly
        PointerAndKeyboard
        TextInput
        RoutedContainer
        IMETextInput
    End Enum

    Friend Enum MelneZaRole
        None
        Passive
        Button
        Input
        Selectable
        Menu
        Overlay
        Scrollable
        Draggable
        Composite
    End Enum

    ''' <summary>
    ''' Nineteen single-bit flags, bits 0 through 18. Paired states such as Enabled and Disabled, or
    ''' Opened and Closed, are separate bits, so each is set and tested on its own.
    ''' </summary>
    <Flags>
    Friend Enum MelneZaState
        None = 0
        Visible = 1 << 0
        Enabled = 1 << 1
        Hovered = 1 << 2
        Pressed = 1 << 3
        Focused = 1 << 4
        Selected = 1 << 5
        Checked = 1 << 6
        Expanded = 1 << 7
        Dragging = 1 << 8
        Editing = 1 << 9
        Busy = 1 << 10
        Loading = 1 << 11
        Invalid = 1 << 12
        [ReadOnlyState] = 1 << 13
        Active = 1 << 14
        Disabled = 1 << 15
        Opened = 1 << 16
        Closed = 1 << 17
        Modal = 1 << 18
    End Enum

    Friend Enum DRAVOLIOMaterialRole
        None
        Control
        Action
        Input
        ListSurface
        Popup
        Shell
        Panel
        Dialog
        Toast
        Tooltip
    End Enum

    Friend Enum DRAVOLIOOverlayRole
        None
        Popup
        Dialog
        Blocking
        Toast
        Tooltip
        ContextMenu
        Menu
        Flyout
    End Enum

    ''' <summary>
    ''' SurfaceFamily, not None, is value 0, so an unset field of this type reads as SurfaceFamily.
    ''' </summary>
    Friend Enum DRAVOLIORadiusRole
        SurfaceFamily
        Capsule
        None
    End Enum

    ''' <summary>
    ''' Background, Surface and Acrylic take the implicit values 1 to 3. The rest sit in explicit
    ''' bands: borders 10–11, shadows 20–21, content 30–33, interaction states 40–44, scroll
    ''' indicators 50, overlay 60–61 and Debug 999. Numeric comparison therefore orders members band
    ''' by band, and a new member can take a free number inside its band.
    ''' </summary>
    Friend Enum DRAVOLIORenderLayer
        None
        Background
        Surface
        Acrylic
        Border = 10
        PremiumBorder = 11
        Shadow = 20
        InnerShadow = 21
        Content = 30
        Text = 31
        Glyph = 32
        Image = 33
        Selection = 40
        Hover = 41
        Pressed = 42
        Focus = 43
        Disabled = 44
        ScrollIndicators = 50
        OverlayDim = 60
        OverlayChrome = 61
        Debug = 999
    End Enum

    Friend Enum DRAVOLIOShadowRole
        None
        Control
        Soft
        Floating
        Popup
        Shell
        Dialog
        Toast
        Tooltip
    End Enum

    Friend Enum JalriRexColorRole
        None
        TextBody
        TextMuted
        TextTitle
        TextOnAccent
        Border
        BorderStrong
        Accent
        AccentSoft
        Danger
        Warning
        Success
        Selection
        Icon
        IconMuted
    End Enum

    Friend Enum JalriRexStateRole
        None
        Passive
        Interactive
        Selectable
        Editable
        Destructive
        Navigation
    End Enum

    Friend Enum JalriRexSurfaceRole
        None
        Control
        Button
        Input
        Panel
        Popup
        Menu
        Dialog
        Shell
        Acrylic
        Overlay
        List
        Toast
        Tooltip
        Header
    End Enum

    Friend Enum DRAVOLIOTypographyRole
        None
        Body
        Caption
        Button
        Menu
        Title
        Header
        Code
    End Enum

End Namespace
