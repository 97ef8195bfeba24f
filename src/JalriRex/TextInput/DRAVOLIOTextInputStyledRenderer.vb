' Draws a single-line text input from a layout snapshot, with per-token colours and fonts supplied
' by a syntax highlighter. It paints the selection fill first, then the text, then a caret when
' focused. The plain renderer takes over whenever there is no highlighter, the display text is
' empty, the paint or inline layout is missing, or the text is right-to-left. Styled text is cut
' into runs: gaps between spans use the snapshot paint, and spans use a cloned paint with their
' style applied. Each run starts at the x the inline layout reports for its first index, and all
' runs share one baseline.
Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.TextRendering
Imports JalriRex.Diagnostics


Namespace JalriRex.TextInput

    ''' <summary>Styled layer drawn after delegated selection surface: spans + selection + caret from one snapshot.</summary>
    Friend NotInheritable Class DRAVOLIOTextInputStyledRenderer

        ''' <summary>
        ''' Plain renderer that handles every case the styled path refuses; the instance is created
        ''' with this renderer and reused for each frame.
        ''' </summary>
        Private ReadOnly _fallbackRenderer As DRAVOLIOTextInputRenderer = New DRAVOLIOTextInputRenderer()

        Public Sub DrawFromSnapshot(canvas As SKCanvas, snap As DRAVOLIOTextInputLayoutSnapshot,
                                    theme As IInputTheme, hasFocus As Boolean,
                                    highlighter As IMASTextSyntaxHighlighter,
                                    fontProfile As DRAVOLIOTextInputFontProfile)
            If canvas Is Nothing OrElse snap Is Nothing Then Return
            If highlighter Is Nothing Then
                _fallbackRenderer.DrawFromSnapshot(canvas, snap, theme, hasFocus)
                Return
            End If
            ' The styled path needs the text, a paint and the inline layout to find the x of each
            ' run, so any of them missing sends the frame to the fallback.
            If (If(snap.DisplayText, String.Empty)).Length = 0 OrElse snap.Paint Is Nothing OrElse snap.InlineLayout Is Nothing Then
                _fallbackRenderer.DrawFromSnapshot(canvas, snap, theme, hasFocus)
                Return
            End If
            ' Runs are placed left to right from caret positions, so right-to-left text goes to
            ' the fallback instead.
            If snap.IsRtl Then
                _fallbackRenderer.DrawFromSnapshot(canvas, snap, theme, hasFocus)
                Return
            End If

            ' Order matters: the selection fill must lie under the glyphs, and the caret is drawn
            ' last so text never covers it.
            DrawSelectionOnly(canvas, snap, theme)
            DrawStyledText(canvas, snap, highlighter, fontProfile)

            If hasFocus Then
                DrawCaretOnly(canvas, snap)
            End If
        End Sub

        Private Shared Sub DrawStyledText(canvas As SKCanvas, snap As DRAVOLIOTextInputLayoutSnapshot,
                                          highlighter As IMASTextSyntaxHighlighter,
                                          fontProfile As DRAVOLIOTextInputFontProfile)
            Dim text As String = If(snap.DisplayText, String.Empty)
            Dim spans As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan) = Nothing
            ' A highlighter that throws is treated like one that returned no spans, so the text
            ' still appears unstyled.
            Try
                spans = highlighter.GetSpans(text)
            Catch
                spans = Nothing
            End Try

            If spans Is Nothing OrElse spans.Count = 0 Then
                DRAVOLIOShapedText.Draw(canvas, text, snap.InlineLayout.TextX,
                    If(snap.CrispRendering,
                           DRAVOLIOTextCrispRendering.SnapBaseline(snap.BaselineY),
                           snap.BaselineY),
                    snap.Paint)
                Return
            End If

            Dim ordered As New List(Of DRAVOLIOTextSyntaxSpan)(spans)
            ' Sorting by start lets one cursor track how far the text has been drawn, so the gaps
            ' between spans can be filled in order.
            ordered.Sort(Function(a, b) a.Start.CompareTo(b.Start))

            Dim cursor As Integer = 0
            For Each span In ordered
                If span Is Nothing OrElse span.Length <= 0 Then Continue For
                ' Because spans are sorted, no later span can start inside the text either.
                If span.Start >= text.Length Then Exit For

                ' Clamp the span to the text; for example, with 10 characters, Start 8 and Length
                ' 5 give sEnd 10, a run of 2.
                Dim sStart As Integer = Math.Max(0, span.Start)
                Dim sEnd As Integer = Math.Min(text.Length, span.Start + span.Length)
                If sEnd <= sStart Then Continue For

                ' Unstyled gap before this span; for example, cursor 3 and sStart 5 draw
                ' characters 3 and 4 with the base paint.
                If sStart > cursor Then
                    DrawRun(canvas, snap, text, cursor, sStart - cursor, Nothing, fontProfile)
                End If

                DrawRun(canvas, snap, text, sStart, sEnd - sStart, span.Style, fontProfile)

                ' Max stops the cursor moving back when a span ends inside an earlier, wider one;
                ' overlapping spans both get drawn.
                cursor = Math.Max(cursor, sEnd)
            Next

            ' Text after the last span is drawn with the base paint.
            If cursor < text.Length Then
                DrawRun(canvas, snap, text, cursor, text.Length - cursor, Nothing, fontProfile)
            End If
        End Sub

        ''' <summary>
        ''' Draws text from start for length characters at the layout's x for start, trimming the
        ''' length at the text end; a start outside the text draws nothing.
        ''' </summary>
        Private Shared Sub DrawRun(canvas As SKCanvas, snap As DRAVOLIOTextInputLayoutSnapshot, text As String,
                                   start As Integer, length As Integer, style As DRAVOLIOTextSyntaxStyle,
                                   fontProfile As DRAVOLIOTextInputFontProfile)
            If length <= 0 OrElse start < 0 OrElse start >= text.Length Then Return
            Dim safeLen As Integer = Math.Min(length, text.Length - start)
            If safeLen <= 0 Then Return

            Dim segment As String = text.Substring(start, safeLen)
            Dim x As Single = snap.InlineLayout.GetCaretX(start)

            ' The clone means style changes never reach the snapshot's paint, and the clone is
            ' disposed when the Using block ends.
            Using basePaint As SKPaint = snap.Paint.Clone()
                If style IsNot Nothing Then
                    If style.Foreground.HasValue Then
                        basePaint.Color = style.Foreground.Value
                    End If
                    ' A style font family takes precedence over the font profile; if the lookup
                    ' throws or returns Nothing, the cloned typeface is kept.
                    If Not String.IsNullOrWhiteSpace(style.FontFamily) Then
                        Try
                            Dim typeface As SKTypeface = SKTypeface.FromFamilyName(style.FontFamily)
                            If typeface IsNot Nothing Then
                                basePaint.Typeface = typeface
                            End If
                        Catch ex As Exception
                            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DrawRun")
                        End Try
                    ElseIf fontProfile IsNot Nothing Then
                        fontProfile.ApplyToPaint(basePaint, segment)
                    End If
                ElseIf fontProfile IsNot Nothing Then
                    fontProfile.ApplyToPaint(basePaint, segment)
                End If

                DRAVOLIOTextCrispRendering.ConfigurePaint(basePaint)
                DRAVOLIOShapedText.Draw(canvas, segment, x, If(snap.CrispRendering,
                           DRAVOLIOTextCrispRendering.SnapBaseline(snap.BaselineY),
                           snap.BaselineY),
                    basePaint)
            End Using
        End Sub

        Private Shared Sub DrawSelectionOnly(canvas As SKCanvas, snap As DRAVOLIOTextInputLayoutSnapshot, theme As IInputTheme)
            ' A zero-length selection draws nothing.
            If snap.SelectionLength <= 0 Then Return
            Dim selRect As SKRect = snap.InlineLayout.GetSelectionRect(snap.SelectionStart, snap.SelectionLength,
                snap.BaselineY, snap.Paint, snap.ContentRect)
            If selRect.IsEmpty OrElse selRect.Right <= selRect.Left Then Return
            ' The fill is 72 of 255 alpha; the focused ring colour replaces the default only when
            ' that ring is enabled.
            Dim fill As SKColor = SKColors.DeepSkyBlue.WithAlpha(72)
            If theme IsNot Nothing Then
                If theme.States.Focused.Ring.Enabled Then
                    fill = theme.States.Focused.Ring.Color.WithAlpha(72)
                End If
            End If

            Using selPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = fill}
                canvas.DrawRoundRect(selRect, 2, 2, selPaint)
            End Using
        End Sub

        Private Shared Sub DrawCaretOnly(canvas As SKCanvas, snap As DRAVOLIOTextInputLayoutSnapshot)
            If snap.Paint Is Nothing OrElse snap.InlineLayout Is Nothing Then Return
            Dim caretX As Single = snap.InlineLayout.GetCaretX(snap.CaretIndex)
            ' The x is clamped inside the content rect and ends at Right - 1 because the caret is
            ' one pixel wide, so a caret after the last character stays visible.
            caretX = Math.Max(snap.ContentRect.Left, Math.Min(snap.ContentRect.Right - 1, caretX))
            caretX = If(snap.CrispRendering,
                        DRAVOLIOTextCrispRendering.SnapCaretX(caretX),
                        CSng(Math.Round(CDbl(caretX), MidpointRounding.AwayFromZero)))

            Dim fm As SKFontMetrics = snap.Paint.FontMetrics
            ' Ascent is negative, so the caret spans from ascent to descent around the baseline,
            ' kept 1 pixel inside the content rect.
            Dim caretTop As Single = Math.Max(snap.ContentRect.Top + 1, snap.BaselineY + fm.Ascent)
            Dim caretBottom As Single = Math.Min(snap.ContentRect.Bottom - 1, snap.BaselineY + fm.Descent)
            ' If clamping collapsed the caret, it is given a height of at least 8 pixels or the
            ' text size, for example 14 for size 14, still capped at the content bottom.
            If caretBottom <= caretTop Then
                caretBottom = Math.Min(snap.ContentRect.Bottom - 1, caretTop + Math.Max(8, snap.Paint.TextSize))
            End If

            Using caretPaint As New SKPaint() With {
                    .IsAntialias = False,
                    .Style = SKPaintStyle.Fill,
                    .Color = snap.Paint.Color.WithAlpha(235)
                }
                canvas.DrawRect(New SKRect(caretX, caretTop, caretX + 1, caretBottom), caretPaint)
            End Using
        End Sub

    End Class

End Namespace
