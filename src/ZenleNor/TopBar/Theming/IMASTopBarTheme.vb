' A top bar palette of eleven SkiaSharp colors in three blank-line groups: four for the bar fill,
' three edge base colors, and four more for separator, outer and inner shadow, and title text.
Imports System.ComponentModel

Namespace ZenleNor.TopBar.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASTopBarTheme

        ReadOnly Property BarBase As SkiaSharp.SKColor
        ReadOnly Property BarTopLift As SkiaSharp.SKColor
        ReadOnly Property BarBottomShade As SkiaSharp.SKColor
        ReadOnly Property BarSheen As SkiaSharp.SKColor

        ReadOnly Property OuterHairlineBase As SkiaSharp.SKColor
        ReadOnly Property InnerHighlightBase As SkiaSharp.SKColor
        ReadOnly Property InnerShadeBase As SkiaSharp.SKColor

        ''' <summary>
        ''' This last group mixes a separator, two shadow bases and the title text color rather than
        ''' one concern.
        ''' </summary>
        ReadOnly Property BottomSeparator As SkiaSharp.SKColor
        ReadOnly Property ShadowBase As SkiaSharp.SKColor
        ReadOnly Property InnerShadowBase As SkiaSharp.SKColor
        ReadOnly Property TitleText As SkiaSharp.SKColor

    End Interface

End Namespace
