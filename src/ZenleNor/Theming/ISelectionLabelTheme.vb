' A minimal text contract with one normal color and one disabled color.
Namespace ZenleNor.Theming

    Friend Interface ISelectionLabelTheme
        ReadOnly Property NormalText As SkiaSharp.SKColor
        ReadOnly Property DisabledText As SkiaSharp.SKColor
    End Interface

End Namespace
