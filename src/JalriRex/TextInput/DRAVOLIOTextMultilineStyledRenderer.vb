' Paints a multiline text input with syntax colouring, and falls back to
' DRAVOLIOTextMultilineRenderer when there is no highlighter, paint or paragraph layout. It draws
' in the same order as that renderer: selection, then text, then a focused caret. The highlighter
' runs on the snapshot's whole display text once per draw, and its spans are sorted by start. Each
' visible wrapped line is then split into styled and unstyled runs, each drawn at the x the inline
' layout gives for its first character. Every line or run gets its own clone of the snapshot
' paint, so colour, typeface and font-profile changes stay local to that draw.
Option Explicit On
Option Strict On

Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.Diagnostics
Imports JalriRex.TextRendering

Namespace JalriRex.TextInput
    Friend NotInheritable Class DRAVOLIOTextMultilineStyledRenderer
        Private Const CARET_WIDTH_PX As Single = 1.0F
        Private Const SELECTION_RADIUS_PX As Single = 2.0F

        ''' <summary>
        ''' Handles whole snapshots that lack a highlighter, paint or layout; its own guards then
        ''' decide whether anything is drawn.
        ''' </summary>
        Private ReadOnly _fallbackRenderer As New DRAVOLIOTextMultilineRenderer()
        Private ReadOnly _selectionGeometry As New DRAVOLIOTextMultilineSelectionGeometry()

        Public Sub DrawFromSnapshot(canvas As SKCanvas,
                                    snap As DRAVOLIOTextInputLayoutSnapshot,
                                    theme As IInputTheme,
                                    hasFocus As Boolean,
                                    highlighter As IMASTextSyntaxHighlighter,
                                    fontProfile As DRAVOLIOTextInputFontProfile)
            If canvas Is Nothing OrElse snap Is Nothing Then Exit Sub
            ' The fallback check comes before the content-size check, so a missing highlighter
            ' hands the snapshot over even when the content area is empty.
            If highlighter Is Nothing OrElse snap.Paint Is Nothing OrElse snap.ParagraphLayout Is Nothing Then
                _fallbackRenderer.DrawFromSnapshot(canvas, snap, theme, hasFocus)
                Exit Sub
            End If
            If snap.ContentRect.Width <= 0 OrElse snap.ContentRect.Height <= 0 Then Exit Sub

            DrawSelection(canvas, snap, theme)
            DrawStyledText(canvas, snap, highlighter, fontProfile)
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

            Using fill As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveSelectionColor(theme)
            }
                For Each rect In rects
                    ' Same filtering as the plain renderer: zero-width or vertically off-screen
                    ' rectangles are skipped, and the rest are trimmed to the content area before
                    ' being drawn with a 2px corner radius.
                    If rect.IsEmpty OrElse rect.Right <= rect.Left Then Continue For
                    If rect.Bottom < snap.ContentRect.Top OrElse rect.Top > snap.ContentRect.Bottom Then Continue For

                    Dim clipped = ClipToContent(rect, snap.ContentRect)
                    If clipped.IsEmpty OrElse clipped.Right <= clipped.Left Then Continue For
                    canvas.DrawRoundRect(clipped, SELECTION_RADIUS_PX, SELECTION_RADIUS_PX, fill)
                Next
            End Using
        End Sub

        Private Shared Sub DrawStyledText(canvas As SKCanvas,
                                          snap As DRAVOLIOTextInputLayoutSnapshot,
                                          highlighter As IMASTextSyntaxHighlighter,
                                          fontProfile As DRAVOLIOTextInputFontProfile)
            Dim layout = snap.ParagraphLayout
            If layout Is Nothing Then Exit Sub

            ' A null display text is highlighted as an empty string.
            Dim displayText = If(snap.DisplayText, String.Empty)
            Dim spans As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan) = Nothing
            ' Any exception from the highlighter is absorbed and leaves the text without spans, so
            ' every line is drawn plain instead of the whole draw failing.
            Try
                spans = highlighter.GetSpans(displayText)
            Catch
                spans = Nothing
            End Try

            Dim sortedSpans As List(Of DRAVOLIOTextSyntaxSpan) = Nothing
            ' The copy is sorted by Start because DrawStyledLine walks spans in order and stops at
            ' the first one past the line's end; the highlighter's own list is left untouched.
            If spans IsNot Nothing AndAlso spans.Count > 0 Then
                sortedSpans = New List(Of DRAVOLIOTextSyntaxSpan)(spans)
                sortedSpans.Sort(Function(a, b) a.Start.CompareTo(b.Start))
            End If

            For i = 0 To layout.LineCount - 1
                Dim line = layout.Lines(i)
                ' Empty lines and lines wholly above or below the content area are skipped before
                ' any run splitting.
                If line Is Nothing OrElse String.IsNullOrEmpty(line.Text) Then Continue For
                If line.Bounds.Bottom < snap.ContentRect.Top OrElse line.Bounds.Top > snap.ContentRect.Bottom Then Continue For

                ' Right-to-left lines, lines without an inline layout and text without spans are
                ' drawn as one plain run per line.
                If line.IsRtl OrElse line.InlineLayout Is Nothing OrElse sortedSpans Is Nothing OrElse sortedSpans.Count = 0 Then
                    DrawPlainLine(canvas, snap, line, fontProfile)
                Else
                    DrawStyledLine(canvas, snap, line, sortedSpans, fontProfile)
                End If
            Next
        End Sub

        Private Shared Sub DrawPlainLine(canvas As SKCanvas,
                                         snap As DRAVOLIOTextInputLayoutSnapshot,
                                         line As DRAVOLIOTextWrappedLine,
                                         fontProfile As DRAVOLIOTextInputFontProfile)
            If line Is Nothing OrElse String.IsNullOrEmpty(line.Text) Then Exit Sub

            Dim x = If(line.InlineLayout IsNot Nothing, line.InlineLayout.TextX, line.Bounds.Left)
            ' The snapshot paint is cloned, so the font profile, which receives the line text,
            ' changes only this line's paint.
            Using paint = snap.Paint.Clone()
                If fontProfile IsNot Nothing Then
                    fontProfile.ApplyToPaint(paint, line.Text)
                End If
                DRAVOLIOTextCrispRendering.ConfigurePaint(paint)
                DRAVOLIOShapedText.Draw(canvas,
                                   line.Text,
                                   x,
                                   If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapBaseline(line.BaselineY), line.BaselineY),
                                   paint)
            End Using
        End Sub

        Private Shared Sub DrawStyledLine(canvas As SKCanvas,
                                          snap As DRAVOLIOTextInputLayoutSnapshot,
                                          line As DRAVOLIOTextWrappedLine,
                                          spans As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan),
                                          fontProfile As DRAVOLIOTextInputFontProfile)
            ' lineEndExclusive comes from StartIndex + Length. cursor is the first index on the
            ' line not yet drawn, and it only moves forward.
            Dim lineStart = line.StartIndex
            Dim lineEndExclusive = line.StartIndex + line.Length
            Dim cursor = lineStart

            For Each span0 In spans
                If span0 Is Nothing OrElse span0.Length <= 0 Then Continue For

                ' The overlap is the span clipped to the line. Spans ending at or before the line
                ' start are skipped, and the first span starting at or after the line end ends the
                ' loop, which relies on the sort done in DrawStyledText.
                Dim overlapStart = Math.Max(span0.Start, lineStart)
                Dim overlapEnd = Math.Min(span0.Start + span0.Length, lineEndExclusive)
                If overlapEnd <= lineStart Then Continue For
                If overlapStart >= lineEndExclusive Then Exit For

                If overlapStart > cursor Then
                    DrawLineRun(canvas, snap, line, cursor, overlapStart - cursor, Nothing, fontProfile)
                End If

                ' A span that starts before the cursor is still drawn from its own start, over
                ' text already drawn; Math.Max keeps the cursor from moving back.
                DrawLineRun(canvas, snap, line, overlapStart, overlapEnd - overlapStart, span0.Style, fontProfile)
                cursor = Math.Max(cursor, overlapEnd)
            Next

            ' Whatever follows the last span on this line is drawn unstyled.
            If cursor < lineEndExclusive Then
                DrawLineRun(canvas, snap, line, cursor, lineEndExclusive - cursor, Nothing, fontProfile)
            End If
        End Sub

        Private Shared Sub DrawLineRun(canvas As SKCanvas,
                                       snap As DRAVOLIOTextInputLayoutSnapshot,
                                       line As DRAVOLIOTextWrappedLine,
                                       globalStart As Integer,
                                       length As Integer,
                                       style As DRAVOLIOTextSyntaxStyle,
                                       fontProfile As DRAVOLIOTextInputFontProfile)
            If line Is Nothing OrElse line.InlineLayout Is Nothing OrElse length <= 0 Then Exit Sub

            ' The global start becomes an offset into line.Text, and a run starting outside the
            ' line's text is dropped. The length is cut to what remains, so offset 6 with length 5
            ' on an 8-character line draws 2 characters.
            Dim localStart = globalStart - line.StartIndex
            If localStart < 0 OrElse localStart >= line.Text.Length Then Exit Sub

            Dim safeLength = Math.Min(length, line.Text.Length - localStart)
            If safeLength <= 0 Then Exit Sub

            Dim runText = line.Text.Substring(localStart, safeLength)
            ' The run is placed at the caret x of its first character, so adjacent runs line up
            ' with the inline layout's positions.
            Dim x = line.InlineLayout.GetCaretX(localStart)

            Using paint = snap.Paint.Clone()
                ' A style with a foreground replaces the paint colour; without one the snapshot
                ' colour stays.
                If style IsNot Nothing Then
                    If style.Foreground.HasValue Then paint.Color = style.Foreground.Value
                End If
                ' A style's font family takes precedence over the font profile: the typeface is
                ' looked up by family name and replaces the paint's if found, and failures go to
                ' DRAVOLIOExceptionSilencer while the cloned typeface stays. Only runs without a
                ' style family get the font profile, applied with the run's own text.
                If style IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(style.FontFamily) Then
                    Try
                        Dim typeface = SKTypeface.FromFamilyName(style.FontFamily)
                        If typeface IsNot Nothing Then paint.Typeface = typeface
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DrawLineRun")
                    End Try
                Else
                    If fontProfile IsNot Nothing Then fontProfile.ApplyToPaint(paint, runText)
                End If

                DRAVOLIOTextCrispRendering.ConfigurePaint(paint)
                DRAVOLIOShapedText.Draw(canvas,
                                   runText,
                                   x,
                                   If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapBaseline(line.BaselineY), line.BaselineY),
                                   paint)
            End Using
        End Sub

        Private Shared Sub DrawCaret(canvas As SKCanvas,
                                     snap As DRAVOLIOTextInputLayoutSnapshot)
            Dim layout = snap.ParagraphLayout
            If layout Is Nothing OrElse snap.Paint Is Nothing Then Exit Sub

            Dim p = layout.GetCaretPoint(snap.CaretIndex)
            Dim line = layout.GetLineFromTextIndex(snap.CaretIndex)
            If line Is Nothing Then Exit Sub

            Dim caretX As Single = p.X
            ' As in the plain renderer, the caret moves 1px left on right-to-left lines and is
            ' kept between Left and Right - 1. It is rounded half away from zero unless crisp
            ' rendering snaps it.
            If line.IsRtl Then caretX -= 1.0F
            caretX = Math.Max(snap.ContentRect.Left, Math.Min(snap.ContentRect.Right - 1.0F, caretX))
            caretX = If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapCaretX(caretX), CSng(Math.Round(caretX, MidpointRounding.AwayFromZero)))

            ' The bar covers the line bounds inset by 1px, limited to the content area inset by
            ' 1px. There is no fallback to font metrics here, so when that band has no height the
            ' caret is not drawn.
            Dim caretTop As Single = Math.Max(snap.ContentRect.Top + 1.0F, line.Bounds.Top + 1.0F)
            Dim caretBottom As Single = Math.Min(snap.ContentRect.Bottom - 1.0F, line.Bounds.Bottom - 1.0F)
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
        ''' Edge-wise intersection; when the rectangles don't overlap, the result is inverted, and
        ''' DrawSelection discards it.
        ''' </summary>
        Private Shared Function ClipToContent(rect As SKRect, contentR As SKRect) As SKRect
            Return New SKRect(
                Math.Max(rect.Left, contentR.Left),
                Math.Max(rect.Top, contentR.Top),
                Math.Min(rect.Right, contentR.Right),
                Math.Min(rect.Bottom, contentR.Bottom))
        End Function

        ''' <summary>
        ''' A disabled focus ring or a null theme gives DeepSkyBlue; either colour gets alpha 72, so
        ''' the selection stays translucent under the text.
        ''' </summary>
        Private Shared Function ResolveSelectionColor(theme As IInputTheme) As SKColor
            If theme IsNot Nothing AndAlso theme.States.Focused.Ring.Enabled Then
                Return theme.States.Focused.Ring.Color.WithAlpha(72)
            End If
            Return SKColors.DeepSkyBlue.WithAlpha(72)
        End Function

    End Class
End Namespace
