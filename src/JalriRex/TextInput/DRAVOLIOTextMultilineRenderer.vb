' Paints a multiline text input from a layout snapshot in three passes: the selection highlight,
' then the line text, then the caret when focused. That order puts the text over the selection
' fill and the caret over both. Selection rectangles come from
' DRAVOLIOTextMultilineSelectionGeometry and are clipped to the snapshot's content rectangle, and
' lines or rectangles lying wholly above or below that area are skipped. Text is drawn one wrapped
' line at a time through DRAVOLIOShapedText with the snapshot's paint, and the caret is a 1px bar
' placed from the paragraph layout.
Option Explicit On
Option Strict On

Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.TextRendering

Namespace JalriRex.TextInput
    Friend NotInheritable Class DRAVOLIOTextMultilineRenderer
        Private Const CARET_WIDTH_PX As Single = 1.0F
        Private Const SELECTION_RADIUS_PX As Single = 2.0F

        ''' <summary>
        ''' The geometry helper has no fields, so one instance serves every draw call; it only turns
        ''' a selection range into per-line rectangles.
        ''' </summary>
        Private ReadOnly _selectionGeometry As New DRAVOLIOTextMultilineSelectionGeometry()

        Public Sub DrawFromSnapshot(canvas As SKCanvas,
                                    snap As DRAVOLIOTextInputLayoutSnapshot,
                                    theme As IInputTheme,
                                    hasFocus As Boolean)
            ' A missing snapshot part or a zero-sized content area draws nothing at all, not even
            ' the caret.
            If canvas Is Nothing Then Exit Sub
            If snap Is Nothing OrElse snap.Paint Is Nothing OrElse snap.ParagraphLayout Is Nothing Then Exit Sub
            If snap.ContentRect.Width <= 0 OrElse snap.ContentRect.Height <= 0 Then Exit Sub

            DrawSelection(canvas, snap, theme)
            DrawText(canvas, snap)
            If hasFocus Then DrawCaret(canvas, snap)
        End Sub

        Private Sub DrawSelection(canvas As SKCanvas,
                                  snap As DRAVOLIOTextInputLayoutSnapshot,
                                  theme As IInputTheme)
            If snap.SelectionLength <= 0 Then Exit Sub

            Dim rects = _selectionGeometry.BuildRects(snap.ParagraphLayout,
                                                      snap.SelectionStart,
                                                      snap.SelectionLength,
                                                      snap.Paint)
            If rects Is Nothing OrElse rects.Count = 0 Then Exit Sub

            Dim selectionColor = ResolveSelectionColor(theme)
            Using fill As New SKPaint With {
                                    .IsAntialias = True,
                                    .Style = SKPaintStyle.Fill,
                                    .Color = selectionColor
                                }
                For Each rect In rects
                    ' Rectangles with no width are dropped, as are those entirely above or below
                    ' the content area; the rest are trimmed to it, so a partly scrolled-out line
                    ' paints only its visible part.
                    If rect.IsEmpty OrElse rect.Right <= rect.Left Then Continue For
                    If rect.Bottom < snap.ContentRect.Top OrElse rect.Top > snap.ContentRect.Bottom Then Continue For

                    Dim clipped = ClipToContent(rect, snap.ContentRect)
                    If clipped.IsEmpty OrElse clipped.Right <= clipped.Left Then Continue For

                    canvas.DrawRoundRect(clipped, SELECTION_RADIUS_PX, SELECTION_RADIUS_PX, fill)
                Next
            End Using
        End Sub

        Private Shared Sub DrawText(canvas As SKCanvas,
                                    snap As DRAVOLIOTextInputLayoutSnapshot)
            Dim layout = snap.ParagraphLayout
            If layout Is Nothing Then Exit Sub

            For i = 0 To layout.LineCount - 1
                Dim line = layout.Lines(i)
                If line Is Nothing OrElse String.IsNullOrEmpty(line.Text) Then Continue For
                If line.Bounds.Bottom < snap.ContentRect.Top OrElse line.Bounds.Top > snap.ContentRect.Bottom Then Continue For

                ' The inline layout supplies the x where the line's text starts; a line without
                ' one is drawn from its left bound.
                Dim x = If(line.InlineLayout IsNot Nothing, line.InlineLayout.TextX, line.Bounds.Left)
                ' With crisp rendering the baseline goes through SnapBaseline; otherwise the
                ' layout's fractional baseline is used as is.
                Dim baselineY = If(snap.CrispRendering,
                                   DRAVOLIOTextCrispRendering.SnapBaseline(line.BaselineY),
                                   line.BaselineY)

                ' ConfigurePaint is applied to the snapshot's own paint, not a copy, before every
                ' line.
                DRAVOLIOTextCrispRendering.ConfigurePaint(snap.Paint)
                DRAVOLIOShapedText.Draw(canvas, line.Text, x, baselineY, snap.Paint)
            Next
        End Sub

        Private Shared Sub DrawCaret(canvas As SKCanvas,
                                     snap As DRAVOLIOTextInputLayoutSnapshot)
            Dim layout = snap.ParagraphLayout
            If layout Is Nothing OrElse snap.Paint Is Nothing Then Exit Sub

            Dim p = layout.GetCaretPoint(snap.CaretIndex)
            Dim line = layout.GetLineFromTextIndex(snap.CaretIndex)
            If line Is Nothing Then Exit Sub

            Dim caretX As Single = p.X
            ' On right-to-left lines the caret is moved 1px left of the caret point.
            If line.IsRtl Then caretX -= 1.0F
            ' Clamping keeps the whole 1px bar inside the content area. Without crisp rendering, x
            ' is rounded half away from zero, so 10.5 becomes 11 and the bar lands on whole
            ' pixels.
            caretX = ClampCaretX(caretX, snap.ContentRect, CARET_WIDTH_PX)
            caretX = If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapCaretX(caretX), CSng(Math.Round(caretX, MidpointRounding.AwayFromZero)))

            ' The bar spans the line's bounds inset by 1px at top and bottom, further limited to
            ' the content area inset by 1px.
            Dim caretTop As Single = Math.Max(snap.ContentRect.Top + 1.0F, line.Bounds.Top + 1.0F)
            Dim caretBottom As Single = Math.Min(snap.ContentRect.Bottom - 1.0F, line.Bounds.Bottom - 1.0F)
            ' If that leaves no height (a line under 2px tall, or one mostly outside the content
            ' area), the bar falls back to the font's ascent and descent around the baseline;
            ' SkiaSharp reports Ascent as negative, so BaselineY + Ascent lies above the baseline.
            If caretBottom <= caretTop Then
                Dim fm = snap.Paint.FontMetrics
                caretTop = Math.Max(snap.ContentRect.Top + 1.0F, line.BaselineY + fm.Ascent)
                caretBottom = Math.Min(snap.ContentRect.Bottom - 1.0F, line.BaselineY + fm.Descent)
            End If
            If caretBottom <= caretTop Then Exit Sub

            Using caretPaint As New SKPaint With {
                                        .IsAntialias = False,
                                        .Style = SKPaintStyle.Fill,
                                        .Color = snap.Paint.Color.WithAlpha(235)
                                    }
                canvas.DrawRect(New SKRect(caretX, caretTop, caretX + CARET_WIDTH_PX, caretBottom), caretPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Intersects the two rectangles edge by edge; when they don't overlap, the result has
        ''' Right below Left or Bottom above Top, which the caller rejects.
        ''' </summary>
        Private Shared Function ClipToContent(rect As SKRect, contentR As SKRect) As SKRect
            Return New SKRect(
            Math.Max(rect.Left, contentR.Left),
            Math.Max(rect.Top, contentR.Top),
            Math.Min(rect.Right, contentR.Right),
            Math.Min(rect.Bottom, contentR.Bottom))
        End Function

        ''' <summary>
        ''' Example with content Left 10 and Right 100: maxX is 99, so 120 becomes 99 and 5 becomes
        ''' 10. If the area is narrower than the caret, the left edge wins.
        ''' </summary>
        Private Shared Function ClampCaretX(value As Single, contentR As SKRect, caretWidth As Single) As Single
            Dim leftX = contentR.Left
            Dim maxX = contentR.Right - caretWidth
            If maxX < leftX Then Return leftX
            If value < leftX Then Return leftX
            If value > maxX Then Return maxX
            Return value
        End Function

        ''' <summary>
        ''' Alpha 72 of 255 keeps the highlight translucent; a null theme or a disabled focus ring
        ''' gives DeepSkyBlue at that same alpha.
        ''' </summary>
        Private Shared Function ResolveSelectionColor(theme As IInputTheme) As SKColor
            If theme IsNot Nothing AndAlso theme.States.Focused.Ring.Enabled Then
                Return theme.States.Focused.Ring.Color.WithAlpha(72)
            End If
            Return SKColors.DeepSkyBlue.WithAlpha(72)
        End Function

    End Class
End Namespace
