' Lets a control name its preferred focus target and try to focus its default input.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Public Interface IMASDefaultFocusProvider
    ReadOnly Property PreferredFocusControl As ControlsBase

    Function FocusDefaultInput() As Boolean
End Interface
End Namespace
