' Builds a layout snapshot from a text input's state and a paint for one single-line layout pass.
' Build detects direction from the text, cleans up the scroll offset and asks the layout engine
' for the inline layout. It then clamps caret and selection to the text and reads the caret x from
' that layout. CreatePaintSignature condenses typeface, size, color and antialias into one string,
' so two paints can be compared by value.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.RuntimeEnvironment
Imports ZenleNor.TextRendering

Namespace ZenleNor.TextInput
    ''' <summary>Builds a layout snapshot for a text input.</summary>
    Friend NotInheritable Class DRAVOLIOTextInputLayoutSnapshotBuilder
        Friend Function Build(state As DRAVOLIOTextInputState,
                              layout As DRAVOLIOTextInputLayoutEngine,
                              paint As SKPaint,
                              contentR As SKRect,
                              scrollOffsetPx As Single,
                              Optional crispRendering As Boolean = True) As DRAVOLIOTextInputLayoutSnapshot
            ' Any missing argument returns a snapshot with default properties, where DisplayText
            ' and InlineLayout are Nothing.
            Dim result As New DRAVOLIOTextInputLayoutSnapshot()
            If state Is Nothing Then Return result
            If layout Is Nothing Then Return result
            If paint Is Nothing Then Return result

            Dim displayText As String = If(state.DisplayText, String.Empty)
            Dim isRtl As Boolean = DetectRtl(displayText)
            ' This builder's NormalizeScroll also rounds offsets under 0.01 px to 0 before the
            ' inline layout sees them.
            Dim safeScroll As Single = NormalizeScroll(scrollOffsetPx)
            Dim inlineLayout As DRAVOLIOTextInlineLayout = layout.BuildInlineLayout(contentR, paint, safeScroll, isRtl, displayText, crispRendering)
            Dim baselineY As Single = DRAVOLIOTextMetrics.ResolveCenteredBaselineY(contentR, paint)

            result.ContentRect = contentR
            result.DisplayText = displayText
            result.IsRtl = isRtl
            result.Paint = paint
            result.PaintSignature = CreatePaintSignature(paint)
            result.ScrollOffsetPx = safeScroll
            ' Build produces only single-line layout here, so vertical scroll is 0 and
            ' ParagraphLayout is Nothing.
            result.VerticalScrollOffsetPx = 0.0F
            result.CaretIndex = ClampIndex(state.CaretIndex, displayText.Length)
            result.SelectionStart = ClampIndex(state.SelectionStart, displayText.Length)
            ' Length is clamped against the already clamped start, so start plus length never
            ' passes the text end. For example, text length 5, start 3 and length 10 give 2.
            result.SelectionLength = ClampSelectionLength(result.SelectionStart, state.SelectionLength, displayText.Length)
            result.InlineLayout = inlineLayout
            result.ParagraphLayout = Nothing
            result.BaselineY = baselineY
            ' Caret x comes from the same inline layout, which clamps the index again to its own
            ' map.
            result.CaretX = inlineLayout.GetCaretX(result.CaretIndex)
            result.TextVersion = state.Version

            Return result
        End Function

        ''' <summary>
        ''' The typeface is identified by its native handle. If reading the handle throws, the error
        ''' goes to the silencer and the typeface's ToString is used instead. Text size keeps up to
        ''' three decimals, so 14.5 prints as "14.5" and 12 as "12". Color prints as its unsigned
        ''' 32-bit value, and every part uses invariant culture so the string does not vary with
        ''' locale.
        ''' </summary>
        Friend Shared Function CreatePaintSignature(paint As SKPaint) As String
            If paint Is Nothing Then Return "paint:null"
            Dim typefaceSignature As String = "tf:null"
            If paint.Typeface IsNot Nothing Then
                Try
                    typefaceSignature = "tf:" & paint.Typeface.Handle.ToInt64().ToString(CultureInfo.InvariantCulture)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                    typefaceSignature = "tf:" & paint.Typeface.ToString()
                End Try
            End If

            Return typefaceSignature & "|" &
                   paint.TextSize.ToString("0.###", CultureInfo.InvariantCulture) & "|" &
                   CUInt(paint.Color).ToString(CultureInfo.InvariantCulture) & "|" &
                   paint.IsAntialias.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' A shaping failure is swallowed and the text is treated as left-to-right.
        ''' </summary>
        Private Shared Function DetectRtl(text As String) As Boolean
            Try
                Return DRAVOLIOShapedText.IsRtl(If(text, String.Empty))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                Return False
            End Try
        End Function

        Private Shared Function ClampIndex(value As Integer, maxLen As Integer) As Integer
            If value < 0 Then Return 0
            If value > maxLen Then Return maxLen
            Return value
        End Function

        ''' <summary>
        ''' Returns 0 for a non-positive length or a start past the end, and treats a negative start
        ''' as 0.
        ''' </summary>
        Private Shared Function ClampSelectionLength(start As Integer, length As Integer, maxLen As Integer) As Integer
            If length <= 0 Then Return 0
            If start < 0 Then start = 0
            If start > maxLen Then Return 0
            Dim maxLength As Integer = maxLen - start
            If length > maxLength Then Return maxLength
            Return length
        End Function

        Private Shared Function NormalizeScroll(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If Math.Abs(value) < 0.01F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' Both validators carry Conditional("DEBUG"), so calls to them are dropped from builds
        ''' where DEBUG is not defined.
        ''' </summary>
        <System.Diagnostics.Conditional("DEBUG")>
        Private Shared Sub ValidateBuilderInputs(state As DRAVOLIOTextInputState, paint As SKPaint)
        End Sub

        <System.Diagnostics.Conditional("DEBUG")>
        Private Shared Sub ValidateSnapshot(snap As DRAVOLIOTextInputLayoutSnapshot)
            If snap Is Nothing Then Return
            Dim safeLen As Integer = If(snap.DisplayText, String.Empty).Length
        End Sub

    End Class


End Namespace
