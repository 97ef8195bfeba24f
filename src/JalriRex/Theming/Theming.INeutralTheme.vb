' Neutral colors: four surface levels numbered 0 to 3, three border strengths from subtle to
' strong, and two metallic tones.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Theming
Public Interface INeutralTheme
    ReadOnly Property Surface0 As SKColor
    ReadOnly Property Surface1 As SKColor
    ReadOnly Property Surface2 As SKColor
    ReadOnly Property Surface3 As SKColor
    ReadOnly Property BorderSubtle As SKColor
    ReadOnly Property BorderDefault As SKColor
    ReadOnly Property BorderStrong As SKColor
    ReadOnly Property MetallicSoft As SKColor
    ReadOnly Property MetallicEdge As SKColor
End Interface
End Namespace
