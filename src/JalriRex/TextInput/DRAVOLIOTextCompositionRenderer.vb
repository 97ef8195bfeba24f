' Paints the pending IME preedit string at the committed caret position on the snapshot baseline,
' then underlines it with a 1-pixel bar so it reads as uncommitted. Nothing is drawn unless the
' composition is active with non-empty text and the snapshot has both a paint and an inline
' layout. The preedit is drawn over whatever the canvas already holds. The committed buffer is not
' touched.
Imports SkiaSharp
Imports JalriRex.TextInput
Imports JalriRex.TextRendering

Namespace JalriRex.TextInput

    ''' <summary>
    ''' Renders active IME composition text overlay.
    ''' Preedit is drawn inline at caret position with a subtle underline.
    ''' Does not modify the committed buffer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCompositionRenderer

        Private Const UNDERLINE_OFFSET_PX As Single = 2.0F
        Private Const UNDERLINE_HEIGHT_PX As Single = 1.0F

        Public Sub Render(canvas As SKCanvas,
                          snapshot As DRAVOLIOTextInputLayoutSnapshot,
                          composition As DRAVOLIOTextCompositionState)

            If canvas Is Nothing OrElse snapshot Is Nothing OrElse composition Is Nothing Then Return
            If Not composition.IsActive OrElse String.IsNullOrEmpty(composition.Text) Then Return
            If snapshot.Paint Is Nothing OrElse snapshot.InlineLayout Is Nothing Then Return

            ' Horizontal position comes from the inline layout's caret x for the snapshot caret
            ' index, so the preedit starts exactly where the caret is.
            Dim x = snapshot.InlineLayout.GetCaretX(snapshot.CaretIndex)
            Dim baseline = snapshot.BaselineY

            DRAVOLIOShapedText.Draw(canvas, composition.Text, x, baseline, snapshot.Paint)

            ' The underline spans the shaped width. A zero width skips the underline, but the text
            ' has already been drawn.
            Dim composeW = Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(composition.Text, snapshot.Paint))
            If composeW <= 0 Then Return

            ' The underline sits 2 px below the baseline but is capped at one pixel above the
            ' content bottom. For example, baseline 30 and bottom 31 give y = 30 instead of 32.
            Dim underlineY = Math.Min(snapshot.ContentRect.Bottom - 1, baseline + UNDERLINE_OFFSET_PX)
            Using underlinePaint As New SKPaint() With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Fill,
                .Color = snapshot.Paint.Color.WithAlpha(180)
            }
                canvas.DrawRect(New SKRect(x, underlineY, x + composeW, underlineY + UNDERLINE_HEIGHT_PX), underlinePaint)
            End Using

        End Sub

    End Class

End Namespace
