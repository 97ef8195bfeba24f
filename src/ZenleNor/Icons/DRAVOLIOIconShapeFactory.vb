' Builds the geometry for small icon glyphs, as SKPaths or points laid out inside a box the caller
' supplies, for the 0–24 view space that DRAVOLIOIconPrimitivePainter maps onto the canvas. Every
' coordinate is a fraction of the box, so a shape scales with its box. Each call returns a new
' object that the caller owns.
Imports SkiaSharp

Namespace ZenleNor.Icons
Friend NotInheritable Class DRAVOLIOIconShapeFactory

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Insets are 22% of the box along the pointing axis and 12% across it. Example, Left in box
    ''' 0,0,24,24: from (18.72, 2.88) to the tip (5.28, 12) to (18.72, 21.12). A direction outside
    ''' the four cases returns an empty path.
    ''' </summary>
    Public Shared Function Chevron(box As SKRect, direction As DRAVOLIOIconArrowDirection) As SKPath
        Dim path = New SKPath()

        Select Case direction
            Case DRAVOLIOIconArrowDirection.Left
                path.MoveTo(box.Right - box.Width * 0.22F, box.Top + box.Height * 0.12F)
                path.LineTo(box.Left + box.Width * 0.22F, box.MidY)
                path.LineTo(box.Right - box.Width * 0.22F, box.Bottom - box.Height * 0.12F)
            Case DRAVOLIOIconArrowDirection.Right
                path.MoveTo(box.Left + box.Width * 0.22F, box.Top + box.Height * 0.12F)
                path.LineTo(box.Right - box.Width * 0.22F, box.MidY)
                path.LineTo(box.Left + box.Width * 0.22F, box.Bottom - box.Height * 0.12F)
            Case DRAVOLIOIconArrowDirection.Up
                path.MoveTo(box.Left + box.Width * 0.12F, box.Bottom - box.Height * 0.22F)
                path.LineTo(box.MidX, box.Top + box.Height * 0.22F)
                path.LineTo(box.Right - box.Width * 0.12F, box.Bottom - box.Height * 0.22F)
            Case DRAVOLIOIconArrowDirection.Down
                path.MoveTo(box.Left + box.Width * 0.12F, box.Top + box.Height * 0.22F)
                path.LineTo(box.MidX, box.Bottom - box.Height * 0.22F)
                path.LineTo(box.Right - box.Width * 0.12F, box.Top + box.Height * 0.22F)
        End Select

        Return path
    End Function

    Public Shared Function Plus(box As SKRect) As SKPath
        Dim path = New SKPath()
        path.MoveTo(box.MidX, box.Top)
        path.LineTo(box.MidX, box.Bottom)
        ' Plus and ClearX begin their second stroke with MoveTo, so the two strokes are separate
        ' subpaths and are not joined.
        path.MoveTo(box.Left, box.MidY)
        path.LineTo(box.Right, box.MidY)
        Return path
    End Function

    Public Shared Function Minus(box As SKRect) As SKPath
        Dim path = New SKPath()
        path.MoveTo(box.Left, box.MidY)
        path.LineTo(box.Right, box.MidY)
        Return path
    End Function

    Public Shared Function ClearX(box As SKRect) As SKPath
        Dim path = New SKPath()
        path.MoveTo(box.Left, box.Top)
        path.LineTo(box.Right, box.Bottom)
        path.MoveTo(box.Right, box.Top)
        path.LineTo(box.Left, box.Bottom)
        Return path
    End Function

    ''' <summary>
    ''' The short leg starts 8% of the height below the middle (13.92 in a 24 box) and meets the
    ''' bottom at 38% of the width, then the long leg rises to the top-right corner.
    ''' </summary>
    Public Shared Function Check(box As SKRect) As SKPath
        Dim path = New SKPath()
        path.MoveTo(box.Left, box.MidY + box.Height * 0.08F)
        path.LineTo(box.Left + box.Width * 0.38F, box.Bottom)
        path.LineTo(box.Right, box.Top)
        Return path
    End Function

    ''' <summary>
    ''' The eaves sit at 45% of the box height, and the roof is left open with no floor line.
    ''' </summary>
    Public Shared Function HomeRoof(box As SKRect) As SKPath
        Dim path = New SKPath()
        path.MoveTo(box.Left, box.Top + box.Height * 0.45F)
        path.LineTo(box.MidX, box.Top)
        path.LineTo(box.Right, box.Top + box.Height * 0.45F)
        Return path
    End Function

    ''' <summary>
    ''' Returns centres rather than a path, so the caller chooses the dot radius. The outer dots sit
    ''' 28% of the width either side of the middle.
    ''' </summary>
    Public Shared Function MoreDots(box As SKRect) As SKPoint()
        Return {
            New SKPoint(box.MidX - box.Width * 0.28F, box.MidY),
            New SKPoint(box.MidX, box.MidY),
            New SKPoint(box.MidX + box.Width * 0.28F, box.MidY)
        }
    End Function

    ''' <summary>
    ''' Segments are spaced evenly from angle 0 on the positive x axis, and with y pointing down the
    ''' rising angles run clockwise on screen. Example: count 4 gives ticks at 0°, 90°, 180° and
    ''' 270°. A count of zero or less leaves the path empty.
    ''' </summary>
    Public Shared Function GearTicks(cx As Single, cy As Single, innerRadius As Single, outerRadius As Single, count As Integer) As SKPath
        Dim path = New SKPath()

        For i As Integer = 0 To count - 1
            Dim angle = 2.0 * Math.PI * i / count
            path.MoveTo(cx + CSng(Math.Cos(angle)) * innerRadius, cy + CSng(Math.Sin(angle)) * innerRadius)
            path.LineTo(cx + CSng(Math.Cos(angle)) * outerRadius, cy + CSng(Math.Sin(angle)) * outerRadius)
        Next

        Return path
    End Function

    ''' <summary>
    ''' Open return curve of the undo glyph: runs right from just behind the arrowhead at 37.5% of
    ''' the height, turns down round the right side and comes back left at 79%.
    ''' </summary>
    Public Shared Function UndoReturnCurve(box As SKRect) As SKPath
        Dim topY = box.Top + box.Height * 0.375F
        Dim bottomY = box.Top + box.Height * 0.79F
        Dim turnX = box.Left + box.Width * 0.6F
        Dim rightX = box.Right - box.Width * 0.17F
        Dim path = New SKPath()
        path.MoveTo(box.Left + box.Width * 0.3F, topY)
        path.LineTo(turnX, topY)
        ' Both control points sit at rightX, so the turn bulges toward it. Its midpoint x is 0.25
        ' × turnX + 0.75 × rightX, which is 18.54 in a 24-wide box at left 0 (turnX 14.4, rightX
        ' 19.92).
        path.CubicTo(rightX, topY, rightX, bottomY, turnX, bottomY)
        path.LineTo(box.Left + box.Width * 0.38F, bottomY)
        Return path
    End Function

    ''' <summary>
    ''' Closed triangle pointing left; its base at 33% of the width covers the start of
    ''' UndoReturnCurve laid out in the same box.
    ''' </summary>
    Public Shared Function UndoArrowHead(box As SKRect) As SKPath
        Dim tipY = box.Top + box.Height * 0.375F
        Dim baseX = box.Left + box.Width * 0.33F
        Dim path = New SKPath()
        path.MoveTo(box.Left + box.Width * 0.15F, tipY)
        path.LineTo(baseX, tipY - box.Height * 0.14F)
        path.LineTo(baseX, tipY + box.Height * 0.14F)
        ' Close makes the triangle a closed contour so that it can be filled. In a 24 box the tip
        ' is at (3.6, 9) and the base runs at x 7.92 from y 5.64 to 12.36.
        path.Close()
        Return path
    End Function

End Class
End Namespace
