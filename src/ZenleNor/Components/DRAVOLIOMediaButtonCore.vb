' Value types for media buttons: a content profile of Single metrics placing the icon and label, a
' glyph kind naming each button action, and a palette of SKColor fills, strokes, shadows and icon
' and label colors.
Option Strict On

Imports SkiaSharp

Namespace ZenleNor.Components

Friend Structure DRAVOLIOMediaButtonContentProfile
    Friend IconSize As Single
    Friend IconTop As Single
    Friend LabelTop As Single
    Friend LabelBottom As Single
    Friend LabelSideInset As Single
    Friend LabelTextSize As Single
    Friend OpticalOffsetY As Single
End Structure

Friend Enum DRAVOLIOMediaButtonGlyphKind
    ''' <summary>
    ''' None is 0, the glyph kind of a default value.
    ''' </summary>
    None = 0
    ZoomOut
    ZoomIn
    Fit
    Actual
    RotateLeft
    RotateRight
    FlipHorizontal
    FlipVertical
    Reset
    [Export]
End Enum

Friend Structure DRAVOLIOMediaButtonPalette
    Friend TopFill As SKColor
    Friend BottomFill As SKColor
    Friend Stroke As SKColor
    Friend InnerStroke As SKColor
    Friend Highlight As SKColor
    Friend Shadow As SKColor
    Friend BottomShade As SKColor
    Friend SideRim As SKColor
    Friend IconShadow As SKColor
    Friend LabelShadow As SKColor
    Friend Icon As SKColor
    Friend Label As SKColor
End Structure

End Namespace
