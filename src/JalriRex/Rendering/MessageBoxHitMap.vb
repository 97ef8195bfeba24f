' Holds the message box's panel, close, button, content viewport, scroll rail and check box
' rectangles, along with the content scroll limit and step sizes. All are settable properties, and
' the rectangles default to empty.
Option Strict On

Imports SkiaSharp

Namespace JalriRex.Rendering

    Friend NotInheritable Class MessageBoxHitMap

        Public Property PanelRect As SKRect = SKRect.Empty
        Public Property CloseRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Each instance starts with its own new empty list.
        ''' </summary>
        Public Property ButtonRects As New System.Collections.Generic.List(Of SKRect)()
        Public Property ContentViewportRect As SKRect = SKRect.Empty
        Public Property ContentScrollRailRect As SKRect = SKRect.Empty
        Public Property HasScrollableContent As Boolean
        Public Property MaxContentScrollOffsetY As Single
        Public Property LineScrollStepY As Single
        Public Property PageScrollStepY As Single
        Public Property CheckBoxRowRect As SKRect = SKRect.Empty

    End Class

End Namespace
