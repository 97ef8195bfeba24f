Namespace ZenleNor.Application

''' <summary>
''' Start, Center and End take 0, 1 and 2 here and in the filter bar and gallery alignment enums,
''' but each is a separate type; End is bracketed because it is a Visual Basic keyword.
''' </summary>
Public Enum DRAVOLIOApplicationActionGroupAlignment
    Start = 0
    Center = 1
    [End] = 2
End Enum

''' <summary>
''' Programmatic is 0, the value every unassigned field or variable of this type holds, so a default
''' reason cannot be told apart from an explicit Programmatic close.
''' </summary>
Public Enum DRAVOLIOApplicationCloseReason
    Programmatic = 0
    Accepted = 1
    Cancelled = 2
    EscapeKey = 3
    OutsidePointer = 4
    Replaced = 5
    OwnerDisposed = 6
    CloseAll = 7
    SystemShutdown = 8
    Failed = 9
End Enum

''' <summary>
''' Values are explicit and 5 is not assigned, so casting 5 to this enum gives a value with no name.
''' </summary>
Friend Enum DRAVOLIOApplicationControlSurfaceSizeKind
    Standard = 0
    SelectionList = 1
    CollectionPair = 2
    TreeSurface = 3
    TileGallery = 4
    DataGrid = 6
    Document = 7
    Inspector = 8
    VisualProof = 9
End Enum

Friend Enum DRAVOLIOApplicationDialogResult
    None = 0
    OK = 1
    Cancel = 2
    Yes = 3
    No = 4
    Retry = 5
    Abort = 6
    Ignore = 7
    Close = 8
End Enum

Public Enum DRAVOLIOApplicationDialogShieldMode
    None = 0
    Soft = 1
    DecisionRequired = 2
    SystemLocked = 3
End Enum

Public Enum DRAVOLIOApplicationDialogShieldReason
    None = 0
    RequiresUserDecision = 1
    CriticalConfirmation = 2
    InProgressOperation = 3
    PreventDataLoss = 4
    OwnedModalFlow = 5
End Enum

''' <summary>
''' FailIfOccupied is 0, so a policy left unset holds FailIfOccupied.
''' </summary>
Public Enum DRAVOLIOApplicationDialogShowPolicy
    FailIfOccupied = 0
    ReplaceCurrent = 1
    QueueAfterCurrentClosed = 2
    CloseSameOwnerThenShow = 3
    ReuseIfSameOwner = 4
End Enum

Public Enum DRAVOLIOApplicationFilterBarAlignment
    Start = 0
    Center = 1
    [End] = 2
End Enum

Public Enum DRAVOLIOApplicationFilterBarDirection
    Wrap = 0
    Horizontal = 1
    Vertical = 2
End Enum

Public Enum DRAVOLIOApplicationGalleryAlignment
    Start = 0
    Center = 1
    [End] = 2
End Enum

''' <summary>
''' Default is bracketed because it is a Visual Basic keyword, while Compact at 0 is the value an
''' unset tile size holds.
''' </summary>
Public Enum DRAVOLIOApplicationGalleryTileSize
    Compact = 0
    [Default] = 1
    Large = 2
    Preview = 3
    Hero = 4
End Enum

''' <summary>
''' Ordered by value, so a severity can be compared with &gt; to find the worst.
''' </summary>
Friend Enum DRAVOLIOApplicationOwnershipClosureFindingSeverity
    Info = 0
    Warning = 1
    ''' <summary>
    ''' Error is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    [Error] = 2
End Enum

Public Enum DRAVOLIOApplicationPageLayoutKind
    Standard = 0
    Dashboard = 1
    DenseData = 2
    Editor = 3
    Surface = 4
End Enum

''' <summary>
''' Left and Right alias Start and End with the same values, so they compare equal and ToString can
''' return either name.
''' </summary>
Friend Enum DRAVOLIOApplicationPanelShellAlignment
    Start = 0
    Left = 0
    Center = 1
    [End] = 2
    Right = 2
End Enum

Public Enum DRAVOLIOApplicationResultStatus
    None = 0
    Accepted = 1
    Cancelled = 2
    Dismissed = 3
    Failed = 4
End Enum

Friend Enum DRAVOLIOApplicationSettingsCloseReason
    None = 0
    Cancel = 1
    Applied = 2
End Enum

''' <summary>
''' Shown is 0, so a status that was never assigned reads as Shown rather than as one of the failure
''' values.
''' </summary>
Friend Enum DRAVOLIOApplicationSettingsPageResultStatus
    Shown = 0
    WindowUnavailable = 1
    NoSections = 2
    LayoutFailed = 3
End Enum

Public Enum DRAVOLIOApplicationSurfaceBarSize
    Compact = 0
    [Default] = 1
    Large = 2
End Enum

Public Enum DRAVOLIOApplicationSurfaceCommandBarPlacement
    ''' <summary>
    ''' Auto is 0, so any placement left unset holds Auto.
    ''' </summary>
    Auto = 0
    FullApplicationSurfaceTop = 1
    MainAreaTop = 2
End Enum

Public Enum DRAVOLIOApplicationSurfaceFooterPlacement
    FullApplicationSurfaceBottom = 0
    MainAreaBottom = 1
End Enum

Public Enum DRAVOLIOApplicationSurfaceRhythm
    Compact = 0
    Comfortable = 1
    Spacious = 2
End Enum

''' <summary>
''' Rejected is 0, so an unassigned show status reads as Rejected.
''' </summary>
Public Enum DRAVOLIOApplicationSurfaceShowStatus
    Rejected = 0
    Opened = 1
    Queued = 2
    Reused = 3
End Enum

End Namespace
