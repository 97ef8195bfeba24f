' Holds a normal and a disabled label text color behind ISelectionLabelTheme, so that several
' selection controls can share them. Both colors are fixed in the constructor. The class is
' Friend, so only this assembly can build one, while outside code reaches it through the
' interface.
Imports SkiaSharp

Namespace JalriRex.Theming
#Region "Theme.Definitions.Controls"

''' <summary>
''' Shared label text colors for selection controls.
''' </summary>
Friend NotInheritable Class SelectionLabelTheme
    Implements ISelectionLabelTheme

    Private ReadOnly _normalText As SKColor
    Private ReadOnly _disabledText As SKColor

    Public Sub New(normalText As SKColor, disabledText As SKColor)
        _normalText = normalText
        _disabledText = disabledText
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

#End Region
End Namespace
