' Paints one frame of a multiline input from a layout snapshot, colouring text runs from a syntax
' highlighter's spans. DrawFromSnapshot hands the whole frame to DRAVOLIOTextMultilineRenderer
' when the highlighter, paint or paragraph layout is missing. Otherwise it paints the selection,
' then the text, then the caret, so text sits over the selection tint and the caret over both.
' Text is drawn one visible wrapped line at a time. Right-to-left lines go through DrawPlainLine
' as a single run, and left-to-right lines are cut by DrawStyledLine into styled and unstyled
' pieces that DrawLineRun places using the line's inline caret geometry.
Imports SkiaSharp
Imports ZenleNor.Theming

Namespace ZenleNor.TextInput
    ''' <summary>
    ''' Draws styled multiline text using syntax highlighting while preserving RTL-safe shaped rendering.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMultilineStyledRenderer

        ''' <summary>
        ''' Caret width in pixels. DrawCaret uses it to shift right-to-left carets to the left of
        ''' their point and to keep the whole bar inside the content rect.
        ''' </summary>
        Private Const CARET_WIDTH_PX As Single = 1.0F
        ''' <summary>
        ''' Corner radius for the rounded selection rectangles.
        ''' </summary>
        Private Const SELECTION_RADIUS_PX As Single = 2.0F

        ''' <summary>
        ''' Draws the whole frame when styled drawing cannot run.
        ''' </summary>
        Private ReadOnly _fallbackRenderer As DRAVOLIOTextMultilineRenderer
        ''' <summary>
        ''' Turns a selection range into rectangles, one set per wrapped line.
        ''' </summary>
        Private ReadOnly _selectionGeometry As DRAVOLIOTextMultilineSelectionGeometry

        Public Sub New()
            Me._fallbackRenderer = New DRAVOLIOTextMultilineRenderer()
            Me._selectionGeometry = New DRAVOLIOTextMultilineSelectionGeometry()
        End Sub

        ''' <summary>
        ''' Draws the current multiline frame, applying syntax colors when a highlighter is present.
        ''' </summary>
        Friend Sub DrawFromSnapshot(canvas As SKCanvas,
                                    snap As DRAVOLIOTextInputLayoutSnapshot,
                                    theme As IMASInputTheme,
                                    hasFocus As Boolean,
                                    highlighter As IMASTextSyntaxHighlighter,
                                    fontProfile As DRAVOLIOTextInputFontProfile)
            ' Nothing at all is drawn without a canvas or snapshot.
            If canvas Is Nothing OrElse snap Is Nothing Then Return

            ' With no highlighter, paint or paragraph layout, the plain renderer draws everything,
            ' including selection and caret, and none of the steps below run.
            If highlighter Is Nothing OrElse snap.Paint Is Nothing OrElse snap.ParagraphLayout Is Nothing Then
                Me._fallbackRenderer.DrawFromSnapshot(canvas, snap, theme, hasFocus)
                Return
            End If

            ' A zero or negative content area draws nothing, not even the caret.
            If snap.ContentRect.Width <= 0 OrElse snap.ContentRect.Height <= 0 Then Return

            ' Selection is painted first so the glyphs drawn next stay readable on top of the
            ' tint.
            Me.DrawSelection(canvas, snap, theme)
            DRAVOLIOTextMultilineStyledRenderer.DrawStyledText(canvas, snap, highlighter, fontProfile)

            If hasFocus Then DRAVOLIOTextMultilineStyledRenderer.DrawCaret(canvas, snap)
        End Sub

        ''' <summary>
        ''' Draws the current multiline selection geometry using a slightly translucent theme-aware tint.
        ''' </summary>
        Private Sub DrawSelection(canvas As SKCanvas,
                                  snap As DRAVOLIOTextInputLayoutSnapshot,
                                  theme As IMASInputTheme)
            ' A collapsed selection (length zero) paints nothing.
            If snap.SelectionLength <= 0 Then Return

            Dim rects As IReadOnlyList(Of SKRect) = Me._selectionGeometry.BuildRects(snap.ParagraphLayout, snap.SelectionStart, snap.SelectionLength, snap.Paint)
            If rects Is Nothing OrElse rects.Count = 0 Then Return

            Using selectionPaint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = DRAVOLIOTextMultilineStyledRenderer.ResolveSelectionColor(theme)
            }
                ' Rects wholly above or below the content area are skipped and the rest are
                ' clipped. For example, a rect spanning Y -5..15 in a content rect with Top 0
                ' becomes 0..15.
                For Each rc As SKRect In rects
                    If rc.IsEmpty OrElse rc.Right <= rc.Left Then Continue For
                    If rc.Bottom < snap.ContentRect.Top OrElse rc.Top > snap.ContentRect.Bottom Then Continue For

                    Dim clipped As SKRect = DRAVOLIOTextMultilineStyledRenderer.ClipToContent(rc, snap.ContentRect)
                    If clipped.IsEmpty OrElse clipped.Right <= clipped.Left Then Continue For

                    canvas.DrawRoundRect(clipped, DRAVOLIOTextMultilineStyledRenderer.SELECTION_RADIUS_PX, DRAVOLIOTextMultilineStyledRenderer.SELECTION_RADIUS_PX, selectionPaint)
                Next rc
            End Using
        End Sub

        ''' <summary>
        ''' Draws each visible wrapped line by subdividing it on syntax boundaries and shaping every run.
        ''' </summary>
        Private Shared Sub DrawStyledText(canvas As SKCanvas,
                                          snap As DRAVOLIOTextInputLayoutSnapshot,
                                          highlighter As IMASTextSyntaxHighlighter,
                                          fontProfile As DRAVOLIOTextInputFontProfile)
            Dim paragraphLayout As DRAVOLIOTextParagraphLayout = snap.ParagraphLayout
            If paragraphLayout Is Nothing Then Return

            ' A null display text is highlighted as an empty string.
            Dim fullText As String = If(snap.DisplayText, String.Empty)
            Dim spans As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan) = Nothing

            ' Highlighter failures are swallowed, so a broken highlighter falls back to plain,
            ' uncoloured lines instead of breaking the paint.
            Try
                spans = highlighter.GetSpans(fullText)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
                spans = Nothing
            End Try

            Dim sortedSpans As List(Of DRAVOLIOTextSyntaxSpan) = Nothing
            If spans IsNot Nothing AndAlso spans.Count > 0 Then
                ' The spans are copied before sorting, so the highlighter's own list is not
                ' reordered. DrawStyledLine's early exit assumes this ascending start order.
                sortedSpans = New List(Of DRAVOLIOTextSyntaxSpan)(spans)
                sortedSpans.Sort(AddressOf DRAVOLIOTextInputStyledRenderer.CompareSpanStart)
            End If

            For lineIndex As Integer = 0 To paragraphLayout.LineCount - 1
                Dim line As DRAVOLIOTextWrappedLine = paragraphLayout.Lines(lineIndex)
                ' Empty lines have no glyphs. Lines whose bounds lie fully outside the content
                ' rect's vertical range are culled before any shaping work.
                If line Is Nothing OrElse String.IsNullOrEmpty(line.Text) Then Continue For
                If line.Bounds.Bottom < snap.ContentRect.Top OrElse line.Bounds.Top > snap.ContentRect.Bottom Then Continue For

                ' Right-to-left lines, and lines without an inline layout, are shaped as a single
                ' run in the base colour; syntax colouring is applied only to left-to-right lines.
                If line.IsRtl OrElse line.InlineLayout Is Nothing OrElse sortedSpans Is Nothing OrElse sortedSpans.Count = 0 Then
                    DRAVOLIOTextMultilineStyledRenderer.DrawPlainLine(canvas, snap, line, fontProfile)
                Else
                    DRAVOLIOTextMultilineStyledRenderer.DrawStyledLine(canvas, snap, line, sortedSpans, fontProfile)
                End If
            Next lineIndex
        End Sub

        ''' <summary>
        ''' Draws a wrapped line without syntax subdivision.
        ''' </summary>
        Private Shared Sub DrawPlainLine(canvas As SKCanvas,
                                         snap As DRAVOLIOTextInputLayoutSnapshot,
                                         line As DRAVOLIOTextWrappedLine,
                                         fontProfile As DRAVOLIOTextInputFontProfile)
            If line Is Nothing OrElse String.IsNullOrEmpty(line.Text) Then Return

            ' Without an inline layout the run starts at the line's left edge. In crisp mode X and
            ' the baseline are both snapped.
            Dim lineX As Single = If(line.InlineLayout IsNot Nothing, line.InlineLayout.TextX, line.Bounds.Left)
            If snap.CrispRendering Then lineX = DRAVOLIOTextCrispRendering.SnapTextX(lineX)

            Using paint As SKPaint = snap.Paint.Clone()
                ' The font profile is applied to a clone, so the snapshot's shared paint is left
                ' unchanged.
                If fontProfile IsNot Nothing Then fontProfile.ApplyToPaint(paint, line.Text)
                If snap.CrispRendering Then DRAVOLIOTextCrispRendering.ConfigurePaint(paint)
                ZenleNor.TextRendering.DRAVOLIOShapedText.Draw(canvas,
                                        line.Text,
                                        lineX,
                                        If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapBaseline(line.BaselineY), line.BaselineY),
                                        paint)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a single wrapped line by slicing it into syntax-coloured text runs.
        ''' </summary>
        Private Shared Sub DrawStyledLine(canvas As SKCanvas,
                                          snap As DRAVOLIOTextInputLayoutSnapshot,
                                          line As DRAVOLIOTextWrappedLine,
                                          spans As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan),
                                          fontProfile As DRAVOLIOTextInputFontProfile)
            ' Walks the sorted spans with a cursor that marks how far the line has been drawn,
            ' filling gaps with base-colour runs. Example: a line covering indices 10..30 with
            ' spans [5,15) and [20,25) draws 10..15 styled, 15..20 plain, 20..25 styled, then
            ' 25..30 plain.
            Dim lineStart As Integer = line.StartIndex
            Dim lineEndExclusive As Integer = line.StartIndex + line.Length
            Dim cursor As Integer = lineStart

            For Each span As DRAVOLIOTextSyntaxSpan In spans
                If span Is Nothing OrElse span.Length <= 0 Then Continue For

                ' Each span is clipped to the line. Spans ending at or before the line start are
                ' skipped, and the first span starting at or past the line end stops the loop.
                Dim spanStart As Integer = Math.Max(span.Start, lineStart)
                Dim spanEndExclusive As Integer = Math.Min(span.Start + span.Length, lineEndExclusive)
                If spanEndExclusive <= lineStart Then Continue For
                If spanStart >= lineEndExclusive Then Exit For

                If spanStart > cursor Then
                    DRAVOLIOTextMultilineStyledRenderer.DrawLineRun(canvas, snap, line, cursor, spanStart - cursor, Nothing, fontProfile)
                End If

                DRAVOLIOTextMultilineStyledRenderer.DrawLineRun(canvas, snap, line, spanStart, spanEndExclusive - spanStart, span.Style, fontProfile)
                ' Max keeps the cursor from moving backwards when a span lies inside an earlier
                ' one. Such overlapping spans are still drawn, with later ones painted over
                ' earlier ones.
                cursor = Math.Max(cursor, spanEndExclusive)
            Next span

            ' Any text after the last span is drawn in the base colour.
            If cursor < lineEndExclusive Then
                DRAVOLIOTextMultilineStyledRenderer.DrawLineRun(canvas, snap, line, cursor, lineEndExclusive - cursor, Nothing, fontProfile)
            End If
        End Sub

        ''' <summary>
        ''' Draws one shaped line run using the supplied colour style or the base input paint when no style is present.
        ''' </summary>
        Private Shared Sub DrawLineRun(canvas As SKCanvas,
                                       snap As DRAVOLIOTextInputLayoutSnapshot,
                                       line As DRAVOLIOTextWrappedLine,
                                       globalStart As Integer,
                                       length As Integer,
                                       style As DRAVOLIOTextSyntaxStyle,
                                       fontProfile As DRAVOLIOTextInputFontProfile)
            If line Is Nothing OrElse line.InlineLayout Is Nothing OrElse length <= 0 Then Return

            ' Converts the global start to a line-local offset. Offsets outside the line text draw
            ' nothing, and the length is trimmed to the line end.
            Dim localStart As Integer = globalStart - line.StartIndex
            If localStart < 0 OrElse localStart >= line.Text.Length Then Return

            Dim safeLength As Integer = Math.Min(length, line.Text.Length - localStart)
            If safeLength <= 0 Then Return

            Dim runText As String = line.Text.Substring(localStart, safeLength)
            ' Each run starts at the caret X of its first character, so glyph positions match
            ' caret and selection geometry on the left-to-right lines sent here.
            Dim runX As Single = line.InlineLayout.GetCaretX(localStart)

            ' The snapshot paint is cloned per run so colour and typeface changes do not leak into
            ' other runs.
            Using paint As SKPaint = snap.Paint.Clone()
                If style IsNot Nothing Then
                    If style.Foreground.HasValue Then paint.Color = style.Foreground.Value
                End If

                ' A style's font family takes precedence over the font profile, which is applied
                ' only when the style names no family. If the family cannot be resolved, the
                ' cloned typeface is kept.
                If style IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(style.FontFamily) Then
                    Try
                        Dim tf As SKTypeface = SKTypeface.FromFamilyName(style.FontFamily)
                        If tf IsNot Nothing Then paint.Typeface = tf
                    Catch ex As Exception
                        ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
                    End Try
                ElseIf fontProfile IsNot Nothing Then
                    fontProfile.ApplyToPaint(paint, runText)
                End If

                If snap.CrispRendering Then DRAVOLIOTextCrispRendering.ConfigurePaint(paint)
                If snap.CrispRendering Then runX = DRAVOLIOTextCrispRendering.SnapTextX(runX)
                ZenleNor.TextRendering.DRAVOLIOShapedText.Draw(canvas,
                                        runText,
                                        runX,
                                        If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapBaseline(line.BaselineY), line.BaselineY),
                                        paint)
            End Using
        End Sub

        ''' <summary>
        ''' Draws the current caret using paragraph-aware geometry.
        ''' </summary>
        Private Shared Sub DrawCaret(canvas As SKCanvas,
                                     snap As DRAVOLIOTextInputLayoutSnapshot)
            Dim paragraphLayout As DRAVOLIOTextParagraphLayout = snap.ParagraphLayout
            If paragraphLayout Is Nothing OrElse snap.Paint Is Nothing Then Return

            ' The caret's X comes from the paragraph layout, and its vertical extent from the
            ' bounds of the wrapped line that owns it.
            Dim pt As SKPoint = paragraphLayout.GetCaretPoint(snap.CaretIndex)
            Dim owner As DRAVOLIOTextWrappedLine = paragraphLayout.GetLineFromTextIndex(snap.CaretIndex)
            If owner Is Nothing Then Return

            Dim caretX As Single = pt.X
            ' On right-to-left lines the one-pixel bar is drawn to the left of the caret point.
            If owner.IsRtl Then caretX -= CARET_WIDTH_PX
            ' Clamps X so the full bar fits inside the content rect. With Left 10, Right 210 and a
            ' caret at 215, X becomes 209. It is then snapped or rounded to a whole pixel.
            caretX = Math.Max(snap.ContentRect.Left, Math.Min(snap.ContentRect.Right - CARET_WIDTH_PX, caretX))
            caretX = If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapCaretX(caretX), CSng(Math.Round(caretX, MidpointRounding.AwayFromZero)))

            ' The bar is inset one pixel from both the line edges and the content edges. If that
            ' leaves no height, for example when a line is scrolled mostly out of view, nothing is
            ' drawn.
            Dim caretTop As Single = Math.Max(snap.ContentRect.Top + 1.0F, owner.Bounds.Top + 1.0F)
            Dim caretBottom As Single = Math.Min(snap.ContentRect.Bottom - 1.0F, owner.Bounds.Bottom - 1.0F)
            If caretBottom <= caretTop Then Return

            ' The caret uses the text colour at alpha 235 of 255, without antialiasing, so the bar
            ' stays sharp.
            Using caretPaint As New SKPaint With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Fill,
                .Color = snap.Paint.Color.WithAlpha(235)
            }
                canvas.DrawRect(New SKRect(caretX, caretTop, caretX + DRAVOLIOTextMultilineStyledRenderer.CARET_WIDTH_PX, caretBottom), caretPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Clips a selection rectangle to the visible multiline content area.
        ''' </summary>
        Private Shared Function ClipToContent(rect As SKRect,
                                              contentR As SKRect) As SKRect
            ' Intersects edge by edge. A rect lying wholly outside can come back with Right less
            ' than Left, which the caller skips.
            Return New SKRect(Math.Max(rect.Left, contentR.Left),
                              Math.Max(rect.Top, contentR.Top),
                              Math.Min(rect.Right, contentR.Right),
                              Math.Min(rect.Bottom, contentR.Bottom))
        End Function

        ''' <summary>
        ''' Resolves a subtle selection tint from the active theme.
        ''' </summary>
        Private Shared Function ResolveSelectionColor(theme As IMASInputTheme) As SKColor
            ' The selection uses the focused ring colour when the theme enables that ring,
            ' otherwise deep sky blue, both at alpha 72 of 255.
            If theme IsNot Nothing AndAlso theme.States.Focused.Ring.Enabled Then
                Return theme.States.Focused.Ring.Color.WithAlpha(72)
            End If
            Return SKColors.DeepSkyBlue.WithAlpha(72)
        End Function

    End Class
End Namespace
