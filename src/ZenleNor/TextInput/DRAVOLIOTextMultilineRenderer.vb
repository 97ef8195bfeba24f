' Paints one prepared layout snapshot onto a Skia canvas in three passes: the selection highlight,
' then each visible line's text, then the caret when the control has focus. This order puts the
' text over the highlight and the caret over both. Selection rectangles come from the selection
' geometry helper, and the caret point and line come from the paragraph layout, so the renderer
' does no layout of its own. Lines and rectangles outside the snapshot's ContentRect are skipped
' vertically, highlights are clipped to it, and the caret is clamped inside it.
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.TextInput
''' <summary>
''' Internal multiline text, caret and selection renderer.
''' Draws the wrapped paragraph layout into the content rectangle supplied by
''' the control after computing a multiline layout snapshot. Foundation infrastructure for future DRAVOLIOTextInput multiline expansion.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextMultilineRenderer

#Region " Fields "

    Private Const CARET_WIDTH_PX As Single = 1.0F
    Private Const SELECTION_RADIUS_PX As Single = 2.0F

    ''' <summary>
    ''' Created once per renderer and reused on every draw.
    ''' </summary>
    Private ReadOnly _selectionGeometry As New DRAVOLIOTextMultilineSelectionGeometry
#End Region

#Region " Public Methods "

    Friend Sub DrawFromSnapshot(canvas As SKCanvas, snap As DRAVOLIOTextInputLayoutSnapshot, theme As IMASInputTheme,
                                hasFocus As Boolean)

        ' A missing canvas, snapshot, paint or layout, or an empty content area, ends the draw
        ' with nothing painted.
        If canvas Is Nothing OrElse snap Is Nothing OrElse snap.Paint Is Nothing OrElse snap.ParagraphLayout Is Nothing Then
            Return
        End If

        If snap.ContentRect.Width <= 0F OrElse snap.ContentRect.Height <= 0F Then
            Return
        End If

        DrawSelection(canvas, snap, theme)
        DrawText(canvas, snap)

        If hasFocus Then
            DrawCaret(canvas, snap)
        End If

    End Sub

    Private Sub DrawSelection(canvas As SKCanvas, snap As DRAVOLIOTextInputLayoutSnapshot, theme As IMASInputTheme)

        If snap.SelectionLength <= 0 Then Return

        Dim rects = _selectionGeometry.BuildRects(snap.ParagraphLayout, snap.SelectionStart, snap.SelectionLength, snap.Paint)
        If rects Is Nothing OrElse rects.Count = 0 Then Return

        Dim selectionColor = ResolveSelectionColor(theme)
        Using selectionPaint As New SkiaSharp.SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = selectionColor
            }
            For Each rect In rects
                If rect.IsEmpty OrElse rect.Right <= rect.Left Then Continue For
                ' Rectangles wholly above or below the content area are dropped; partly visible
                ' ones are cut down by ClipToContent, which can also trim them horizontally.
                If rect.Bottom < snap.ContentRect.Top OrElse rect.Top > snap.ContentRect.Bottom Then Continue For

                Dim clippedRect = ClipToContent(rect, snap.ContentRect)
                If clippedRect.IsEmpty OrElse clippedRect.Right <= clippedRect.Left Then Continue For

                canvas.DrawRoundRect(clippedRect, SELECTION_RADIUS_PX, SELECTION_RADIUS_PX, selectionPaint)
            Next

        End Using

    End Sub

    Private Shared Sub DrawText(canvas As SKCanvas, snap As DRAVOLIOTextInputLayoutSnapshot)

        Dim paragraphLayout = snap.ParagraphLayout
        If paragraphLayout Is Nothing Then Return

        For index = 0 To paragraphLayout.LineCount - 1
            Dim line = paragraphLayout.Lines(index)
            If line Is Nothing OrElse String.IsNullOrEmpty(line.Text) Then Continue For
            If line.Bounds.Bottom < snap.ContentRect.Top OrElse line.Bounds.Top > snap.ContentRect.Bottom Then Continue For

            ' Text starts at the inline layout's TextX when one exists, otherwise at the line's
            ' left edge. With crisp rendering, X and the baseline are snapped and the paint is
            ' configured for each drawn line.
            Dim x = If(line.InlineLayout IsNot Nothing, line.InlineLayout.TextX, line.Bounds.Left)
            If snap.CrispRendering Then x = DRAVOLIOTextCrispRendering.SnapTextX(x)
            Dim baselineY = If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapBaseline(line.BaselineY), line.BaselineY)
            If snap.CrispRendering Then DRAVOLIOTextCrispRendering.ConfigurePaint(snap.Paint)
            DRAVOLIOShapedText.Draw(canvas, line.Text, x, baselineY, snap.Paint)
        Next

    End Sub

    Private Shared Sub DrawCaret(canvas As SKCanvas, snap As DRAVOLIOTextInputLayoutSnapshot)

        Dim paragraphLayout = snap.ParagraphLayout
        If paragraphLayout Is Nothing OrElse snap.Paint Is Nothing Then Return

        Dim caretPoint = paragraphLayout.GetCaretPoint(snap.CaretIndex)
        Dim caretLine = paragraphLayout.GetLineFromTextIndex(snap.CaretIndex)
        If caretLine Is Nothing Then Return

        Dim caretX = caretPoint.X
        ' On right-to-left lines the bar is drawn to the left of the caret point: a point at X 100
        ' gives a bar from 99 to 100.
        If caretLine.IsRtl Then caretX -= CARET_WIDTH_PX
        ' Clamping subtracts the caret width so the whole bar fits: with content from 0 to 50, an
        ' X of 60 becomes 49 before snapping or rounding.
        caretX = ClampCaretX(caretX, snap.ContentRect, CARET_WIDTH_PX)
        caretX = If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapCaretX(caretX), CSng(Math.Round(caretX, MidpointRounding.AwayFromZero)))
        ' The bar is inset 1 pixel from both the line box and the content box. If that leaves no
        ' height, the font's ascent and descent around the baseline are used instead, and if that
        ' also fails no caret is drawn.
        Dim caretTop = Math.Max(snap.ContentRect.Top + 1.0F, caretLine.Bounds.Top + 1.0F)
        Dim caretBottom = Math.Min(snap.ContentRect.Bottom - 1.0F, caretLine.Bounds.Bottom - 1.0F)
        If caretBottom <= caretTop Then
            Dim metrics = DRAVOLIOTextMetrics.ResolveFontMetrics(snap.Paint)
            caretTop = Math.Max(snap.ContentRect.Top + 1.0F, caretLine.BaselineY + metrics.Ascent)
            caretBottom = Math.Min(snap.ContentRect.Bottom - 1.0F, caretLine.BaselineY + metrics.Descent)
        End If
        If caretBottom <= caretTop Then Return

        ' Antialiasing is off so the 1-pixel bar stays sharp; its color is the text color at alpha
        ' 235.
        Using caretPaint As New SKPaint With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Fill,
                .Color = snap.Paint.Color.WithAlpha(235)
            }

            canvas.DrawRect(New SKRect(caretX, caretTop, caretX + CARET_WIDTH_PX, caretBottom), caretPaint)

        End Using

    End Sub
#End Region

#Region " Functions "

    ''' <summary>
    ''' Intersects the two rectangles; with no horizontal overlap the result has Right at or below
    ''' Left, which the caller checks before drawing.
    ''' </summary>
    Private Shared Function ClipToContent(rect As SKRect, contentR As SKRect) As SKRect
        Return New SKRect(Math.Max(rect.Left, contentR.Left), Math.Max(rect.Top, contentR.Top), Math.Min(rect.Right, contentR.Right), Math.Min(rect.Bottom, contentR.Bottom))
    End Function

    ''' <summary>
    ''' If the content is narrower than the caret, the bar is pinned to the left edge.
    ''' </summary>
    Private Shared Function ClampCaretX(value As Single, contentR As SKRect, caretWidth As Single) As Single
        Dim minX = contentR.Left
        Dim maxX = contentR.Right - caretWidth
        If maxX < minX Then Return minX
        If value < minX Then Return minX
        If value > maxX Then Return maxX
        Return value
    End Function

    Private Shared Function ResolveSelectionColor(theme As IMASInputTheme) As SKColor
        ' The highlight uses the focused ring color when that ring is enabled and deep sky blue
        ' otherwise, both at alpha 72.
        If theme IsNot Nothing AndAlso theme.States.Focused.Ring.Enabled Then
            Return theme.States.Focused.Ring.Color.WithAlpha(72)
        End If
        Return SKColors.DeepSkyBlue.WithAlpha(72)
    End Function

#End Region

End Class

End Namespace
