' Draws a text input from a layout snapshot, with syntax colours and fonts for each span.
' DrawFromSnapshot hands the whole job to the plain renderer when there is no highlighter, no
' text, no paint or inline layout, or when the text is right-to-left. Otherwise it paints the
' selection, then the styled text, then the caret when focused, so the caret sits on top. Styled
' text is split into runs at span boundaries. Each run is placed at the caret X of its first
' character from the snapshot's inline layout and drawn with its own cloned paint.
Imports ZenleNor.TextRendering
Imports SkiaSharp

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputStyledRenderer

        ''' <summary>
        ''' Plain renderer used for every case this class does not style itself.
        ''' </summary>
        Private ReadOnly _fallbackRenderer As DRAVOLIOTextInputRenderer = New DRAVOLIOTextInputRenderer()

        Friend Sub DrawFromSnapshot(ByVal canvas As SKCanvas,
                                    ByVal snap As DRAVOLIOTextInputLayoutSnapshot,
                                    ByVal theme As Theming.IMASInputTheme,
                                    ByVal hasFocus As Boolean,
                                    ByVal highlighter As IMASTextSyntaxHighlighter,
                                    ByVal fontProfile As DRAVOLIOTextInputFontProfile)
            If canvas Is Nothing OrElse snap Is Nothing Then Exit Sub

            If highlighter Is Nothing Then
                _fallbackRenderer.DrawFromSnapshot(canvas, snap, theme, hasFocus)
                Exit Sub
            End If

            If If(snap.DisplayText, String.Empty).Length = 0 OrElse snap.Paint Is Nothing OrElse snap.InlineLayout Is Nothing Then
                _fallbackRenderer.DrawFromSnapshot(canvas, snap, theme, hasFocus)
                Exit Sub
            End If

            ' Runs are placed left to right by caret X, so right-to-left text always goes to the
            ' plain renderer.
            If snap.IsRtl Then
                _fallbackRenderer.DrawFromSnapshot(canvas, snap, theme, hasFocus)
                Exit Sub
            End If

            ' The selection is drawn first so the text lands on top of its translucent fill.
            DrawSelectionOnly(canvas, snap, theme)
            DrawStyledText(canvas, snap, highlighter, fontProfile)

            If hasFocus Then
                DrawCaretOnly(canvas, snap)
            End If
        End Sub

        Private Shared Sub DrawStyledText(ByVal canvas As SKCanvas,
                                          ByVal snap As DRAVOLIOTextInputLayoutSnapshot,
                                          ByVal highlighter As IMASTextSyntaxHighlighter,
                                          ByVal fontProfile As DRAVOLIOTextInputFontProfile)
            Dim text = If(snap.DisplayText, String.Empty)
            Dim spans As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan) = Nothing

            Try
                ' Exceptions from the highlighter are swallowed and treated as no spans, so the
                ' text is still drawn plainly.
                spans = highlighter.GetSpans(text)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "DrawStyledText")
                spans = Nothing
            End Try

            If spans Is Nothing OrElse spans.Count = 0 Then
                ' With no spans, the whole text is drawn in one call with the snapshot paint and
                ' the font profile is not applied.
                Dim fallbackX = If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapTextX(snap.InlineLayout.TextX), snap.InlineLayout.TextX)
                DRAVOLIOShapedText.Draw(canvas, text, fallbackX, If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapBaseline(snap.BaselineY), snap.BaselineY), snap.Paint)
                Exit Sub
            End If

            Dim ordered = New List(Of DRAVOLIOTextSyntaxSpan)(spans)
            ' Sorting by Start lets gaps be filled in one left-to-right pass; List.Sort is not
            ' stable, so spans that share a Start may be drawn in either order.
            ordered.Sort(AddressOf CompareSpanStart)

            ' End of the text drawn so far; everything before it has been painted by a span or a
            ' gap run.
            Dim cursor = 0

            For Each span In ordered
                If span Is Nothing OrElse span.Length <= 0 Then Continue For
                ' Since the list is sorted, every later span also starts at or past the text end,
                ' so the loop stops here.
                If span.Start >= text.Length Then Exit For

                Dim startIndex = Math.Max(0, span.Start)
                ' A span that runs past the text is clipped to the text's end.
                Dim endIndex = Math.Min(text.Length, span.Start + span.Length)
                If endIndex <= startIndex Then Continue For

                ' Example for "let x = 1" with spans (0,3) and (8,1): draws 0–3 styled, then the
                ' gap 3–8 plain, then 8–9 styled. The cursor ends at 9, so no tail run follows.
                If startIndex > cursor Then
                    DrawRun(canvas, snap, text, cursor, startIndex - cursor, Nothing, fontProfile)
                End If

                DrawRun(canvas, snap, text, startIndex, endIndex - startIndex, span.Style, fontProfile)
                ' Max stops the cursor from moving back when a span lies inside an earlier one; an
                ' overlapping span is still drawn from its own start, on top of the earlier
                ' glyphs.
                cursor = Math.Max(cursor, endIndex)
            Next

            ' Unstyled tail after the last span.
            If cursor < text.Length Then
                DrawRun(canvas, snap, text, cursor, text.Length - cursor, Nothing, fontProfile)
            End If
        End Sub

        Private Shared Sub DrawRun(ByVal canvas As SKCanvas,
                                   ByVal snap As DRAVOLIOTextInputLayoutSnapshot,
                                   ByVal text As String,
                                   ByVal start As Integer,
                                   ByVal length As Integer,
                                   ByVal style As DRAVOLIOTextSyntaxStyle,
                                   ByVal fontProfile As DRAVOLIOTextInputFontProfile)
            If length <= 0 OrElse start < 0 OrElse start >= text.Length Then Exit Sub

            Dim safeLength = Math.Min(length, text.Length - start)
            If safeLength <= 0 Then Exit Sub

            Dim runText = text.Substring(start, safeLength)
            ' Taking the caret X from the full-text layout keeps each run lined up with the caret
            ' and selection positions.
            Dim x = snap.InlineLayout.GetCaretX(start)
            If snap.CrispRendering Then
                x = DRAVOLIOTextCrispRendering.SnapTextX(x)
            End If

            ' Each run gets its own cloned paint, disposed at End Using, so its colour, typeface
            ' and the profile's text-size scaling never change snap.Paint or carry over to the
            ' next run.
            Using styledPaint = snap.Paint.Clone()
                If style IsNot Nothing Then
                    If style.Foreground.HasValue Then
                        styledPaint.Color = style.Foreground.Value
                    End If

                    ' A font family set on the span wins over the font profile. If that typeface
                    ' cannot be created, the clone keeps the snapshot's typeface and the profile
                    ' is not applied.
                    If Not String.IsNullOrWhiteSpace(style.FontFamily) Then
                        Try
                            Dim typeface = SKTypeface.FromFamilyName(style.FontFamily)
                            If typeface IsNot Nothing Then
                                styledPaint.Typeface = typeface
                            End If
                        Catch ex As Exception
                            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "DrawRun")
                        End Try
                    ElseIf fontProfile IsNot Nothing Then
                        fontProfile.ApplyToPaint(styledPaint, runText)
                    End If
                ElseIf fontProfile IsNot Nothing Then
                    ' Gap runs have no style, so the profile picks their family from the run's own
                    ' text; an Arabic word in a gap can therefore use ArabicFamily.
                    fontProfile.ApplyToPaint(styledPaint, runText)
                End If

                If snap.CrispRendering Then
                    DRAVOLIOTextCrispRendering.ConfigurePaint(styledPaint)
                End If

                DRAVOLIOShapedText.Draw(canvas, runText, x, If(snap.CrispRendering, DRAVOLIOTextCrispRendering.SnapBaseline(snap.BaselineY), snap.BaselineY), styledPaint)
            End Using
        End Sub

        Private Shared Sub DrawSelectionOnly(ByVal canvas As SKCanvas,
                                             ByVal snap As DRAVOLIOTextInputLayoutSnapshot,
                                             ByVal theme As Theming.IMASInputTheme)
            If snap.SelectionLength <= 0 Then Exit Sub

            Dim selRect = snap.InlineLayout.GetSelectionRect(snap.SelectionStart, snap.SelectionLength, snap.BaselineY, snap.Paint, snap.ContentRect)
            ' An empty or zero-width selection rect draws nothing.
            If selRect.IsEmpty OrElse selRect.Right <= selRect.Left Then Exit Sub

            ' An alpha of 72 out of 255 keeps the text readable through the fill; when the focus
            ' ring is enabled, its colour replaces the default at the same alpha.
            Dim selColor As SKColor = SKColors.DeepSkyBlue.WithAlpha(72)
            If theme IsNot Nothing Then
                If theme.States.Focused.Ring.Enabled Then selColor = theme.States.Focused.Ring.Color.WithAlpha(72)
            End If

            Using selPaint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = selColor
            }
                canvas.DrawRoundRect(selRect, 2.0F, 2.0F, selPaint)
            End Using
        End Sub

        Private Shared Sub DrawCaretOnly(ByVal canvas As SKCanvas,
                                         ByVal snap As DRAVOLIOTextInputLayoutSnapshot)
            If snap.Paint Is Nothing OrElse snap.InlineLayout Is Nothing Then Exit Sub

            Dim caretX = snap.InlineLayout.GetCaretX(snap.CaretIndex)
            ' Clamping to the range from Left to Right−1 keeps the 1 px wide caret inside the
            ' content rect.
            caretX = Math.Max(snap.ContentRect.Left, Math.Min(snap.ContentRect.Right - 1.0F, caretX))
            caretX = If(snap.CrispRendering,
                        DRAVOLIOTextCrispRendering.SnapCaretX(caretX),
                        CSng(Math.Round(caretX, MidpointRounding.AwayFromZero)))

            Dim metrics = DRAVOLIOTextMetrics.ResolveFontMetrics(snap.Paint)
            ' Example: BaselineY 20, Ascent −11, Descent 3 and a content rect from 5 to 30 give a
            ' caret from 9 to 23.
            Dim caretTop = Math.Max(snap.ContentRect.Top + 1.0F, snap.BaselineY + metrics.Ascent)
            Dim caretBottom = Math.Min(snap.ContentRect.Bottom - 1.0F, snap.BaselineY + metrics.Descent)
            ' If clamping left no height, the caret is made 8 px or the text size tall from its
            ' top, whichever is larger, still capped 1 px above the rect bottom.
            If caretBottom <= caretTop Then
                caretBottom = Math.Min(snap.ContentRect.Bottom - 1.0F, caretTop + Math.Max(8.0F, snap.Paint.TextSize))
            End If

            Using caretPaint As New SKPaint() With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Fill,
                .Color = snap.Paint.Color.WithAlpha(235)
            }
                canvas.DrawRect(New SKRect(caretX, caretTop, caretX + 1.0F, caretBottom), caretPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Orders spans by Start, with null spans first; the drawing loops skip them.
        ''' </summary>
        Friend Shared Function CompareSpanStart(a As DRAVOLIOTextSyntaxSpan, b As DRAVOLIOTextSyntaxSpan) As Integer
            If a Is Nothing OrElse b Is Nothing Then Return If(a Is Nothing, If(b Is Nothing, 0, -1), 1)
            Return a.Start.CompareTo(b.Start)
        End Function

    End Class

End Namespace
