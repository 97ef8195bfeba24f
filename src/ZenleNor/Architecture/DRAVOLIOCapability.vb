Namespace ZenleNor.Architecture
''' <summary>
''' Each member is one bit of a Long, so capabilities combine with Or and are tested with And. Bits
''' 0 to 23 are taken, so a new member needs the next unused shift, up to 63.
''' </summary>
Friend Enum DRAVOLIOCapability As Long
    None = 0

    ' Basic interaction
    PointerInput = 1L << 0
    KeyboardInput = 1L << 1
    TextInput = 1L << 2

    ' Focus / selection
    Focusable = 1L << 3
    Selectable = 1L << 4
    Draggable = 1L << 5

    ' Overlay
    OverlayContent = 1L << 6
    Popup = 1L << 7
    Dialog = 1L << 8

    ' File dialogs
    FilePicking = 1L << 9
    FileBrowsing = 1L << 10

    ' Editable widgets
    TextEditing = 1L << 11
    NumericEditing = 1L << 12
    PathEditing = 1L << 13
    SearchEditing = 1L << 14
    PasswordEditing = 1L << 15
    ColorEditing = 1L << 16

    ' Collection presentation
    ListPresentation = 1L << 17
    TreePresentation = 1L << 18
    TilePresentation = 1L << 19

    ' Layout / composition containers
    Container = 1L << 20

    ' Routing
    FloatContent = 1L << 21

    ' Scroll
    Scrollable = 1L << 22

    ' Multi-part internal controls
    Composite = 1L << 23

End Enum
End Namespace
