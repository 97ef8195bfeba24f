' Chooses whether a message box goes at an absolute position or is centered within a rectangle.
Namespace JalriRex.Rendering

Public Enum MessageBoxPlacementMode
    Absolute = 0
    CenterInRect = 1
End Enum
End Namespace
