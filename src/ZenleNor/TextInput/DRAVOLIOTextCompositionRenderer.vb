' Draws the in-progress IME composition text at the caret position of a single-line layout
' snapshot and underlines it, apart from the normal selection and caret drawing. Nothing is drawn
' unless the canvas, snapshot, paint, inline layout and composition are all present and the
' composition is active with non-empty text.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.TextInput

    ''' <summary>
    ''' Render specialistico per la composizione testuale attiva.
    ''' Non dipende dalla selection ordinaria: č un caso completamente separato.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCompositionRenderer
        Private Const UNDERLINE_OFFSET_PX As Single = 2.0F
        Private Const UNDERLINE_HEIGHT_PX As Single = 1.0F

        Public Sub New()
        End Sub

        Friend Sub Render(ByVal canvas As SKCanvas,
                          ByVal snapshot As DRAVOLIOTextInputLayoutSnapshot,
                          ByVal composition As DRAVOLIOTextCompositionState)

            If canvas Is Nothing OrElse snapshot Is Nothing OrElse composition Is Nothing Then Return
            If Not composition.IsActive OrElse String.IsNullOrEmpty(composition.Text) Then Return
            If snapshot.Paint Is Nothing OrElse snapshot.InlineLayout Is Nothing Then Return

            ' The composition starts at the caret's x position. When crisp rendering is on, both x
            ' and the baseline are snapped.
            Dim textX As Single = snapshot.InlineLayout.GetCaretX(snapshot.CaretIndex)
            Dim baselineY As Single = snapshot.BaselineY

            If snapshot.CrispRendering Then
                textX = DRAVOLIOTextCrispRendering.SnapTextX(textX)
                baselineY = DRAVOLIOTextCrispRendering.SnapBaseline(baselineY)
            End If

            ' Bridge shaping HarfBuzz-con-fallback.
            ZenleNor.TextRendering.DRAVOLIOShapedText.Draw(canvas, composition.Text, textX, baselineY, snapshot.Paint)

            ' The width comes from the same shaping path as Draw, so the underline matches the
            ' drawn text. A zero width skips only the underline, since the text is already drawn.
            Dim compositionWidth As Single = Math.Max(0.0F, ZenleNor.TextRendering.DRAVOLIOShapedText.MeasureWidth(composition.Text, snapshot.Paint))
            If compositionWidth <= 0.0F Then Return

            ' The underline sits 2 px below the baseline but never lower than one pixel above the
            ' content bottom. Example: a baseline of 20 with a bottom of 21 gives y = min(20, 22)
            ' = 20.
            Dim underlineY As Single = Math.Min(snapshot.ContentRect.Bottom - 1.0F, baselineY + UNDERLINE_OFFSET_PX)
            Using underlinePaint As New SKPaint() With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Fill,
                .Color = snapshot.Paint.Color.WithAlpha(180)
            }
                canvas.DrawRect(New SKRect(textX, underlineY, textX + compositionWidth, underlineY + UNDERLINE_HEIGHT_PX), underlinePaint)
            End Using
        End Sub

    End Class

End Namespace
