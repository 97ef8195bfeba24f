' Enumerates the overlay layer kinds and the animation styles used to open and close overlays.
Namespace JalriRex.Overlay

Public Enum OverlayKind
    Popup = 0
    Blocking = 1
    ChildPopup = 2
    Passive = 3
    Adorner = 4
End Enum

Public Enum OverlayTransitionKind
    None
    Fade
    FadeScale
    SlideDown
    SlideUp
    SlideLeft
    SlideRight
End Enum


End Namespace
