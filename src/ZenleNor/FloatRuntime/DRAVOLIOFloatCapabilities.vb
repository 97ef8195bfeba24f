' Enums only, naming the float runtime's choices: placement and scope, show policies and show
' outcomes, close reasons, lifecycle and result states, capability and transition bit sets,
' category, layer level, slot, shield mode and reason, easing, transition origin and a governance
' closure outcome. Capabilities and TransitionKind are flag sets, and every other enum here holds
' one value at a time. Each enum has a member at 0, the value an unset field takes, except
' LayerLevel. Category and Slot both have Popup at 1, but System is 9 in Category and 4 in Slot.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.FloatRuntime
Friend Enum DRAVOLIOFloatPlacement
    Center = 0
    Fullscreen = 1
    ExplicitBounds = 2
    DockLeft = 3
    DockRight = 4
    DockTop = 5
    DockBottom = 6
    AnchorBelow = 7
    AnchorAbove = 8
    AnchorLeft = 9
    AnchorRight = 10
End Enum

Friend Enum DRAVOLIOFloatScope
    [Global] = 0
    Owner = 1
    ParentFloat = 2
    Control = 3
End Enum

''' <summary>
''' CloseSameOwnerThenShow is 3 here but 4 in DRAVOLIOFloatPolicyAction, so converting between the
''' two enums by number does not preserve the member name.
''' </summary>
Friend Enum DRAVOLIOFloatShowPolicy
    FailIfOccupied = 0
    ReplaceCurrent = 1
    QueueAfterCurrentClosed = 2
    CloseSameOwnerThenShow = 3
    ReuseIfSameOwner = 4
End Enum

Friend Enum DRAVOLIOFloatShowStatus
    Rejected = 0
    Opened = 1
    Queued = 2
    Reused = 3
End Enum

Friend Enum DRAVOLIOFloatCloseReason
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

Friend Enum DRAVOLIOFloatState
    Requested = 0
    Opening = 1
    Open = 2
    Closing = 3
    Closed = 4
    Disposed = 5
End Enum

Friend Enum DRAVOLIOFloatResultStatus
    None = 0
    Accepted = 1
    Cancelled = 2
    Dismissed = 3
    Failed = 4
End Enum

''' <summary>
''' Each member is one bit, so sets combine with Or and are tested with And: PointerInput Or
''' KeyboardInput Or EscapeDismiss is 1 + 2 + 32 = 35, and (caps And EscapeDismiss) &lt;&gt; 0 is
''' True for that set. None, at 0, has no bit to test.
''' </summary>
<Flags()>
Friend Enum DRAVOLIOFloatCapabilities
    None = 0
    PointerInput = 1
    KeyboardInput = 2
    TextInput = 4
    ModalBlocking = 8
    OutsideDismiss = 16
    EscapeDismiss = 32
    Queueable = 64
    Replaceable = 128
    OwnsFocus = 256
End Enum

Friend Enum DRAVOLIOFloatCategory
    Passive = 0
    Popup = 1
    Menu = 2
    Panel = 3
    Dialog = 4
    Picker = 5
    Explorer = 6
    Message = 7
    Toast = 8
    System = 9
End Enum

''' <summary>
''' Numbering differs from DRAVOLIOFloatShowPolicy. Replace, CloseSameOwnerThenShow and Reuse each
''' sit one place higher here.
''' </summary>
Friend Enum DRAVOLIOFloatPolicyAction
    Allow = 0
    Reject = 1
    Queue = 2
    Replace = 3
    CloseSameOwnerThenShow = 4
    Reuse = 5
End Enum

Friend Enum DRAVOLIOFloatLayerLevel
    ''' <summary>
    ''' Levels start at 1, so a zero, as held by an unset field of this type, matches no member and
    ''' prints as 0.
    ''' </summary>
    Passive = 1
    Interactive = 2
    Modal = 3
    SystemCritical = 4
End Enum

Friend Enum DRAVOLIOFloatSlot
    MainModal = 0
    ''' <summary>
    ''' Modal is another name for 0, so it compares equal to MainModal and no Select Case arm can
    ''' tell the two apart.
    ''' </summary>
    Modal = MainModal
    Popup = 1
    Tooltip = 2
    Adorner = 3
    System = 4
End Enum

Friend Enum DRAVOLIOFloatShieldMode
    None = 0
    Soft = 1
    DecisionRequired = 2
    SystemLocked = 3
End Enum

Friend Enum DRAVOLIOFloatShieldReason
    None = 0
    RequiresUserDecision = 1
    CriticalConfirmation = 2
    InProgressOperation = 3
    PreventDataLoss = 4
    OwnedModalFlow = 5
End Enum

''' <summary>
''' Same names and numbers as DRAVOLIOFloatState, 0 to 5 member by member.
''' </summary>
Friend Enum DRAVOLIOFloatLifecycleState
    Requested = 0
    Opening = 1
    Open = 2
    Closing = 3
    Closed = 4
    Disposed = 5
End Enum

''' <summary>
''' Same names and numbers as DRAVOLIOMotionEasing.
''' </summary>
Friend Enum DRAVOLIOFloatEasing
    Linear = 0
    Standard = 1
    Emphasized = 2
    Decelerate = 3
    Accelerate = 4
End Enum

<Flags()>
Friend Enum DRAVOLIOFloatTransitionKind
    None = 0
    Fade = 1
    Scale = 2
    SlideFromLeft = 4
    SlideFromRight = 8
    SlideFromTop = 16
    SlideFromBottom = 32
End Enum

Friend Enum DRAVOLIOFloatTransitionOriginKind
    Auto = 0
    BoundsCenter = 1
    BoundsTopLeft = 2
    BoundsTopCenter = 3
    BoundsBottomLeft = 4
    BoundsBottomCenter = 5
    AnchorTopLeft = 6
    AnchorTopCenter = 7
    AnchorBottomLeft = 8
    AnchorBottomCenter = 9
    ''' <summary>
    ''' The edge-centre origins come after the anchor origins, at 10 and 11.
    ''' </summary>
    BoundsLeftCenter = 10
    BoundsRightCenter = 11
End Enum

Friend Enum DRAVOLIOFloatRuntimeGovernanceClosureStatus
    Closed = 0
    BlockedByDescriptorRegistry = 1
    BlockedByLifecyclePolicy = 2
    BlockedByPresentationGovernance = 3
    IncompleteGovernance = 4
End Enum
End Namespace
