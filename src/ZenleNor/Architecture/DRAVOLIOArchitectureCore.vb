Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports SkiaSharp

Namespace ZenleNor.Architecture

''' <summary>
''' Combine capabilities with Or and test them with And; None (0) is the empty set. Bits 0 to 26 are
''' in use, which leaves bits 27 to 30 free below the Integer sign bit.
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


''' <summary>
''' Control is first and therefore 0, so an unassigned category reads Control.
''' </summary>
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
    ''' <summary>
    ''' The media provider registers media viewers as Control; Media names that same category.
    ''' </summary>
    Media = Control
End Enum

' canonical overlay role for popup/menu/dialog/flyout/toast-style transient surfaces.
Friend Enum DRAVOLIOOverlayRole
    None = 0
    Popup
    Dialog
    Blocking
    Toast
    Tooltip
    ContextMenu
    Menu
    Flyout
    InlineHint
End Enum

''' <summary>
''' This enum shares member names with DRAVOLIOOverlayRole but not their numbers. A direct cast of
''' OverlayRole.Toast (4) gives FloatRole.Picker.
''' </summary>
Friend Enum DRAVOLIOFloatRole
    None = 0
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


' canonical focus carrier role for top-down keyboard admission and trap policy.
Friend Enum DRAVOLIOFocusRole
    ''' <summary>
    ''' None (0) is a separate value from NotFocusable (1), so an unset role does not equal
    ''' NotFocusable.
    ''' </summary>
    None = 0
    NotFocusable
    Focusable
    FocusScope
    ModalFocusScope
End Enum

' canonical input admission role for a resolved component contract.
Friend Enum DRAVOLIOInputRole
    None = 0
    Passive
    PointerOnly
    KeyboardOnly
    PointerAndKeyboard
    TextInput
    RoutedContainer
    IMETextInput
End Enum

Friend Enum MelneZaRole
    None = 0
    Passive
    Button
    Input
    Selectable
    Menu
    Floating
    Scrollable
    Draggable
    Composite
End Enum

''' <summary>
''' Each state is its own bit. Enabled and Disabled are separate bits, as are Opened and Closed, and
''' the enum itself does not keep either pair exclusive. The highest bit in use is 18.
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
    ReadOnlyState = 1 << 13
    Active = 1 << 14
    Disabled = 1 << 15
    Opened = 1 << 16
    Closed = 1 << 17
    Modal = 1 << 18
    ''' <summary>
    ''' No interaction state set, the same value as None.
    ''' </summary>
    Normal = None
End Enum

Friend Enum DRAVOLIOMaterialRole
    None = 0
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

Friend Enum ZenleNorColorRole
    None = 0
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

Friend Enum ZenleNorStateRole
    None = 0
    Passive
    Interactive
    Selectable
    Editable
    Destructive
    Navigation
End Enum

''' <summary>
''' These numbers differ from DRAVOLIOMaterialRole (Dialog is 7 here and 8 there), so casting
''' between the two shifts the roles.
''' </summary>
Friend Enum ZenleNorSurfaceRole
    None = 0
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

''' <summary>
''' SurfaceFamily is 0, so an unassigned radius role reads SurfaceFamily, not None (2).
''' </summary>
Friend Enum DRAVOLIORadiusRole
    SurfaceFamily = 0
    Capsule
    None
    ''' <summary>
    ''' The default radius role, the same value as SurfaceFamily.
    ''' </summary>
    [Default] = SurfaceFamily
End Enum


''' <summary>
''' Values are grouped by tens with gaps, so a layer can be added inside a group without
''' renumbering. Debug at 999 is above every other value.
''' </summary>
Friend Enum DRAVOLIORenderLayer
    None = 0
    Background = 1
    Surface = 2
    Acrylic = 3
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
    FloatingDim = 60
    FloatingChrome = 61
    Debug = 999
End Enum

Friend Enum DRAVOLIOShadowRole
    None = 0
    Control
    Soft
    Floating
    Popup
    Shell
    Dialog
    Toast
    Tooltip
End Enum

Friend Enum DRAVOLIOTypographyRole
    None = 0
    Body
    Caption
    Button
    Menu
    Title
    Header
    Code
End Enum

End Namespace
