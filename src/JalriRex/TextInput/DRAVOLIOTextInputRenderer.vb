' Paints text input content from a precomputed layout snapshot in a fixed order: selection
' highlight, then text, then the caret when focused, so the highlight sits behind the glyphs. All
' geometry (caret x, selection rectangle, text origin) is read from the snapshot's inline layout;
' the renderer only clamps and pixel-snaps values for drawing. A snapshot without a paint or an
' inline layout, or with a content rectangle of zero size, produces no output.
Imports JalriRex.TextRendering
Imports SkiaSharp
Imports JalriRex.TextInput
Imports JalriRex.Theming

Namespace JalriRex.TextInput

    ''' <summary>
    ''' Renders multiline text input content (text, selection, caret) from layout snapshot.
    ''' Owns no layout interpretation and mutates no controller state.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputRenderer

        Private Const CARET_WIDTH_PX As Single = 1.0F
        Private Const SELECTION_RADIUS_PX As Single = 2.0F

        Public Sub Render(canvas As SKCanvas,
                          snapshot As DRAVOLIOTextInputLayoutSnapshot,
                          caretVisible As Boolean)

            ' Draws with no theme, so the selection uses the default color. caretVisible is passed
            ' as the focus flag, so the caret appears only when it is True.
            DrawFromSnapshot(canvas, snapshot, Nothing, caretVisible)

        End Sub

        Public Sub DrawFromSnapshot(canvas As SKCanvas,
                                    snap As DRAVOLIOTextInputLayoutSnapshot,
                                    theme As IInputTheme,
                                    hasFocus As Boolean)

            If canvas Is Nothing OrElse snap Is Nothing OrElse snap.Paint Is Nothing OrElse snap.InlineLayout Is Nothing Then Return
            If snap.ContentRect.Width <= 0 OrElse snap.ContentRect.Height <= 0 Then Return

            DrawSelection(canvas, snap, theme)
            DrawText(canvas, snap)

            If hasFocus Then
                DrawCaret(canvas, snap)
            End If

        End Sub

        Private Shared Sub DrawSelection(canvas As SKCanvas,
                                         snap As DRAVOLIOTextInputLayoutSnapshot,
                                         theme As IInputTheme)

            ' No highlight is drawn for an empty selection or for a rectangle with no positive
            ' width.
            If snap.SelectionLength <= 0 Then Return
            Dim selRect = snap.InlineLayout.GetSelectionRect(
                snap.SelectionStart,
                snap.SelectionLength,
                snap.BaselineY,
                snap.Paint,
                snap.ContentRect)
            If selRect.IsEmpty OrElse selRect.Right <= selRect.Left Then Return

            Dim selColor = ResolveSelectionColor(theme)

            Using selPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = selColor
            }
                canvas.DrawRoundRect(selRect, SELECTION_RADIUS_PX, SELECTION_RADIUS_PX, selPaint)
            End Using

        End Sub

        Private Shared Sub DrawText(canvas As SKCanvas, snap As DRAVOLIOTextInputLayoutSnapshot)
            Dim text = If(snap.DisplayText, String.Empty)
            If text.Length = 0 Then Return

            ' Crisp mode snaps the baseline through DRAVOLIOTextCrispRendering; otherwise the
            ' fractional baseline is used as it is.
            Dim baseline = If(snap.CrispRendering,
                              DRAVOLIOTextCrispRendering.SnapBaseline(snap.BaselineY),
                              snap.BaselineY)

            DRAVOLIOTextCrispRendering.ConfigurePaint(snap.Paint)
            Dim x = snap.InlineLayout.TextX
            ' Fast path: plain DrawText when no character needs shaping. Everything else goes
            ' through DRAVOLIOShapedText.
            If CanUseDirectDrawText(text) Then
                canvas.DrawText(text, x, baseline, snap.Paint)
                Return
            End If

            DRAVOLIOShapedText.Draw(canvas, text, x, baseline, snap.Paint)
        End Sub

        ''' <summary>
        ''' Returns False for any control character or any UTF-16 code unit at or above 1424
        ''' (U+0590). Only strings made entirely of lower code units with no controls take the
        ''' direct SKCanvas.DrawText path.
        ''' </summary>
        Private Shared Function CanUseDirectDrawText(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False

            For Each c As Char In text
                Dim cp = AscW(c)
                ' Maps any negative AscW result back into the 0 to 65535 range before the range
                ' test.
                If cp < 0 Then cp += 65536

                If Char.IsControl(c) Then Return False
                If cp >= 1424 Then Return False
            Next

            Return True
        End Function

        Private Shared Sub DrawCaret(canvas As SKCanvas, snap As DRAVOLIOTextInputLayoutSnapshot)

            Dim cx = snap.InlineLayout.GetCaretX(snap.CaretIndex)
            ' Right-to-left lines shift the caret one pixel left.
            If snap.IsRtl Then cx -= 1
            ' Keeps the whole 1-pixel caret inside the content rectangle before snapping.
            cx = ClampCaretX(cx, snap.ContentRect, CARET_WIDTH_PX)
            cx = If(snap.CrispRendering,
                    DRAVOLIOTextCrispRendering.SnapCaretX(cx),
                    CSng(Math.Round(cx, MidpointRounding.AwayFromZero)))

            Dim fm = snap.Paint.FontMetrics
            ' The caret spans the font's ascent to descent around the baseline, inset one pixel
            ' from the content top and bottom.
            Dim top = Math.Max(snap.ContentRect.Top + 1, snap.BaselineY + fm.Ascent)
            Dim bottom = Math.Min(snap.ContentRect.Bottom - 1, snap.BaselineY + fm.Descent)

            ' If the inset collapses the span, the height falls back to max(8, TextSize), still
            ' capped at the content bottom. For example, top 10 and TextSize 6 give bottom 18 when
            ' the rectangle allows it.
            If bottom <= top Then
                bottom = Math.Min(snap.ContentRect.Bottom - 1, top + Math.Max(8.0F, snap.Paint.TextSize))
            End If

            Using caretPaint As New SKPaint() With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Fill,
                .Color = snap.Paint.Color.WithAlpha(235)
            }
                canvas.DrawRect(New SKRect(cx, top, cx + CARET_WIDTH_PX, bottom), caretPaint)
            End Using

        End Sub

        Private Shared Function ClampCaretX(value As Single, contentR As SKRect, caretWidth As Single) As Single
            Dim leftEdge = contentR.Left
            Dim rightEdge = contentR.Right - caretWidth
            ' Content narrower than the caret pins it to the left edge.
            If rightEdge < leftEdge Then Return leftEdge
            If value < leftEdge Then Return leftEdge
            If value > rightEdge Then Return rightEdge
            Return value
        End Function

        Private Shared Function ResolveSelectionColor(theme As IInputTheme) As SKColor
            ' Uses the focused ring color at alpha 72 when the theme enables the ring, and
            ' otherwise DeepSkyBlue at the same alpha.
            If theme IsNot Nothing AndAlso theme.States.Focused.Ring.Enabled Then
                Return theme.States.Focused.Ring.Color.WithAlpha(72)
            End If

            Return SKColors.DeepSkyBlue.WithAlpha(72)
        End Function

    End Class

End Namespace
