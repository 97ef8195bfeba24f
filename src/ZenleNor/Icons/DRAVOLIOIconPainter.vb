' Draws a fixed set of toolbar, file and status icons onto a SkiaSharp canvas. Each public entry
' point checks the canvas, bounds and colour, wraps them with dpi, style and palette in a
' DRAVOLIOIconDrawContext, and asks DRAVOLIOIconMetrics.ContentBox for the layout box. It then
' hands both to one private routine per icon. Those routines place lines, circles, arcs and paths
' at fractions of that box and pass them to DRAVOLIOIconPrimitivePainter, which does all actual
' stroking and filling. The only state between calls is the context object created for a single
' draw, and paths are created and disposed within each call.
Imports SkiaSharp

Namespace ZenleNor.Icons
''' <summary>
''' Holds only shared members; there is nothing to inherit and no instance state.
''' </summary>
Friend NotInheritable Class DRAVOLIOIconPainter
    ''' <summary>
    ''' Private so the type cannot be instantiated; every caller goes through the shared Draw
    ''' methods.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Main entry point: validates the request, builds the draw context once and dispatches on
    ''' kind. Kinds that have no Case below, including None, draw nothing, because there is no Case
    ''' Else.
    ''' </summary>
    Friend Shared Sub Draw(canvas As SKCanvas,
                           bounds As SKRect,
                           dpi As Single,
                           kind As DRAVOLIOIconKind,
                           color As SKColor,
                           Optional style As DRAVOLIOIconStyle = DRAVOLIOIconStyle.Outline,
                           Optional palette As DRAVOLIOIconPalette = Nothing)
        ' Bounds of 1 unit or less, a fully transparent colour or a missing canvas would produce
        ' no visible output, so the method returns before any context or path is allocated.
        If canvas Is Nothing OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F OrElse color.Alpha = 0 OrElse kind = DRAVOLIOIconKind.None Then
            Return
        End If

        ' The context carries canvas, bounds, dpi, colour, style and palette together, so every
        ' helper below needs only ctx plus the layout box.
        Dim ctx As New DRAVOLIOIconDrawContext(canvas, bounds, dpi, color, style, palette)
        ' ContentBox takes no arguments, so every icon is laid out in the same fixed box whatever
        ' the size of bounds; all fractions and fixed offsets such as 2.2F below are in that box's
        ' units.
        Dim b As SKRect = DRAVOLIOIconMetrics.ContentBox()

        ' The last numeric argument passed to the primitive painter is a stroke weight multiplier;
        ' 1.0F is the norm, and heavier or lighter values tune single icons.
        Select Case kind
            Case DRAVOLIOIconKind.Computer
                DrawComputer(ctx, b)
            Case DRAVOLIOIconKind.Back
                ' Back, Forward and Up share one chevron builder and differ only in direction; the
                ' factory's new path is disposed by DrawPath.
                DrawPath(ctx, DRAVOLIOIconShapeFactory.Chevron(b, DRAVOLIOIconArrowDirection.Left), 1.0F)
            Case DRAVOLIOIconKind.Forward
                DrawPath(ctx, DRAVOLIOIconShapeFactory.Chevron(b, DRAVOLIOIconArrowDirection.Right), 1.0F)
            Case DRAVOLIOIconKind.Up
                DrawPath(ctx, DRAVOLIOIconShapeFactory.Chevron(b, DRAVOLIOIconArrowDirection.Up), 1.0F)
            Case DRAVOLIOIconKind.Refresh
                DrawRefresh(ctx, b)
            Case DRAVOLIOIconKind.Home
                DrawHome(ctx, b)
            Case DRAVOLIOIconKind.Stopaction
                ' Stop is a plain rounded square filling the whole content box with corner radius
                ' 2.2.
                DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, b, 2.2F, 1.0F)
            Case DRAVOLIOIconKind.Plus
                DrawPath(ctx, DRAVOLIOIconShapeFactory.Plus(b), 1.0F)
            Case DRAVOLIOIconKind.Minus
                DrawPath(ctx, DRAVOLIOIconShapeFactory.Minus(b), 1.0F)
            Case DRAVOLIOIconKind.Clear
                DrawPath(ctx, DRAVOLIOIconShapeFactory.ClearX(b), 1.0F)
            Case DRAVOLIOIconKind.Undo
                DrawUndo(ctx, b)
            Case DRAVOLIOIconKind.Check
                ' The check uses weight 1.1F, a little heavier than the 1.0F default most icons
                ' use.
                DrawPath(ctx, DRAVOLIOIconShapeFactory.Check(b), 1.1F)
            Case DRAVOLIOIconKind.Search
                DrawSearch(ctx, b)
            Case DRAVOLIOIconKind.More
                DrawMore(ctx, b)
            Case DRAVOLIOIconKind.Settings
                DrawSettings(ctx, b)
            Case DRAVOLIOIconKind.Filter
                DrawFilter(ctx, b)
            Case DRAVOLIOIconKind.Sort
                DrawSort(ctx, b)
            Case DRAVOLIOIconKind.GridView
                DrawGridView(ctx, b)
            Case DRAVOLIOIconKind.ListView
                DrawListView(ctx, b)
            Case DRAVOLIOIconKind.DetailsView
                DrawDetailsView(ctx, b)
            ' Edit and Rename deliberately share one drawing.
            Case DRAVOLIOIconKind.Edit, DRAVOLIOIconKind.Rename
                DrawEdit(ctx, b)
            Case DRAVOLIOIconKind.Delete
                DrawDelete(ctx, b)
            Case DRAVOLIOIconKind.Copy
                DrawCopy(ctx, b)
            Case DRAVOLIOIconKind.Cut
                DrawCut(ctx, b)
            Case DRAVOLIOIconKind.Paste
                DrawPaste(ctx, b)
            Case DRAVOLIOIconKind.Save
                DrawSave(ctx, b)
            ' SaveAs is composed by layering: the full Save drawing first, then a small mark over
            ' its top-right corner.
            Case DRAVOLIOIconKind.SaveAs
                DrawSave(ctx, b)
                DrawSaveAsMark(ctx, b)
            Case DRAVOLIOIconKind.Upload
                DrawUpload(ctx, b)
            Case DRAVOLIOIconKind.Export
                DrawExport(ctx, b)
            Case DRAVOLIOIconKind.Folder
                DrawFolder(ctx, b)
            Case DRAVOLIOIconKind.File
                DrawFile(ctx, b)
            Case DRAVOLIOIconKind.Drive
                DrawDrive(ctx, b)
            ' NewFolder and OpenFolder reuse the folder body and add a badge afterwards, so the
            ' badge strokes land on top of the folder's fill.
            Case DRAVOLIOIconKind.NewFolder
                DrawFolder(ctx, b)
                DrawNewFolderBadge(ctx, b)
            Case DRAVOLIOIconKind.OpenFolder
                DrawFolder(ctx, b)
                DrawOpenFolderBadge(ctx, b)
            Case DRAVOLIOIconKind.RotateLeft
                DrawRotateLeft(ctx, b)
            Case DRAVOLIOIconKind.RotateRight
                DrawRotateRight(ctx, b)
            ' Both zoom kinds share one routine; the Boolean only decides whether the vertical bar
            ' of the plus is added.
            Case DRAVOLIOIconKind.ZoomIn
                DrawZoom(ctx, b, True)
            Case DRAVOLIOIconKind.ZoomOut
                DrawZoom(ctx, b, False)
            Case DRAVOLIOIconKind.ResetView
                DrawResetView(ctx, b)
            Case DRAVOLIOIconKind.Expand
                DrawExpand(ctx, b)
            Case DRAVOLIOIconKind.Info
                DrawInfo(ctx, b)
            Case DRAVOLIOIconKind.Success
                DrawSuccess(ctx, b)
            Case DRAVOLIOIconKind.Warning
                DrawWarning(ctx, b)
            Case DRAVOLIOIconKind.Failure
                DrawFailure(ctx, b)
            Case DRAVOLIOIconKind.Question
                DrawQuestion(ctx, b)
            Case DRAVOLIOIconKind.Security
                DrawSecurity(ctx, b)
        End Select
    End Sub

    ''' <summary>
    ''' Separate entry point for the show/hide password eye, which is not a DRAVOLIOIconKind value;
    ''' it always uses the Outline style and no palette.
    ''' </summary>
    Friend Shared Sub DrawPasswordVisibilityGlyph(canvas As SKCanvas,
                                                  bounds As SKRect,
                                                  dpi As Single,
                                                  isOpen As Boolean,
                                                  color As SKColor)
        ' Same early-exit rules as Draw, except there is no kind to check.
        If canvas Is Nothing OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F OrElse color.Alpha = 0 Then
            Return
        End If

        Dim ctx As New DRAVOLIOIconDrawContext(canvas, bounds, dpi, color, DRAVOLIOIconStyle.Outline, Nothing)
        Dim b As SKRect = DRAVOLIOIconMetrics.ContentBox()
        ' isOpen True draws the open eye with a solid pupil; False draws a flatter eye with a
        ' faint pupil and a slash.
        If isOpen Then
            DrawPasswordVisibilityOpen(ctx, b)
        Else
            DrawPasswordVisibilityClosed(ctx, b)
        End If
    End Sub

    ''' <summary>
    ''' Takes ownership of the path it is given and disposes it after drawing, so callers can pass a
    ''' factory result inline without their own Using block. A Nothing path is ignored rather than
    ''' raising.
    ''' </summary>
    Private Shared Sub DrawPath(ctx As DRAVOLIOIconDrawContext, path As SKPath, Optional weight As Single = 1.0F)
        If path Is Nothing Then
            Return
        End If

        ' Using on an existing variable disposes it at End Using, so the caller must not reuse the
        ' path after this call.
        Using path
            DRAVOLIOIconPrimitivePainter.DrawPath(ctx, path, weight)
        End Using
    End Sub

    ''' <summary>
    ''' Eye outline built from four cubic curves: left tip to top centre, top centre to right tip,
    ''' right tip to bottom centre and back to the left tip, symmetric about cy.
    ''' </summary>
    Private Shared Sub DrawPasswordVisibilityOpen(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim cy As Single = box.Top + box.Height * 0.5F
        Dim cx As Single = box.Left + box.Width * 0.5F
        Dim pupilY As Single = cy
        ' The pupil scales with box width but is floored at 1.35 so it stays visible in small
        ' boxes. For a width of 20 it is 2.36; for a width of 10 the product 1.18 is below the
        ' floor, so 1.35 is used.
        Dim pupilRadius As Single = Math.Max(1.35F, box.Width * 0.118F)
        Using path As New SKPath()
            ' The tips are inset 0.55 from the box edges so the stroke is not cut off at the
            ' sides.
            path.MoveTo(box.Left + 0.55F, cy)
            ' Control points at 20% and 38% of the width with heights of 22% and 14% give the
            ' upper lid its curve; the lid peaks at 14% of the height from the top.
            path.CubicTo(box.Left + box.Width * 0.2F, box.Top + box.Height * 0.22F,
                         box.Left + box.Width * 0.38F, box.Top + box.Height * 0.14F,
                         cx, box.Top + box.Height * 0.14F)
            path.CubicTo(box.Left + box.Width * 0.62F, box.Top + box.Height * 0.14F,
                         box.Left + box.Width * 0.8F, box.Top + box.Height * 0.22F,
                         box.Right - 0.55F, cy)
            ' The lower lid mirrors the upper one, measured from box.Bottom, so the eye is
            ' vertically symmetric.
            path.CubicTo(box.Left + box.Width * 0.8F, box.Bottom - box.Height * 0.22F,
                         box.Left + box.Width * 0.62F, box.Bottom - box.Height * 0.14F,
                         cx, box.Bottom - box.Height * 0.14F)
            path.CubicTo(box.Left + box.Width * 0.38F, box.Bottom - box.Height * 0.14F,
                         box.Left + box.Width * 0.2F, box.Bottom - box.Height * 0.22F,
                         box.Left + 0.55F, cy)
            ' Closing the path makes the outline one continuous almond shape.
            path.Close()
            DRAVOLIOIconPrimitivePainter.DrawPath(ctx, path, 0.94F)
        End Using

        ' An iris ring at 1.52 times the pupil radius surrounds the filled pupil; with a pupil of
        ' 2.36 the ring radius is about 3.59.
        DRAVOLIOIconPrimitivePainter.DrawCircle(ctx, cx, pupilY, pupilRadius * 1.52F, 0.88F)
        ' Alpha 172 out of 255 keeps the pupil slightly softer than the outline strokes.
        DRAVOLIOIconPrimitivePainter.DrawFillCircle(ctx, cx, pupilY, pupilRadius, DRAVOLIOIconMetrics.WithAlpha(ctx.Color, 172))
    End Sub

    ''' <summary>
    ''' Closed-eye variant: centre line at 52% instead of 50%, a narrower almond and a smaller
    ''' pupil, drawn faint and crossed by a slash.
    ''' </summary>
    Private Shared Sub DrawPasswordVisibilityClosed(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim cy As Single = box.Top + box.Height * 0.52F
        Dim cx As Single = box.Left + box.Width * 0.5F
        Dim pupilY As Single = cy
        ' The pupil floor here is 1.05, and the width factor 0.098 is smaller than the open eye's
        ' 0.118.
        Dim pupilRadius As Single = Math.Max(1.05F, box.Width * 0.098F)

        Using path As New SKPath()
            ' Tips are inset 0.75, more than the open eye's 0.55, which makes the shape a little
            ' shorter.
            path.MoveTo(box.Left + 0.75F, cy)
            ' The upper lid peaks at 25% of the height and the lower at 20% from the bottom, so
            ' this almond is flatter than the open one, whose lids reach 14%.
            path.CubicTo(box.Left + box.Width * 0.23F, box.Top + box.Height * 0.31F,
                         box.Left + box.Width * 0.39F, box.Top + box.Height * 0.24F,
                         cx, box.Top + box.Height * 0.25F)
            path.CubicTo(box.Left + box.Width * 0.62F, box.Top + box.Height * 0.25F,
                         box.Left + box.Width * 0.79F, box.Top + box.Height * 0.31F,
                         box.Right - 0.75F, cy)
            path.CubicTo(box.Left + box.Width * 0.79F, box.Bottom - box.Height * 0.28F,
                         box.Left + box.Width * 0.62F, box.Bottom - box.Height * 0.21F,
                         cx, box.Bottom - box.Height * 0.2F)
            ' This final curve ends back at the starting point; the path is stroked without a
            ' Close call.
            path.CubicTo(box.Left + box.Width * 0.39F, box.Bottom - box.Height * 0.21F,
                         box.Left + box.Width * 0.23F, box.Bottom - box.Height * 0.28F,
                         box.Left + 0.75F, cy)
            ' A lighter stroke weight of 0.86 lets the slash drawn afterwards stand out over the
            ' outline.
            DRAVOLIOIconPrimitivePainter.DrawPath(ctx, path, 0.86F)
        End Using

        ' Alpha 82 makes the pupil read as faded compared with the open eye's 172.
        DRAVOLIOIconPrimitivePainter.DrawFillCircle(ctx, cx, pupilY, pupilRadius, DRAVOLIOIconMetrics.WithAlpha(ctx.Color, 82))
        ' The slash runs from near the bottom-left corner to near the top-right corner, inset
        ' about 1.15 to 1.2 so its ends stay inside the box.
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left + 1.15F, box.Bottom - 1.2F, box.Right - 1.15F, box.Top + 1.2F, 1.08F)
    End Sub

    ''' <summary>
    ''' Magnifier: a ring centred at 42% of both axes plus a handle out to the bottom-right corner.
    ''' </summary>
    Private Shared Sub DrawSearch(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim cx As Single = box.Left + box.Width * 0.42F
        Dim cy As Single = box.Top + box.Height * 0.42F
        Dim radius As Single = box.Width * 0.28F
        DRAVOLIOIconPrimitivePainter.DrawCircle(ctx, cx, cy, radius, 1.0F)
        ' The handle starts at radius × 0.72 on both axes, about 1.02 radii from the centre, just
        ' outside the ring. With a width of 20: radius 5.6, offset 4.03 each way, distance about
        ' 5.70.
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, cx + radius * 0.72F, cy + radius * 0.72F, box.Right, box.Bottom, 1.0F)
    End Sub

    ''' <summary>
    ''' Open circular arc with a two-stroke arrowhead; the arc box is shrunk by 1.2 so the arrowhead
    ''' strokes fit inside the content box.
    ''' </summary>
    Private Shared Sub DrawRefresh(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim arcBox As SKRect = DRAVOLIOIconMetrics.Shrink(box, 1.2F)
        DRAVOLIOIconPrimitivePainter.DrawArc(ctx, arcBox, 38.0F, 258.0F, 1.0F)
        ' The arrowhead tip sits 0.6 inside the arc box's right edge at a quarter of its height,
        ' and both strokes run from that tip.
        Dim headX As Single = arcBox.Right - 0.6F
        Dim headY As Single = arcBox.Top + arcBox.Height * 0.25F
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, headX, headY, headX - 3.0F, headY - 0.4F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, headX, headY, headX - 0.9F, headY + 3.0F, 1.0F)
    End Sub

    ''' <summary>
    ''' House: the roof occupies the top 58% and the body starts at 42%, so the two overlap by 16%
    ''' of the height and the walls meet the roof.
    ''' </summary>
    Private Shared Sub DrawHome(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim roofBox As New SKRect(box.Left, box.Top, box.Right, box.Top + box.Height * 0.58F)
        Dim bodyBox As New SKRect(box.Left + box.Width * 0.14F, box.Top + box.Height * 0.42F, box.Right - box.Width * 0.14F, box.Bottom)
        DrawPath(ctx, DRAVOLIOIconShapeFactory.HomeRoof(roofBox), 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, bodyBox, 2.2F, 1.0F)
    End Sub

    ''' <summary>
    ''' Dot positions come from the shape factory; each is filled in the main colour with a fixed
    ''' radius of 1.25.
    ''' </summary>
    Private Shared Sub DrawMore(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim points() As SKPoint = DRAVOLIOIconShapeFactory.MoreDots(box)
        For Each pt As SKPoint In points
            DRAVOLIOIconPrimitivePainter.DrawFillCircle(ctx, pt.X, pt.Y, 1.25F, ctx.Color)
        Next
    End Sub

    ''' <summary>
    ''' Gear: an outer ring at 25% of the width, a small hub at 7.5%, and 8 ticks running from 36%
    ''' to 48% of the width out from the centre.
    ''' </summary>
    Private Shared Sub DrawSettings(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim cx As Single = box.MidX
        Dim cy As Single = box.MidY
        DRAVOLIOIconPrimitivePainter.DrawCircle(ctx, cx, cy, box.Width * 0.25F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawCircle(ctx, cx, cy, box.Width * 0.075F, 1.0F)
        DrawPath(ctx, DRAVOLIOIconShapeFactory.GearTicks(cx, cy, box.Width * 0.36F, box.Width * 0.48F, 8), 1.0F)
    End Sub

    ''' <summary>
    ''' Three centred lines that shorten downwards, inset 0%, 18% and 34% from each side, forming a
    ''' funnel outline.
    ''' </summary>
    Private Shared Sub DrawFilter(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left, box.Top + box.Height * 0.2F, box.Right, box.Top + box.Height * 0.2F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left + box.Width * 0.18F, box.MidY, box.Right - box.Width * 0.18F, box.MidY, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left + box.Width * 0.34F, box.Bottom - box.Height * 0.2F, box.Right - box.Width * 0.34F, box.Bottom - box.Height * 0.2F, 1.0F)
    End Sub

    ''' <summary>
    ''' Three left-aligned lines that lose 0%, 22% and 42% from the right, so they shorten from top
    ''' to bottom.
    ''' </summary>
    Private Shared Sub DrawSort(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left, box.Top + box.Height * 0.2F, box.Right, box.Top + box.Height * 0.2F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left, box.MidY, box.Right - box.Width * 0.22F, box.MidY, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left, box.Bottom - box.Height * 0.2F, box.Right - box.Width * 0.42F, box.Bottom - box.Height * 0.2F, 1.0F)
    End Sub

    ''' <summary>
    ''' 2×2 grid of rounded squares. The gap is 16% of the width and each cell is half of what
    ''' remains. With a width of 20: gap 3.2, size 8.4, cells start at 0 and 11.6, and the second
    ''' ends at 20.
    ''' </summary>
    Private Shared Sub DrawGridView(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim gap As Single = box.Width * 0.16F
        Dim size As Single = (box.Width - gap) * 0.5F
        For row As Integer = 0 To 1
            For col As Integer = 0 To 1
                Dim x As Single = box.Left + col * (size + gap)
                ' Rows also use size and gap taken from the width, so the cells fill the box
                ' height only when the box is square.
                Dim y As Single = box.Top + row * (size + gap)
                DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, New SKRect(x, y, x + size, y + size), 1.3F, 0.95F)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Three bullet rows at 18%, 50% and 82% of the height, each a dot plus a line starting 20% in.
    ''' </summary>
    Private Shared Sub DrawListView(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        For i As Integer = 0 To 2
            Dim y As Single = box.Top + box.Height * (0.18F + i * 0.32F)
            ' The bullet is centred on box.Left, so half of it lies left of the box edge.
            DRAVOLIOIconPrimitivePainter.DrawFillCircle(ctx, box.Left, y, 0.85F, ctx.Color)
            DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left + box.Width * 0.2F, y, box.Right, y, 0.95F)
        Next
    End Sub

    Private Shared Sub DrawDetailsView(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        For i As Integer = 0 To 2
            Dim y As Single = box.Top + box.Height * (0.12F + i * 0.34F)
            DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left, y, box.Right, y, 0.95F)
            DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left + box.Width * 0.24F, y + box.Height * 0.13F, box.Right, y + box.Height * 0.13F, 0.95F)
        Next
    End Sub

    ''' <summary>
    ''' A pencil stroke drawn as a diagonal from bottom-left to top-right, inset 20%, inside a frame
    ''' covering the whole content box.
    ''' </summary>
    Private Shared Sub DrawEdit(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, box, 3.0F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left + box.Width * 0.2F, box.Bottom - box.Height * 0.2F, box.Right - box.Width * 0.2F, box.Top + box.Height * 0.2F, 1.0F)
    End Sub

    Private Shared Sub DrawDelete(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        ' A simple trash can with lid and handle.
        Dim bodyBox As New SKRect(
            box.Left + box.Width * 0.14F,
            box.Top + box.Height * 0.32F,
            box.Right - box.Width * 0.14F,
            box.Bottom - box.Height * 0.04F)
        ' The lid sits at 24% of the height and the handle bar at 14%, both above the body, which
        ' starts at 32%.
        Dim lidY As Single = box.Top + box.Height * 0.24F
        Dim handleY As Single = box.Top + box.Height * 0.14F

        ' Lid
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx,
                                         box.Left + box.Width * 0.16F, lidY,
                                         box.Right - box.Width * 0.16F, lidY,
                                         1.0F)

        ' Handle on top
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx,
                                         box.MidX - box.Width * 0.12F, handleY,
                                         box.MidX + box.Width * 0.12F, handleY,
                                         1.0F)
        ' The two handle legs slant inwards, from ±8% of the width at the handle to ±4% at the
        ' lid.
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx,
                                         box.MidX - box.Width * 0.08F, handleY,
                                         box.MidX - box.Width * 0.04F, lidY,
                                         1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx,
                                         box.MidX + box.Width * 0.08F, handleY,
                                         box.MidX + box.Width * 0.04F, lidY,
                                         1.0F)

        ' Body
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, bodyBox, bodyBox.Width * 0.15F, 1.0F)
        ' The two inner ribs sit 34% in from each side of the body and span 20% to 82% of the
        ' body's height.
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx,
                                         bodyBox.Left + bodyBox.Width * 0.34F, bodyBox.Top + bodyBox.Height * 0.2F,
                                         bodyBox.Left + bodyBox.Width * 0.34F, bodyBox.Bottom - bodyBox.Height * 0.18F,
                                         1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx,
                                         bodyBox.Right - bodyBox.Width * 0.34F, bodyBox.Top + bodyBox.Height * 0.2F,
                                         bodyBox.Right - bodyBox.Width * 0.34F, bodyBox.Bottom - bodyBox.Height * 0.18F,
                                         1.0F)
    End Sub

    ''' <summary>
    ''' Two equal rectangles offset by 18% of the box on each axis: front up and right, back down
    ''' and left. In outline both borders show in full.
    ''' </summary>
    Private Shared Sub DrawCopy(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim front As New SKRect(box.Left + box.Width * 0.18F, box.Top, box.Right, box.Bottom - box.Height * 0.18F)
        Dim back As New SKRect(box.Left, box.Top + box.Height * 0.18F, box.Right - box.Width * 0.18F, box.Bottom)
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, front, 2.4F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, back, 2.4F, 1.0F)
    End Sub

    ''' <summary>
    ''' Scissors drawn as two full-box diagonals with a ring of radius 1.6 near each bottom corner,
    ''' inset 2.2 from the sides and bottom.
    ''' </summary>
    Private Shared Sub DrawCut(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left, box.Top, box.Right, box.Bottom, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Right, box.Top, box.Left, box.Bottom, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawCircle(ctx, box.Left + 2.2F, box.Bottom - 2.2F, 1.6F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawCircle(ctx, box.Right - 2.2F, box.Bottom - 2.2F, 1.6F, 1.0F)
    End Sub

    ''' <summary>
    ''' Clipboard board from 20% down plus a 6-unit-wide clip at the top centre; the clip reaches
    ''' 28%, so it overlaps the board's top edge.
    ''' </summary>
    Private Shared Sub DrawPaste(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim riser As New SKRect(box.Left, box.Top + box.Height * 0.2F, box.Right, box.Bottom)
        Dim clip As New SKRect(box.MidX - 3.0F, box.Top, box.MidX + 3.0F, box.Top + box.Height * 0.28F)
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, riser, 2.6F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, clip, 1.6F, 1.0F)
    End Sub

    ''' <summary>
    ''' Floppy outline: full-box frame, a label line at 28% of the height, and a shutter slot from
    ''' 72% to 92%.
    ''' </summary>
    Private Shared Sub DrawSave(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, box, 2.6F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left + box.Width * 0.18F, box.Top + box.Height * 0.28F, box.Right - box.Width * 0.18F, box.Top + box.Height * 0.28F, 1.0F)
        Dim inner As New SKRect(box.Left + box.Width * 0.24F, box.Bottom - box.Height * 0.28F, box.Right - box.Width * 0.24F, box.Bottom - box.Height * 0.08F)
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, inner, 1.2F, 1.0F)
    End Sub

    ''' <summary>
    ''' A short diagonal from 66% to 92% across, rising from 42% to 16% down, plus a small tick at
    ''' its upper end; it is always drawn over DrawSave's output.
    ''' </summary>
    Private Shared Sub DrawSaveAsMark(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Right - box.Width * 0.34F, box.Top + box.Height * 0.42F, box.Right - box.Width * 0.08F, box.Top + box.Height * 0.16F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Right - box.Width * 0.16F, box.Top + box.Height * 0.18F, box.Right - box.Width * 0.06F, box.Top + box.Height * 0.28F, 1.0F)
    End Sub

    ''' <summary>
    ''' Up arrow over a baseline: the shaft runs from 75% up to 12% of the height, the wings fall to
    ''' 34%, and the baseline lies on box.Bottom.
    ''' </summary>
    Private Shared Sub DrawUpload(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim cx As Single = box.MidX
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, cx, box.Bottom - box.Height * 0.25F, cx, box.Top + box.Height * 0.12F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, cx, box.Top + box.Height * 0.12F, cx - box.Width * 0.22F, box.Top + box.Height * 0.34F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, cx, box.Top + box.Height * 0.12F, cx + box.Width * 0.22F, box.Top + box.Height * 0.34F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left, box.Bottom, box.Right, box.Bottom, 1.0F)
    End Sub

    ''' <summary>
    ''' Tray from 48% of the height down, with an up arrow whose shaft ends at 46%, just above the
    ''' tray top. The shaft is moved 8% right of centre.
    ''' </summary>
    Private Shared Sub DrawExport(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim store As New SKRect(box.Left, box.Top + box.Height * 0.48F, box.Right, box.Bottom)
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, store, 2.4F, 1.0F)
        Dim cx As Single = box.MidX + box.Width * 0.08F
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, cx, box.Top, cx, box.Top + box.Height * 0.46F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, cx, box.Top, cx - box.Width * 0.22F, box.Top + box.Height * 0.22F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, cx, box.Top, cx + box.Width * 0.22F, box.Top + box.Height * 0.22F, 1.0F)
    End Sub

    ''' <summary>
    ''' The path is built fresh and disposed here. Colored style fills with the palette's Primary at
    ''' alpha 44 and strokes with Secondary at 230; any other style fills with the icon colour at
    ''' alpha 18 and strokes in the full icon colour.
    ''' </summary>
    Private Shared Sub DrawFolder(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Using path As SKPath = BuildFolderPath(box)
            If ctx.Style = DRAVOLIOIconStyle.Colored Then
                ' The fill is drawn before the stroke so the outline stays crisp on top of the
                ' translucent body.
                DRAVOLIOIconPrimitivePainter.DrawFillPath(ctx, path, DRAVOLIOIconMetrics.WithAlpha(ctx.Palette.Primary, 44))
                DRAVOLIOIconPrimitivePainter.DrawStrokePathWithColor(ctx, path, DRAVOLIOIconMetrics.WithAlpha(ctx.Palette.Secondary, 230), 0.95F)
            Else
                DRAVOLIOIconPrimitivePainter.DrawFillPath(ctx, path, DRAVOLIOIconMetrics.WithAlpha(ctx.Color, 18))
                DRAVOLIOIconPrimitivePainter.DrawStrokePathWithColor(ctx, path, ctx.Color, 0.95F)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same fill-then-stroke scheme as DrawFolder, with slightly different alphas: Primary 48 and
    ''' Secondary 220 when Colored, or the icon colour at alpha 14 otherwise.
    ''' </summary>
    Private Shared Sub DrawFile(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Using path As SKPath = BuildFilePath(box)
            If ctx.Style = DRAVOLIOIconStyle.Colored Then
                DRAVOLIOIconPrimitivePainter.DrawFillPath(ctx, path, DRAVOLIOIconMetrics.WithAlpha(ctx.Palette.Primary, 48))
                DRAVOLIOIconPrimitivePainter.DrawStrokePathWithColor(ctx, path, DRAVOLIOIconMetrics.WithAlpha(ctx.Palette.Secondary, 220), 0.95F)
            Else
                DRAVOLIOIconPrimitivePainter.DrawFillPath(ctx, path, DRAVOLIOIconMetrics.WithAlpha(ctx.Color, 14))
                DRAVOLIOIconPrimitivePainter.DrawStrokePathWithColor(ctx, path, ctx.Color, 0.95F)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Drive body spans 32% to 90% of the height with a 4-unit corner radius. Only Colored style
    ''' adds the fill and the indicator dot; other styles get a single stroked outline.
    ''' </summary>
    Private Shared Sub DrawDrive(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim body As New SKRect(box.Left + box.Width * 0.04F, box.Top + box.Height * 0.32F, box.Right - box.Width * 0.04F, box.Bottom - box.Height * 0.1F)
        If ctx.Style = DRAVOLIOIconStyle.Colored Then
            DRAVOLIOIconPrimitivePainter.DrawRoundRectFill(ctx, body, 4.0F, DRAVOLIOIconMetrics.WithAlpha(ctx.Palette.Primary, 42))
            DRAVOLIOIconPrimitivePainter.DrawRoundRectStroke(ctx, body, 4.0F, DRAVOLIOIconMetrics.WithAlpha(ctx.Palette.Secondary, 230), 0.95F)
            ' The indicator dot sits 3.2 in from the body's right edge and 3.0 up from its bottom,
            ' in the palette's Detail colour.
            DRAVOLIOIconPrimitivePainter.DrawFillCircle(ctx, body.Right - 3.2F, body.Bottom - 3.0F, 0.95F, DRAVOLIOIconMetrics.WithAlpha(ctx.Palette.Detail, 240))
        Else
            DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, body, 4.0F, 0.95F)
        End If
    End Sub

    ''' <summary>
    ''' Monitor: screen from 12% to 68% of the height, a stand from the screen bottom to 78%, and a
    ''' base line spanning the middle 44% of the width.
    ''' </summary>
    Private Shared Sub DrawComputer(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim screen As New SKRect(box.Left + box.Width * 0.08F, box.Top + box.Height * 0.12F, box.Right - box.Width * 0.08F, box.Top + box.Height * 0.68F)
        Dim baseY As Single = box.Top + box.Height * 0.78F
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, screen, 2.4F, 0.95F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.MidX, screen.Bottom, box.MidX, baseY, 0.95F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.Left + box.Width * 0.28F, baseY, box.Right - box.Width * 0.28F, baseY, 0.95F)
    End Sub

    ''' <summary>
    ''' The badge area is the bottom-right 32% square, 2% in from the edges; it is shrunk by 2.1
    ''' before the plus is built so the badge stays small, and it is drawn at weight 0.8.
    ''' </summary>
    Private Shared Sub DrawNewFolderBadge(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim badgeBox As New SKRect(box.Right - box.Width * 0.34F, box.Bottom - box.Height * 0.34F, box.Right - box.Width * 0.02F, box.Bottom - box.Height * 0.02F)
        DrawPath(ctx, DRAVOLIOIconShapeFactory.Plus(DRAVOLIOIconMetrics.Shrink(badgeBox, 2.1F)), 0.8F)
    End Sub

    ''' <summary>
    ''' Same badge size as NewFolder but placed from 26% to 58% of the height on the right side,
    ''' holding a right-pointing chevron.
    ''' </summary>
    Private Shared Sub DrawOpenFolderBadge(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim badgeBox As New SKRect(box.Right - box.Width * 0.34F, box.Top + box.Height * 0.26F, box.Right - box.Width * 0.02F, box.Top + box.Height * 0.58F)
        DrawPath(ctx, DRAVOLIOIconShapeFactory.Chevron(DRAVOLIOIconMetrics.Shrink(badgeBox, 2.1F), DRAVOLIOIconArrowDirection.Right), 0.8F)
    End Sub

    ''' <summary>
    ''' Ignores the box it is given and lays out on DRAVOLIOIconMetrics.ViewBox() instead; the curve
    ''' is stroked at 1.12 and the arrowhead is filled solid in the icon colour.
    ''' </summary>
    Private Shared Sub DrawUndo(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        If ctx Is Nothing Then
            Return
        End If

        Dim vb As SKRect = DRAVOLIOIconMetrics.ViewBox()
        Using cPath As SKPath = DRAVOLIOIconShapeFactory.UndoReturnCurve(vb)
            DRAVOLIOIconPrimitivePainter.DrawPath(ctx, cPath, 1.12F)
        End Using
        Using hPath As SKPath = DRAVOLIOIconShapeFactory.UndoArrowHead(vb)
            DRAVOLIOIconPrimitivePainter.DrawFillPath(ctx, hPath, ctx.Color)
        End Using
    End Sub

    ''' <summary>
    ''' Counter-clockwise rotate: an arc in a box shrunk by 2 with an arrowhead at 22% from its left
    ''' and 30% down, whose strokes point right and down.
    ''' </summary>
    Private Shared Sub DrawRotateLeft(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim arcBox As SKRect = DRAVOLIOIconMetrics.Shrink(box, 2.0F)
        DRAVOLIOIconPrimitivePainter.DrawArc(ctx, arcBox, -49.0F, 265.0F, 1.0F)
        Dim x As Single = arcBox.Left + arcBox.Width * 0.22F
        Dim y As Single = arcBox.Top + arcBox.Height * 0.3F
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, x, y, x + 3.2F, y - 0.2F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, x, y, x + 0.4F, y + 3.2F, 1.0F)
    End Sub

    ''' <summary>
    ''' Mirror of DrawRotateLeft: the arrowhead is at 22% from the right and its strokes point left.
    ''' The start angle is -36 here against -49 there, so the two arcs are not exact reflections.
    ''' </summary>
    Private Shared Sub DrawRotateRight(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim arcBox As SKRect = DRAVOLIOIconMetrics.Shrink(box, 2.0F)
        DRAVOLIOIconPrimitivePainter.DrawArc(ctx, arcBox, -36.0F, 265.0F, 1.0F)
        Dim x As Single = arcBox.Right - arcBox.Width * 0.22F
        Dim y As Single = arcBox.Top + arcBox.Height * 0.3F
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, x, y, x - 3.2F, y - 0.2F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, x, y, x - 0.4F, y + 3.2F, 1.0F)
    End Sub

    ''' <summary>
    ''' Shares the magnifier layout of DrawSearch, with the ring reduced from 28% to 27% of the
    ''' width. The sign's half-length is 46% of the radius, so with a width of 20 the radius is 5.4
    ''' and each bar half is about 2.48.
    ''' </summary>
    Private Shared Sub DrawZoom(ctx As DRAVOLIOIconDrawContext, box As SKRect, plus As Boolean)
        Dim cx As Single = box.Left + box.Width * 0.42F
        Dim cy As Single = box.Top + box.Height * 0.42F
        Dim radius As Single = box.Width * 0.27F
        DRAVOLIOIconPrimitivePainter.DrawCircle(ctx, cx, cy, radius, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, cx + radius * 0.72F, cy + radius * 0.72F, box.Right, box.Bottom, 1.0F)
        Dim w As Single = radius * 0.46F
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, cx - w, cy, cx + w, cy, 1.0F)
        ' Only ZoomIn adds the vertical bar; ZoomOut keeps just the horizontal one.
        If plus Then
            DRAVOLIOIconPrimitivePainter.DrawLine(ctx, cx, cy - w, cx, cy + w, 1.0F)
        End If
    End Sub

    ''' <summary>
    ''' A frame shrunk by 2.4 with a circular arrow inside it, shrunk a further 3.4; the arrowhead
    ''' is 18% in from the arc box's right and 36% down.
    ''' </summary>
    Private Shared Sub DrawResetView(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim frameBox As SKRect = DRAVOLIOIconMetrics.Shrink(box, 2.4F)
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, frameBox, 3.0F, 1.0F)
        Dim arcBox As SKRect = DRAVOLIOIconMetrics.Shrink(frameBox, 3.4F)
        DRAVOLIOIconPrimitivePainter.DrawArc(ctx, arcBox, -28.0F, 270.0F, 1.0F)
        Dim x As Single = arcBox.Right - arcBox.Width * 0.18F
        Dim y As Single = arcBox.Top + arcBox.Height * 0.36F
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, x, y, x - 2.8F, y - 0.2F, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, x, y, x - 0.4F, y + 2.8F, 1.0F)
    End Sub

    ''' <summary>
    ''' Four L-shaped corner brackets, each two strokes. The arm length is 28% of the frame's
    ''' shorter side, so a 14-unit frame gets arms of about 3.92.
    ''' </summary>
    Private Shared Sub DrawExpand(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim frameBox As SKRect = DRAVOLIOIconMetrics.Shrink(box, 2.6F)
        Dim inset As Single = Math.Min(frameBox.Width, frameBox.Height) * 0.28F
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, frameBox.Left, frameBox.Top + inset, frameBox.Left, frameBox.Top, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, frameBox.Left, frameBox.Top, frameBox.Left + inset, frameBox.Top, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, frameBox.Right - inset, frameBox.Top, frameBox.Right, frameBox.Top, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, frameBox.Right, frameBox.Top, frameBox.Right, frameBox.Top + inset, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, frameBox.Left, frameBox.Bottom - inset, frameBox.Left, frameBox.Bottom, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, frameBox.Left, frameBox.Bottom, frameBox.Left + inset, frameBox.Bottom, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, frameBox.Right - inset, frameBox.Bottom, frameBox.Right, frameBox.Bottom, 1.0F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, frameBox.Right, frameBox.Bottom - inset, frameBox.Right, frameBox.Bottom, 1.0F)
    End Sub

    ''' <summary>
    ''' Ring with a diameter of 92% of the width, a stem from 42% to 76% of the height, and a dot at
    ''' 25%.
    ''' </summary>
    Private Shared Sub DrawInfo(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        DRAVOLIOIconPrimitivePainter.DrawCircle(ctx, box.MidX, box.MidY, box.Width * 0.46F, 1.05F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.MidX, box.Top + box.Height * 0.42F, box.MidX, box.Bottom - box.Height * 0.24F, 1.05F)
        DRAVOLIOIconPrimitivePainter.DrawFillCircle(ctx, box.MidX, box.Top + box.Height * 0.25F, 1.25F, ctx.Color)
    End Sub

    ''' <summary>
    ''' Same ring as DrawInfo with a check in an inner box spanning 24% to 80% across and 28% to 75%
    ''' down.
    ''' </summary>
    Private Shared Sub DrawSuccess(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        DRAVOLIOIconPrimitivePainter.DrawCircle(ctx, box.MidX, box.MidY, box.Width * 0.46F, 1.05F)
        Dim checkBox As New SKRect(box.Left + box.Width * 0.24F, box.Top + box.Height * 0.28F, box.Right - box.Width * 0.2F, box.Bottom - box.Height * 0.25F)
        DrawPath(ctx, DRAVOLIOIconShapeFactory.Check(checkBox), 1.05F)
    End Sub

    ''' <summary>
    ''' Triangle with its apex at 8% of the height and its base at 90%, inset 12% on each side. The
    ''' stem runs from 34% to 69% and the dot sits at 80%, between the stem end and the base.
    ''' </summary>
    Private Shared Sub DrawWarning(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Using triangle As New SKPath()
            triangle.MoveTo(box.MidX, box.Top + box.Height * 0.08F)
            triangle.LineTo(box.Right - box.Width * 0.12F, box.Bottom - box.Height * 0.1F)
            triangle.LineTo(box.Left + box.Width * 0.12F, box.Bottom - box.Height * 0.1F)
            triangle.Close()
            DRAVOLIOIconPrimitivePainter.DrawPath(ctx, triangle, 1.05F)
        End Using
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, box.MidX, box.Top + box.Height * 0.34F, box.MidX, box.Bottom - box.Height * 0.31F, 1.05F)
        DRAVOLIOIconPrimitivePainter.DrawFillCircle(ctx, box.MidX, box.Bottom - box.Height * 0.2F, 1.25F, ctx.Color)
    End Sub

    ''' <summary>
    ''' Ring plus an X whose ends come from shrinking the box by 28% of its width, so the cross
    ''' scales with the icon.
    ''' </summary>
    Private Shared Sub DrawFailure(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        DRAVOLIOIconPrimitivePainter.DrawCircle(ctx, box.MidX, box.MidY, box.Width * 0.46F, 1.05F)
        Dim x As SKRect = DRAVOLIOIconMetrics.Shrink(box, box.Width * 0.28F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, x.Left, x.Top, x.Right, x.Bottom, 1.05F)
        DRAVOLIOIconPrimitivePainter.DrawLine(ctx, x.Right, x.Top, x.Left, x.Bottom, 1.05F)
    End Sub

    ''' <summary>
    ''' Ring with a question hook made of two cubic curves: an arch across the upper third that then
    ''' drops to a stem end at 62% of the height, with a dot at 82%.
    ''' </summary>
    Private Shared Sub DrawQuestion(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        DRAVOLIOIconPrimitivePainter.DrawCircle(ctx, box.MidX, box.MidY, box.Width * 0.46F, 1.05F)
        Using hook As New SKPath()
            hook.MoveTo(box.Left + box.Width * 0.31F, box.Top + box.Height * 0.34F)
            hook.CubicTo(box.Left + box.Width * 0.36F, box.Top + box.Height * 0.15F, box.Right - box.Width * 0.23F, box.Top + box.Height * 0.15F, box.Right - box.Width * 0.29F, box.Top + box.Height * 0.34F)
            hook.CubicTo(box.Right - box.Width * 0.32F, box.Top + box.Height * 0.46F, box.MidX, box.Top + box.Height * 0.47F, box.MidX, box.Top + box.Height * 0.62F)
            DRAVOLIOIconPrimitivePainter.DrawPath(ctx, hook, 1.05F)
        End Using
        DRAVOLIOIconPrimitivePainter.DrawFillCircle(ctx, box.MidX, box.Bottom - box.Height * 0.18F, 1.3F, ctx.Color)
    End Sub

    ''' <summary>
    ''' Padlock: body from 42% to 86% of the height with corner radius 12% of its width. The shackle
    ''' rectangle spans 16% to 58%, so its lower part lies behind the body.
    ''' </summary>
    Private Shared Sub DrawSecurity(ctx As DRAVOLIOIconDrawContext, box As SKRect)
        Dim body As New SKRect(box.Left + box.Width * 0.22F, box.Top + box.Height * 0.42F, box.Right - box.Width * 0.22F, box.Bottom - box.Height * 0.14F)
        Dim shackle As New SKRect(box.Left + box.Width * 0.31F, box.Top + box.Height * 0.16F, box.Right - box.Width * 0.31F, box.Top + box.Height * 0.58F)
        DRAVOLIOIconPrimitivePainter.DrawRoundRect(ctx, body, body.Width * 0.12F, 1.05F)
        DRAVOLIOIconPrimitivePainter.DrawArc(ctx, shackle, 180.0F, 180.0F, 1.05F)
    End Sub

    ''' <summary>
    ''' Returns a new closed folder outline the caller must dispose. With a 20-unit box at the
    ''' origin: left 0.8, right 19.2, top 3.6, bottom 18, tab end 9.2 and tab step 7.2.
    ''' </summary>
    Private Shared Function BuildFolderPath(box As SKRect) As SKPath
        Dim path As New SKPath()
        Dim left As Single = box.Left + box.Width * 0.04F
        Dim top As Single = box.Top + box.Height * 0.18F
        Dim right As Single = box.Right - box.Width * 0.04F
        Dim bottom As Single = box.Bottom - box.Height * 0.1F
        Dim tabRight As Single = left + box.Width * 0.42F
        Dim tabTop As Single = top + box.Height * 0.18F

        ' The outline starts past the rounded top-left corner, runs along the tab, steps down to
        ' tabTop with a quad curve, then goes round the body clockwise.
        path.MoveTo(left + 2.4F, top)
        path.LineTo(tabRight - 2.0F, top)
        ' The quad curve eases from the tab's top edge down to the body's top edge, ending 1.6 to
        ' the right of tabRight.
        path.QuadTo(tabRight, top, tabRight + 1.6F, tabTop)
        path.LineTo(right - 3.0F, tabTop)
        ' The body corners use radius 3 at top-right and 3.4 at the bottom, while the tab's
        ' top-left uses 2.4.
        path.QuadTo(right, tabTop, right, tabTop + 3.0F)
        path.LineTo(right, bottom - 3.4F)
        path.QuadTo(right, bottom, right - 3.4F, bottom)
        path.LineTo(left + 3.4F, bottom)
        path.QuadTo(left, bottom, left, bottom - 3.4F)
        path.LineTo(left, top + 2.4F)
        path.QuadTo(left, top, left + 2.4F, top)
        path.Close()
        Return path
    End Function

    ''' <summary>
    ''' Returns a new closed page outline the caller must dispose: top-right corner cut straight for
    ''' the folded corner, the other three rounded with radius 3.
    ''' </summary>
    Private Shared Function BuildFilePath(box As SKRect) As SKPath
        Dim body As New SKRect(box.Left + box.Width * 0.16F, box.Top + box.Height * 0.06F, box.Right - box.Width * 0.12F, box.Bottom - box.Height * 0.06F)
        Dim path As New SKPath()
        ' The fold size is 28% of the shorter body side. With a 20-unit box, the body is 14.4 wide
        ' and 17.6 tall, so the fold is about 4.03.
        Dim fold As Single = Math.Min(body.Width, body.Height) * 0.28F
        Dim radius As Single = 3.0F

        path.MoveTo(body.Left + radius, body.Top)
        path.LineTo(body.Right - fold, body.Top)
        ' A straight diagonal here forms the dog-ear; the rounded corners use QuadTo only on the
        ' other three corners.
        path.LineTo(body.Right, body.Top + fold)
        path.LineTo(body.Right, body.Bottom - radius)
        path.QuadTo(body.Right, body.Bottom, body.Right - radius, body.Bottom)
        path.LineTo(body.Left + radius, body.Bottom)
        path.QuadTo(body.Left, body.Bottom, body.Left, body.Bottom - radius)
        path.LineTo(body.Left, body.Top + radius)
        path.QuadTo(body.Left, body.Top, body.Left + radius, body.Top)
        path.Close()
        Return path
    End Function

    ''' <summary>
    ''' Convenience overload for callers that already hold a context: it unpacks canvas, bounds,
    ''' dpi, colour, style and palette and passes them to the main Draw, which builds a fresh
    ''' context from those values.
    ''' </summary>
    Friend Shared Sub Draw(ctx As DRAVOLIOIconDrawContext, kind As DRAVOLIOIconKind)
        If ctx Is Nothing Then
            Return
        End If

        Draw(ctx.Canvas, ctx.Bounds, ctx.Dpi, kind, ctx.Color, ctx.Style, ctx.Palette)
    End Sub
End Class

End Namespace
