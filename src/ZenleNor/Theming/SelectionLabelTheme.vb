' Holds the enabled and disabled label colors behind ISelectionLabelTheme. Unlike the other themes
' here, it takes its two colors directly rather than through a recipe, and it validates nothing.
Imports SkiaSharp

Namespace ZenleNor.Theming
Friend NotInheritable Class SelectionLabelTheme
    Implements ISelectionLabelTheme

    Private ReadOnly _normalText As SKColor
    Private ReadOnly _disabledText As SKColor

    Friend Sub New(normalText As SKColor, disabledText As SKColor)
        Me._normalText = normalText
        Me._disabledText = disabledText
    End Sub

    Public ReadOnly Property NormalText As SKColor Implements ISelectionLabelTheme.NormalText
        Get
            Return _normalText
        End Get
    End Property

    Public ReadOnly Property DisabledText As SKColor Implements ISelectionLabelTheme.DisabledText
        Get
            Return _disabledText
        End Get
    End Property
End Class
End Namespace
