' Public option sets for application dialogs. They say how strongly an open dialog shields the app
' and why, what happens when a dialog is requested while another is showing, and which shadow mode
' a window uses. Each enum's first member is its zero default.
Namespace JalriRex.Application

    Public Enum DRAVOLIOApplicationDialogShieldMode
        None
        Soft
        DecisionRequired
        SystemLocked
    End Enum

    Public Enum DRAVOLIOApplicationDialogShieldReason
        None
        RequiresUserDecision
        CriticalConfirmation
        InProgressOperation
        PreventDataLoss
        OwnedModalFlow
    End Enum

    Public Enum DRAVOLIOApplicationDialogShowPolicy
        FailIfOccupied
        ReplaceCurrent
        QueueAfterCurrentClosed
        CloseSameOwnerThenShow
        ReuseIfSameOwner
    End Enum

    Public Enum DRAVOLIOWindowShadowMode
        SystemDwm
        Classic
        PopupSafe
    End Enum

End Namespace
