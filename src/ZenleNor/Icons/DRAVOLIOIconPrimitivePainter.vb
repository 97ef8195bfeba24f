' Draws strokes and fills for icons laid out in the 0–24 view space and maps them into the
' context's bounds. Each stroke is drawn twice with paints from DRAVOLIOIconPaintFactory: first
' the support paint, then the main stroke on top of it. All drawing goes through DrawTransformed,
' which saves the canvas, translates and scales it, runs the draw and restores it, so the caller's
' canvas state comes back unchanged. A null context or path, a missing canvas or empty bounds
' makes a call draw nothing.
Imports SkiaSharp

Namespace ZenleNor.Icons
Friend NotInheritable Class DRAVOLIOIconPrimitivePainter

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Uses the context colour; DrawStrokePathWithColor does the same with an explicit colour.
    ''' </summary>
    Public Shared Sub DrawPath(ctx As DRAVOLIOIconDrawContext, path As SKPath, Optional weight As Single = 1.0F)
        If ctx Is Nothing OrElse path Is Nothing Then
            Return
        End If

        ' The support pass goes first so that the main stroke lands on top of it.
        DrawSupportPath(ctx, path, ctx.Color, weight)

        ' The width here is in view units: the dpi-scaled width is multiplied again by the canvas
        ' scale that DrawTransformed applies.
        Using primaryPaint = DRAVOLIOIconPaintFactory.CreateStroke(ctx.Color, ctx.Dpi, weight)
            DrawViewPath(ctx, path, primaryPaint)
        End Using
    End Sub

    Public Shared Sub DrawStrokePathWithColor(ctx As DRAVOLIOIconDrawContext, path As SKPath, color As SKColor, Optional weight As Single = 1.0F)
        If ctx Is Nothing OrElse path Is Nothing Then
            Return
        End If

        DrawSupportPath(ctx, path, color, weight)

        Using primaryPaint = DRAVOLIOIconPaintFactory.CreateStroke(color, ctx.Dpi, weight)
            DrawViewPath(ctx, path, primaryPaint)
        End Using
    End Sub

    Public Shared Sub DrawFillPath(ctx As DRAVOLIOIconDrawContext, path As SKPath, color As SKColor)
        If ctx Is Nothing OrElse path Is Nothing Then
            Return
        End If

        ' Fills get no support pass.
        Using paint = DRAVOLIOIconPaintFactory.CreateFill(color)
            DrawViewPath(ctx, path, paint)
        End Using
    End Sub

    ''' <summary>
    ''' Falls back to the context colour through DrawLineWithColor.
    ''' </summary>
    Public Shared Sub DrawLine(ctx As DRAVOLIOIconDrawContext, x1 As Single, y1 As Single, x2 As Single, y2 As Single, Optional weight As Single = 1.0F)
        If ctx Is Nothing Then
            Return
        End If

        DrawLineWithColor(ctx, x1, y1, x2, y2, ctx.Color, weight)
    End Sub

    ''' <summary>
    ''' DrawTransformed runs each lambda at once inside its Using block, so the captured paint has
    ''' not yet been disposed when it is drawn.
    ''' </summary>
    Public Shared Sub DrawLineWithColor(ctx As DRAVOLIOIconDrawContext, x1 As Single, y1 As Single, x2 As Single, y2 As Single, color As SKColor, Optional weight As Single = 1.0F)
        If ctx IsNot Nothing Then
            Using supportPaint = DRAVOLIOIconPaintFactory.CreateSupportStroke(color, ctx.Dpi, weight)
                DrawTransformed(ctx, Sub(c) c.DrawLine(x1, y1, x2, y2, supportPaint))
            End Using
            Using paint = DRAVOLIOIconPaintFactory.CreateStroke(color, ctx.Dpi, weight)
                DrawTransformed(ctx, Sub(c) c.DrawLine(x1, y1, x2, y2, paint))
            End Using
        End If
    End Sub

    Public Shared Sub DrawCircle(ctx As DRAVOLIOIconDrawContext, cx As Single, cy As Single, radius As Single, Optional weight As Single = 1.0F)
        If ctx Is Nothing Then
            Return
        End If

        DrawCircleWithColor(ctx, cx, cy, radius, ctx.Color, weight)
    End Sub

    Public Shared Sub DrawCircleWithColor(ctx As DRAVOLIOIconDrawContext, cx As Single, cy As Single, radius As Single, color As SKColor, Optional weight As Single = 1.0F)
        If ctx IsNot Nothing Then
            Using supportPaint = DRAVOLIOIconPaintFactory.CreateSupportStroke(color, ctx.Dpi, weight)
                DrawTransformed(ctx, Sub(c) c.DrawCircle(cx, cy, radius, supportPaint))
            End Using
            Using paint = DRAVOLIOIconPaintFactory.CreateStroke(color, ctx.Dpi, weight)
                DrawTransformed(ctx, Sub(c) c.DrawCircle(cx, cy, radius, paint))
            End Using
        End If
    End Sub

    Public Shared Sub DrawFillCircle(ctx As DRAVOLIOIconDrawContext, cx As Single, cy As Single, radius As Single, color As SKColor)
        If ctx IsNot Nothing Then
            Using paint = DRAVOLIOIconPaintFactory.CreateFill(color)
                DrawTransformed(ctx, Sub(c) c.DrawCircle(cx, cy, radius, paint))
            End Using
        End If
    End Sub

    Public Shared Sub DrawRoundRect(ctx As DRAVOLIOIconDrawContext, rect As SKRect, radius As Single, Optional weight As Single = 1.0F)
        If ctx Is Nothing Then
            Return
        End If

        DrawRoundRectStroke(ctx, rect, radius, ctx.Color, weight)
    End Sub

    ''' <summary>
    ''' The same radius is used on both axes of the rounded corners.
    ''' </summary>
    Public Shared Sub DrawRoundRectStroke(ctx As DRAVOLIOIconDrawContext, rect As SKRect, radius As Single, color As SKColor, Optional weight As Single = 1.0F)
        If ctx IsNot Nothing Then
            Using supportPaint = DRAVOLIOIconPaintFactory.CreateSupportStroke(color, ctx.Dpi, weight)
                DrawTransformed(ctx, Sub(c) c.DrawRoundRect(rect, radius, radius, supportPaint))
            End Using
            Using paint = DRAVOLIOIconPaintFactory.CreateStroke(color, ctx.Dpi, weight)
                DrawTransformed(ctx, Sub(c) c.DrawRoundRect(rect, radius, radius, paint))
            End Using
        End If
    End Sub

    Public Shared Sub DrawRoundRectFill(ctx As DRAVOLIOIconDrawContext, rect As SKRect, radius As Single, color As SKColor)
        If ctx IsNot Nothing Then
            Using paint = DRAVOLIOIconPaintFactory.CreateFill(color)
                DrawTransformed(ctx, Sub(c) c.DrawRoundRect(rect, radius, radius, paint))
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Always uses the context colour. With useCenter False the arc is drawn open, without edges to
    ''' the centre, and the angles are in degrees as SKCanvas.DrawArc takes them.
    ''' </summary>
    Public Shared Sub DrawArc(ctx As DRAVOLIOIconDrawContext, rect As SKRect, startAngle As Single, sweepAngle As Single, Optional weight As Single = 1.0F)
        If ctx IsNot Nothing Then
            Using supportPaint = DRAVOLIOIconPaintFactory.CreateSupportStroke(ctx.Color, ctx.Dpi, weight)
                DrawTransformed(ctx, Sub(c) c.DrawArc(rect, startAngle, sweepAngle, False, supportPaint))
            End Using
            Using paint = DRAVOLIOIconPaintFactory.CreateStroke(ctx.Color, ctx.Dpi, weight)
                DrawTransformed(ctx, Sub(c) c.DrawArc(rect, startAngle, sweepAngle, False, paint))
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Has no null checks of its own, because both callers return early when ctx or path is
    ''' Nothing.
    ''' </summary>
    Private Shared Sub DrawSupportPath(ctx As DRAVOLIOIconDrawContext, path As SKPath, color As SKColor, weight As Single)
        Using supportPaint = DRAVOLIOIconPaintFactory.CreateSupportStroke(color, ctx.Dpi, weight)
            DrawViewPath(ctx, path, supportPaint)
        End Using
    End Sub

    Private Shared Sub DrawViewPath(ctx As DRAVOLIOIconDrawContext, path As SKPath, paint As SKPaint)
        DrawTransformed(ctx, Sub(canvas) canvas.DrawPath(path, paint))
    End Sub

    Private Shared Sub DrawTransformed(ctx As DRAVOLIOIconDrawContext, drawAction As Action(Of SKCanvas))
        If ctx Is Nothing OrElse ctx.Canvas Is Nothing OrElse drawAction Is Nothing Then
            Return
        End If

        ' Circle di View è L'unità 24×24 designata dal sistema.
        ' In tutto il disegnatore dell'icona si utilizzano le coordinate 0-24; qui possiamo applicare
        ' uniformemente l'offset e lo zoom senza che l'icona venga deformata quando l'icona di View non è quadrata.
        If ctx.Bounds.Width <= 0.0F OrElse ctx.Bounds.Height <= 0.0F Then
            Return
        End If

        ' The unit is the shorter side, so the square view box fits inside the bounds and is
        ' centred along the longer axis.
        Dim unit = Math.Min(ctx.Bounds.Width, ctx.Bounds.Height)
        If unit <= 0.0F Then
            Return
        End If

        ' Example: bounds at left 10, top 20, 100 wide and 60 high give unit 60, originX 10 + (100
        ' − 60) × 0.5 = 30, originY 20, and scale 60 / ViewBoxSize.
        Dim originX = ctx.Bounds.Left + (ctx.Bounds.Width - unit) * 0.5F
        Dim originY = ctx.Bounds.Top + (ctx.Bounds.Height - unit) * 0.5F
        Dim scale = unit / DRAVOLIOIconMetrics.ViewBoxSize

        ' Save and Restore in Finally undo the translate and scale even if the draw throws, so
        ' successive primitives never stack their transforms.
        ctx.Canvas.Save()
        Try
            ctx.Canvas.Translate(originX, originY)
            ctx.Canvas.Scale(scale, scale)
            drawAction(ctx.Canvas)
        Finally
            ctx.Canvas.Restore()
        End Try
    End Sub

End Class
End Namespace
