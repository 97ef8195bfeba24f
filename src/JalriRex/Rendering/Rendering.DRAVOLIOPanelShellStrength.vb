' Panel shell strengths: ThemeDefault is 0, then Level1 to Level6 take 1 to 6, the same values as
' FrameSurfaceStrength.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Rendering
Public Enum DRAVOLIOPanelShellStrength
    ThemeDefault
    Level1
    Level2
    Level3
    Level4
    Level5
    Level6
End Enum
End Namespace
