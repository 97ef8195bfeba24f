' Paints one single-line text input from a prepared layout snapshot: first the selection
' highlight, then the text over it, then the caret when asked. All geometry comes from the
' snapshot's inline layout, paint, baseline and content rectangle. When the snapshot asks for
' crisp rendering, positions are snapped through DRAVOLIOTextCrispRendering. Text with no control
' characters and nothing at U+0590 or above is drawn directly; anything else goes through the
' shared shaping path.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Theming


Namespace ZenleNor.TextInput

    ''' <summary>
    ''' Renderer canonico di input testuale per le widget DRAVOLIO.
    ''' Prepara il contenuto visibile (password/placeholder) e disegna selezione, testo e caret 
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputRenderer
        Private Const CARET_WIDTH_PX As Single = 1.0F
        Private Const SELECTION_RADIUS_PX As Single = 2.0F

        Public Sub New()
        End Sub



        ''' <summary>
        ''' The caretVisible argument is passed on as hasFocus, so it decides whether the caret is
        ''' drawn. No theme is passed, so the selection uses the default colour.
        ''' </summary>
        Friend Sub Render(ByVal canvas As SKCanvas,
                          ByVal snapshot As DRAVOLIOTextInputLayoutSnapshot,
                          ByVal caretVisible As Boolean)
            ' Wrapper retro-compatibile: delega al path canonico generale.
            DrawFromSnapshot(canvas, snapshot, Nothing, caretVisible)
        End Sub


        ''' <summary>
        ''' Draws nothing when a required input is missing or the content rectangle has no area. The
        ''' order matters: a selection drawn after the text would cover the glyphs.
        ''' </summary>
        Friend Sub DrawFromSnapshot(ByVal canvas As SKCanvas,
                                    ByVal snap As DRAVOLIOTextInputLayoutSnapshot,
                                    ByVal theme As IMASInputTheme,
                                    ByVal hasFocus As Boolean)
            If canvas Is Nothing OrElse snap Is Nothing OrElse snap.Paint Is Nothing OrElse snap.InlineLayout Is Nothing Then
                Return
            End If

            If snap.ContentRect.Width <= 0.0F OrElse snap.ContentRect.Height <= 0.0F Then
                Return
            End If

            DrawSelection(canvas, snap, theme)
            DrawText(canvas, snap)
            If hasFocus Then DrawCaret(canvas, snap)
        End Sub

        Private Shared Sub DrawSelection(ByVal canvas As SKCanvas,
                                         ByVal snap As DRAVOLIOTextInputLayoutSnapshot,
                                         ByVal theme As IMASInputTheme)
            ' With no selection there is no highlight. An empty or inverted rectangle from the
            ' layout is skipped as well.
            If snap.SelectionLength <= 0 Then Return

            Dim selectionRect As SKRect = snap.InlineLayout.GetSelectionRect(snap.SelectionStart,
                                                                             snap.SelectionLength,
                                                                             snap.BaselineY,
                                                                             snap.Paint,
                                                                             snap.ContentRect)
            If selectionRect.IsEmpty OrElse selectionRect.Right <= selectionRect.Left Then Return

            Dim selectionColor As SKColor = ResolveSelectionColor(theme)
            Using selPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = selectionColor
            }
                canvas.DrawRoundRect(selectionRect, SELECTION_RADIUS_PX, SELECTION_RADIUS_PX, selPaint)
            End Using
        End Sub


        Private Shared Sub DrawText(ByVal canvas As SKCanvas,
                                    ByVal snap As DRAVOLIOTextInputLayoutSnapshot)
            ' DisplayText is the visible string already prepared in the snapshot. Null counts as
            ' empty, and nothing is drawn.
            Dim textToDraw As String = If(snap.DisplayText, String.Empty)
            If textToDraw.Length = 0 Then Return

            Dim baselineY As Single = If(snap.CrispRendering,
                                         DRAVOLIOTextCrispRendering.SnapBaseline(snap.BaselineY),
                                         snap.BaselineY)
            If snap.CrispRendering Then
                ' The snapshot's own paint object is passed here, and that same object is used for
                ' the draw below.
                DRAVOLIOTextCrispRendering.ConfigurePaint(snap.Paint)
            End If

            Dim drawX As Single = If(snap.CrispRendering,
                                     DRAVOLIOTextCrispRendering.SnapTextX(snap.InlineLayout.TextX),
                                     snap.InlineLayout.TextX)
            ' Hot path: per testo semplice non composito evita lo shaping
            ' HarfBuzz e usa direttamente canvas.DrawText. I code point
            ' >= U+10000 arrivano come coppie surrogate: se rileviamo un
            ' surrogato forziamo il path shaping.
            If CanUseDirectDrawText(textToDraw) Then
                canvas.DrawText(textToDraw, drawX, baselineY, snap.Paint)
            Else
                ZenleNor.TextRendering.DRAVOLIOShapedText.Draw(canvas, textToDraw, drawX, baselineY, snap.Paint)
            End If
        End Sub

        ''' <summary>
        ''' True se il testo non contiene caratteri di controllo né caratteri
        ''' da U+0590 (ebraico) in su, surrogati compresi: per questi serve
        ''' lo shaping avanzato.
        ''' </summary>
        Private Shared Function CanUseDirectDrawText(ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            ' Each UTF-16 unit is checked on its own. Surrogate halves lie at U+D800 and above, so
            ' any character outside the basic plane fails the U+0590 test. Example: "café" is
            ' drawn directly, while text containing U+05D0 goes through shaping.
            For Each ch As Char In text
                Dim code As Integer = AscW(ch)
                ' Folds any negative value into 0..65535 before the range test.
                If code < 0 Then code += 65536
                If Char.IsControl(ch) Then Return False
                If code >= &H590 Then Return False
            Next
            Return True
        End Function


        Private Shared Sub DrawCaret(ByVal canvas As SKCanvas,
                                     ByVal snap As DRAVOLIOTextInputLayoutSnapshot)
            Dim caretX As Single = snap.InlineLayout.GetCaretX(snap.CaretIndex)
            ' In right-to-left text the caret moves one caret width to the left, so it is drawn on
            ' the other side of the insertion x.
            If snap.IsRtl Then caretX -= CARET_WIDTH_PX
            caretX = ClampCaretX(caretX, snap.ContentRect, CARET_WIDTH_PX)
            caretX = If(snap.CrispRendering,
                        DRAVOLIOTextCrispRendering.SnapCaretX(caretX),
                        CSng(Math.Round(caretX, MidpointRounding.AwayFromZero)))

            Dim fontMetrics As SKFontMetrics = ZenleNor.TextRendering.DRAVOLIOTextMetrics.ResolveFontMetrics(snap.Paint)
            ' The caret spans from ascent to descent (ascent is negative in Skia metrics) and
            ' stays one pixel inside the content rectangle. Example: baseline 20, ascent -15,
            ' descent 4 and content 0 to 22 give a top of 5 and a bottom of 21.
            Dim caretTop As Single = Math.Max(snap.ContentRect.Top + 1.0F, snap.BaselineY + fontMetrics.Ascent)
            Dim caretBottom As Single = Math.Min(snap.ContentRect.Bottom - 1.0F, snap.BaselineY + fontMetrics.Descent)
            ' If clamping collapses the caret, it falls back to a height equal to the text size
            ' (at least 8 px), still ending one pixel above the content bottom.
            If caretBottom <= caretTop Then caretBottom = Math.Min(snap.ContentRect.Bottom - 1.0F, caretTop + Math.Max(8.0F, snap.Paint.TextSize))

            Using caretPaint As New SKPaint() With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Fill,
                .Color = snap.Paint.Color.WithAlpha(235)
            }
                canvas.DrawRect(New SKRect(caretX, caretTop, caretX + CARET_WIDTH_PX, caretBottom), caretPaint)
            End Using
        End Sub


        ''' <summary>
        ''' Keeps the whole caret inside the content. With left 10, right 100 and width 1 the
        ''' allowed range is 10 to 99. A rectangle narrower than the caret pins it to the left edge.
        ''' </summary>
        Private Shared Function ClampCaretX(ByVal value As Single,
                                             ByVal contentR As SKRect,
                                             ByVal caretWidth As Single) As Single
            Dim minX As Single = contentR.Left
            Dim maxX As Single = contentR.Right - caretWidth
            If maxX < minX Then Return minX
            If value < minX Then Return minX
            If value > maxX Then Return maxX
            Return value
        End Function


        ''' <summary>
        ''' Uses the focus ring colour when the theme has the ring enabled, and DeepSkyBlue
        ''' otherwise, both made translucent at alpha 72 of 255.
        ''' </summary>
        Private Shared Function ResolveSelectionColor(ByVal theme As IMASInputTheme) As SKColor
            If theme IsNot Nothing AndAlso theme.States.Focused.Ring.Enabled Then
                Return theme.States.Focused.Ring.Color.WithAlpha(72)
            End If

            Return SKColors.DeepSkyBlue.WithAlpha(72)
        End Function

    End Class

End Namespace
