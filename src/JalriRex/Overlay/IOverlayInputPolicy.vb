' Read-only flags each overlay content exposes to state its kind and how pointer, keyboard and
' outside presses are to be treated, and whether it needs precise hit testing.
Imports SkiaSharp
Namespace JalriRex.Overlay
Public Interface IOverlayInputPolicy
    ReadOnly Property Kind As OverlayKind
    ReadOnly Property BlocksInputBehind As Boolean
    ReadOnly Property AcceptsPointerInput As Boolean
    ReadOnly Property AcceptsKeyboardInput As Boolean
    ReadOnly Property CloseOnOutsidePointer As Boolean
    ReadOnly Property SwallowOutsidePointer As Boolean
    ReadOnly Property WantsPointerCaptureOutside As Boolean
    ReadOnly Property RequiresPreciseHitTest As Boolean
End Interface


End Namespace
