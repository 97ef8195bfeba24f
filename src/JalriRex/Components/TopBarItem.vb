' Holds the top bar's state: pixel rectangles for the bar, drag zone, title and logo, plus the
' flags read by the painter and by the drag hit test.
Imports SkiaSharp

Namespace JalriRex.Components

    Friend NotInheritable Class TopBarItem
        Public Property Title As String = "DRAVOLIO-IconStudio"

        ' ===== Geometry =====
        Public Property BarRectPx As SKRect = SKRect.Empty
        Public Property DragRectPx As SKRect = SKRect.Empty
        Public Property TitleRectPx As SKRect = SKRect.Empty
        Public Property Enabled As Boolean = True

        Public Property IsHoveringDragZone As Boolean = False

        Public Property LogoRectPx As SKRect = SKRect.Empty
        Public Property ShowLogo As Boolean = False

        ''' <summary>
        ''' Returns True only when a drag rect has been set and contains the point; an empty rect
        ''' never counts as a hit.
        ''' </summary>
        Public Function HitTestDragZone(ptPx As SKPoint) As Boolean
            If Not DragRectPx.IsEmpty Then
                Return DragRectPx.Contains(ptPx.X, ptPx.Y)
            End If

            Return False
        End Function

    End Class

End Namespace
