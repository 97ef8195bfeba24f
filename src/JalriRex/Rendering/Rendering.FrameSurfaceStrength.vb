' Frame surface strength levels 1 to 6; zero, the default, names no member.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Rendering
Friend Enum FrameSurfaceStrength
    Level1 = 1
    Level2 = 2
    Level3 = 3
    Level4 = 4
    Level5 = 5
    Level6 = 6
End Enum
End Namespace
