' Seven text colors by role: primary, secondary, muted, disabled and inverse text, plus two colors
' for text set on the primary brand color, one normal and one strong.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASTextColorTheme
        ReadOnly Property PrimaryText As SkiaSharp.SKColor
        ReadOnly Property SecondaryText As SkiaSharp.SKColor
        ReadOnly Property MutedText As SkiaSharp.SKColor
        ReadOnly Property DisabledText As SkiaSharp.SKColor
        ReadOnly Property InverseText As SkiaSharp.SKColor
        ReadOnly Property OnBrandPrimaryText As SkiaSharp.SKColor
        ReadOnly Property OnBrandPrimaryStrongText As SkiaSharp.SKColor
    End Interface
End Namespace
