' Builds a layout snapshot for single-line input from the input state, the layout engine, the
' paint and the content rectangle. It detects the text direction, builds one inline layout, and
' derives the baseline and caret x from that same layout, while the caret and selection are
' clamped to the text length. If any required input is missing, a default snapshot is returned.
' CreatePaintSignature gives a string key that stands for the paint settings that affect layout
' and drawing.
Option Strict On
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Globalization
Imports JalriRex.TextRendering
Imports SkiaSharp

Namespace JalriRex.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputLayoutSnapshotBuilder

        Public Function Build(
    ByVal state As DRAVOLIOTextInputState,
    ByVal layout As DRAVOLIOTextInputLayoutEngine,
    ByVal paint As SKPaint,
    ByVal contentR As SKRect,
    ByVal scrollOffsetPx As Single
) As DRAVOLIOTextInputLayoutSnapshot

            Dim snap As New DRAVOLIOTextInputLayoutSnapshot()

            ' A default snapshot is returned rather than Nothing, but its DisplayText, Paint and
            ' InlineLayout stay Nothing.
            If state Is Nothing Then Return snap
            If layout Is Nothing Then Return snap
            If paint Is Nothing Then Return snap

            Dim txt As String = If(state.DisplayText, String.Empty)
            ' Direction comes from the text itself, and any failure while detecting it falls back
            ' to LTR.
            Dim isRtl As Boolean = DetectRtl(txt)
            ' The offset is not range-clamped here; only non-finite or tiny values are zeroed.
            Dim scr As Single = NormalizeScroll(scrollOffsetPx)

            Dim inlineLayout As DRAVOLIOTextInlineLayout = layout.BuildInlineLayout(contentR, paint, scr, isRtl, txt)

            Dim m As SKFontMetrics = paint.FontMetrics
            ' SkiaSharp ascent is negative and descent positive, so subtracting their mean from
            ' MidY centres the glyph box. For example, MidY 20, Ascent -12 and Descent 4 give a
            ' baseline of 24.
            Dim baselineY As Single = contentR.MidY - ((m.Ascent + m.Descent) / 2.0F)

            snap.ContentRect = contentR
            snap.DisplayText = txt
            snap.IsRtl = isRtl
            snap.Paint = paint
            snap.PaintSignature = CreatePaintSignature(paint)
            snap.ScrollOffsetPx = scr
            snap.VerticalScrollOffsetPx = 0F
            snap.CaretIndex = ClampIndex(state.CaretIndex, txt.Length)
            snap.SelectionStart = ClampIndex(state.SelectionStart, txt.Length)
            ' The length is clamped against the already clamped start, so start + length never
            ' exceeds the text length.
            snap.SelectionLength = ClampSelectionLength(snap.SelectionStart, state.SelectionLength, txt.Length)
            snap.InlineLayout = inlineLayout
            snap.ParagraphLayout = Nothing
            snap.BaselineY = baselineY
            ' Caret x is taken from the same layout stored in the snapshot, so the two always
            ' agree.
            snap.CaretX = inlineLayout.GetCaretX(snap.CaretIndex)
            snap.TextVersion = state.Version

            Return snap
        End Function

        ''' <summary>
        ''' Joins the typeface handle, the text size to three decimals, the colour as an unsigned
        ''' integer and the antialias flag with "|", using invariant culture so the key does not
        ''' vary with locale.
        ''' </summary>
        Public Shared Function CreatePaintSignature(ByVal paint As SKPaint) As String
            If paint Is Nothing Then Return "paint:null"

            Dim tfKey As String = "tf:null"
            If paint.Typeface IsNot Nothing Then
                Try
                    ' If reading the native handle throws, the typeface's ToString is used
                    ' instead.
                    tfKey = "tf:" & DirectCast(paint.Typeface, SKObject).Handle.ToInt64().ToString(CultureInfo.InvariantCulture)
                Catch
                    tfKey = "tf:" & paint.Typeface.ToString()
                End Try
            End If

            Return tfKey &
               "|" & paint.TextSize.ToString("0.###", CultureInfo.InvariantCulture) &
               "|" & CUInt(paint.Color).ToString(CultureInfo.InvariantCulture) &
               "|" & paint.IsAntialias.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function DetectRtl(ByVal text As String) As Boolean
            Try
                Return DRAVOLIOShapedText.IsRtl(If(text, String.Empty))
            Catch
                Return False
            End Try
        End Function

        Private Shared Function ClampIndex(ByVal value As Integer, ByVal maxLen As Integer) As Integer
            If value < 0 Then Return 0
            If value > maxLen Then Return maxLen
            Return value
        End Function

        ''' <summary>
        ''' Keeps the selection inside the text. For example, start 8, length 10 and maxLen 12 give
        ''' 4; a start past the end gives 0.
        ''' </summary>
        Private Shared Function ClampSelectionLength(ByVal start As Integer,
                                             ByVal length As Integer,
                                             ByVal maxLen As Integer) As Integer
            If length <= 0 Then Return 0

            If start < 0 Then start = 0
            If start > maxLen Then Return 0

            Dim maxCount As Integer = maxLen - start
            If length > maxCount Then Return maxCount

            Return length
        End Function


        Private Shared Function NormalizeScroll(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If Math.Abs(value) < 0.01F Then Return 0.0F
            Return value
        End Function

        <Conditional("DEBUG")>
        Private Shared Sub ValidateBuilderInputs(ByVal state As DRAVOLIOTextInputState,
                                                 ByVal paint As SKPaint)
        End Sub

        <Conditional("DEBUG")>
        Private Shared Sub ValidateSnapshot(ByVal snap As DRAVOLIOTextInputLayoutSnapshot)
            If snap Is Nothing Then Exit Sub

            Dim textLength As Integer = If(snap.DisplayText, String.Empty).Length
        End Sub

    End Class

End Namespace
