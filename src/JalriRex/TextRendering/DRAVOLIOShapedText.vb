Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports JalriRex.Diagnostics
Imports SkiaSharp
Imports SkiaSharp.HarfBuzz

Namespace JalriRex.TextRendering
    ''' <summary>
    ''' Shaped-text measuring and drawing helpers for JalriRex consumers. Text is shaped
    ''' with HarfBuzz first, with a GDI system-font fallback for complex scripts; the
    ''' left-to-right helpers serve viewers and other reusable components.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOShapedText

        ''' <summary>
        ''' Shared members only. The class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Measure a segment as left-to-right, preserving DRAVOLIO shaping/fallbacks.</summary>
        Public Shared Function MeasureWidthLeftToRight(text As String, paint As SKPaint) As Single
            ' Fallback text is measured with a left-to-right format and is not cached, so every
            ' call builds GDI objects.
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return 0
            If RequiresSystemFontFallback(text) Then
                Return Math.Max(0.0F, MeasureWithSystemFontFallback(text, paint, True).Width)
            End If
            Return MeasureWidth(text, paint)
        End Function

        ''' <summary>Draw a segment as left-to-right, preserving DRAVOLIO shaping/fallbacks.</summary>
        Public Shared Sub DrawLeftToRight(canvas As SKCanvas, text As String, x As Single, baselineY As Single, paint As SKPaint)
            If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
            If RequiresSystemFontFallback(text) Then
                DrawWithSystemFontFallback(canvas, text, x, baselineY, paint, True)
            ElseIf Not TryDrawWithHarfBuzz(canvas, text, x, baselineY, paint) Then
                canvas.DrawText(text, x, baselineY, paint)
            End If
        End Sub


        ''' <summary>
        ''' Shaping cache key. Text size is scaled by 1000 and rounded, so 12.5 becomes 12500, and
        ''' sizes closer than about 0.0005 share an entry. A paint without a typeface keys on handle
        ''' 0.
        ''' </summary>
        Private Structure ShapeKey
            Public ReadOnly Text As String
            Public ReadOnly TypefaceHandle As Long
            Public ReadOnly Size1000 As Integer
            Public Sub New(text As String, paint As SKPaint)
                Me.Text = If(text, String.Empty)
                Dim tf = paint?.Typeface
                If tf Is Nothing Then tf = Nothing
                TypefaceHandle = If(tf Is Nothing, 0L, tf.Handle.ToInt64())
                Dim textSize = If(paint Is Nothing, 0.0F, paint.TextSize)
                Size1000 = CInt(textSize * 1000)
            End Sub
        End Structure

        Private Const SHAPE_CACHE_LIMIT As Integer = 512
        Private Const LARGE_TEXT_CACHE_THRESHOLD As Integer = 4096
        Private Const LARGE_CARET_MAP_THRESHOLD As Integer = 2048
        Private Shared ReadOnly _shapeCache As New Dictionary(Of ShapeKey, DRAVOLIOTextShapedRun)()

        Private Shared ReadOnly _shapeLock As New Object()
        Public Shared Function GetShapedRun(text As String, paint As SKPaint) As DRAVOLIOTextShapedRun
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return DRAVOLIOTextShapedRun.Empty(text)

            ' Long managed text is often a one-off during editing; caching every keystroke
            ' without eviction keeps old glyph arrays and caret maps alive and grows memory.
            If text.Length > LARGE_TEXT_CACHE_THRESHOLD Then
                Return DRAVOLIOTextShapedRun.Shape(text, paint)
            End If

            Dim key As New ShapeKey(text, paint)
            ' The lock is released while shaping, so two threads can shape the same key at once.
            ' The later store wins and each caller returns its own result.
            SyncLock _shapeLock
                Dim cached As DRAVOLIOTextShapedRun = Nothing
                If _shapeCache.TryGetValue(key, cached) Then Return cached
            End SyncLock

            Dim shaped = DRAVOLIOTextShapedRun.Shape(text, paint)

            SyncLock _shapeLock
                ' Eviction drops the whole cache rather than single entries. Because the test is
                ' Count > 512, the cache can hold 513 entries before it clears.
                If _shapeCache.Count > SHAPE_CACHE_LIMIT Then
                    _shapeCache.Clear()
                End If
                _shapeCache(key) = shaped
            End SyncLock

            Return shaped
        End Function

        ''' <summary>Clears controls text measurement cache.</summary>
        Public Shared Sub ClearCache()
            ' The two caches use separate locks, taken one after the other and never nested, so a
            ' clear cannot deadlock with a lookup.
            SyncLock _gate
                _measureCache.Clear()
            End SyncLock
            SyncLock _shapeLock
                _shapeCache.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Guards only _measureCache. The shape cache has its own lock.
        ''' </summary>
        Private Shared ReadOnly _gate As New Object()
        ' Use a small struct key rather than text + "|" + typeface handle.
        ' String interpolation every frame is a surprising amount of managed garbage
        ' in tab labels and tooltips.
        Private Structure MeasureKey
            Implements IEquatable(Of MeasureKey)

            Public ReadOnly Text As String
            Public ReadOnly TypefaceHandle As Long
            Public ReadOnly Size1000 As Integer
            Public Sub New(text As String, paint As SKPaint)
                Me.Text = If(text, String.Empty)
                Dim tf As SKTypeface = If(paint Is Nothing, Nothing, paint.Typeface)
                TypefaceHandle = If(tf Is Nothing, 0L, tf.Handle.ToInt64())
                Dim textSize As Single = If(paint Is Nothing, 0.0F, paint.TextSize)
                ' The key tells entries apart by text, typeface and size
                ' without allocating a formatted key string on every control tick.
                Size1000 = CInt(textSize * 1000) ' distinguishes sizes safely
            End Sub
            Public Overloads Function Equals(other As MeasureKey) As Boolean Implements IEquatable(Of MeasureKey).Equals
                Return TypefaceHandle = other.TypefaceHandle AndAlso
                       Size1000 = other.Size1000 AndAlso
                       String.Equals(Text, other.Text, StringComparison.Ordinal)
            End Function

            Public Overrides Function Equals(obj As Object) As Boolean
                If TypeOf obj Is MeasureKey Then Return Equals(DirectCast(obj, MeasureKey))
                Return False
            End Function

            ''' <summary>
            ''' Mixes fields in a 64-bit value, then folds the high half into the low half and masks
            ''' off the sign bit, so the result is never negative.
            ''' </summary>
            Public Overrides Function GetHashCode() As Integer
                Dim hash As Long = 17
                hash = hash * 31 Xor TypefaceHandle
                hash = hash * 31 Xor Size1000
                If Text IsNot Nothing Then hash = hash * 31 Xor Text.GetHashCode()
                Return CInt((hash Xor (hash >> 32)) And &H7FFFFFFFL)
            End Function
        End Structure
        Private Shared ReadOnly _measureCache As New Dictionary(Of MeasureKey, MeasureEntry)()
        ''' <summary>
        ''' The same instance is handed to every caller that hits the cache, so changing its
        ''' properties changes the cached measurement for everyone.
        ''' </summary>
        Private NotInheritable Class MeasureEntry
            Public Property Width As Single
            Public Property Height As Single
        End Class

        ''' <summary>Whether text contains RTL script (Arabic, Persian, Hebrew, etc.).</summary>
        Public Shared Function IsRtl(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            For Each ch As Char In text
                Select Case AscW(ch)
                    Case &H590 To &H5FF
                        Return True
                    Case &H600 To &H6FF, &H750 To &H77F, &H8A0 To &H8FF, &HFB50 To &HFDFF, &HFE70 To &HFEFF
                        Return True
                End Select
            Next
            Return False
        End Function

        ''' <summary>
        ''' Measures the width of shaped text, including trailing spaces.
        ''' Returns 0 for null/empty text or missing paint.
        ''' </summary>
        Public Shared Function MeasureWidth(text As String, paint As SKPaint) As Single
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return 0
            Return GetOrCreateMeasure(text, paint).Width
        End Function

        ''' <summary>Draw text onto a canvas, shaping complex scripts but otherwise upstream defaults.</summary>
        Public Shared Sub Draw(canvas As SKCanvas, text As String, x As Single, baselineY As Single, paint As SKPaint)
            If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
            If RequiresSystemFontFallback(text) Then
                DrawWithSystemFontFallback(canvas, text, x, baselineY, paint, False)
            ElseIf Not TryDrawWithHarfBuzz(canvas, text, x, baselineY, paint) Then
                If Not IsRtl(text) Then
                    canvas.DrawText(text, x, baselineY, paint)
                Else
                    DrawRtlWithGdi(canvas, text, x, baselineY, paint)
                End If
            End If
        End Sub

        Private Shared Function TryMeasureWithHarfBuzz(text As String, paint As SKPaint, ByRef width As Single, ByRef height As Single) As Boolean
            width = 0.0F
            height = 0.0F

            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return False
            Try
                Dim tf = If(paint.Typeface, SKTypeface.[Default])
                ' Scale 1 and skew 0 give an upright, unstretched font at the paint's pixel size.
                Using font As New SKFont(tf, paint.TextSize, 1, 0)
                    Using shaper As New SKShaper(tf)
                        Dim result = shaper.Shape(text, font)
                        ' HarfBuzz / SkiaSharp can return null in edge cases (complex scripts,
                        ' platform shaper failures). Treat that as a failed shaping attempt so
                        ' callers can fall back cleanly instead of throwing NRE.
                        If result Is Nothing Then Return False

                        width = Math.Max(0.0F, result.Width)
                        ' A non-positive reported width falls back to the span between the
                        ' leftmost and rightmost glyph origins.
                        If width <= 0.0F Then width = MeasureResultWidth(result)
                        ' The larger of the shaped width and the whitespace-aware width wins, so
                        ' trailing spaces are never dropped.
                        If HasTrailingWhitespace(text) Then width = Math.Max(width, MeasureTrailingWhitespaceAware(text, paint))
                        Dim metrics = font.Metrics
                        ' Skia's ascent is negative above the baseline. For example, ascent -11
                        ' and descent 3 give a height of 14.
                        height = Math.Max(0.0F, metrics.Descent - metrics.Ascent)
                        Return True
                    End Using
                End Using
            Catch
                width = 0.0F
                height = 0.0F
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Called from TryMeasureWithHarfBuzz only when the text ends in whitespace. The recursive
        ''' TryMeasureWithHarfBuzz call gets the TrimEnd result, which has no trailing whitespace,
        ''' so the recursion stops after one level.
        ''' </summary>
        Private Shared Function MeasureTrailingWhitespaceAware(text As String, paint As SKPaint) As Single
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return 0.0F

            ' Measure the visible prefix with HarfBuzz (falling back to the paint when
            ' shaping fails) and add the advance of only the trailing whitespace manually,
            ' because shaped widths can leave trailing spaces out.
            Dim trimmed As String = text.TrimEnd()
            Dim trailingWhitespace As String = text.Substring(trimmed.Length)

            Dim visibleWidth As Single = 0.0F
            Dim dummyHeight As Single = 0.0F

            ' All-whitespace text trims to empty, so the visible width stays 0 and the result is
            ' only the whitespace advance.
            If trimmed.Length > 0 _
               AndAlso Not TryMeasureWithHarfBuzz(trimmed, paint, visibleWidth, dummyHeight) Then
                visibleWidth = paint.MeasureText(trimmed)
            End If

            Return visibleWidth + MeasureWhitespaceAdvance(trailingWhitespace, paint)
        End Function

        Private Shared Function MeasureWhitespaceAdvance(value As String, paint As SKPaint) As Single
            If String.IsNullOrEmpty(value) OrElse paint Is Nothing Then Return 0.0F

            Dim total As Single = 0.0F
            For Each ch As Char In value
                If ch = ControlChars.Tab Then
                    ' A tab is four single-space advances, so a space width of 3.5 gives 14.
                    total += MeasureSingleSpace(paint) * 4.0F
                ElseIf Char.IsWhiteSpace(ch) Then
                    total += MeasureSingleSpace(paint)
                Else
                    total += paint.MeasureText(ch.ToString())
                End If
            Next

            Return total
        End Function

        Private Shared Function MeasureSingleSpace(paint As SKPaint) As Single
            ' Without a paint a fixed 4-pixel space is assumed.
            If paint Is Nothing Then Return 4.0F

            Dim spaceWidth As Single = paint.MeasureText(" ")
            If spaceWidth > 0.0F Then Return spaceWidth

            ' Some platform/font stacks can report zero advance for an isolated regular
            ' space while still including it in surrounding run metrics. Keep this fallback
            ' deterministic instead of pulling harfbuzz into the common edit-box hot path.
            Dim spacedWidth As Single = paint.MeasureText("n n")
            Dim tightWidth As Single = paint.MeasureText("nn")
            Dim derivedWidth As Single = spacedWidth - tightWidth

            If derivedWidth > 0.0F Then Return derivedWidth
            ' The last resort is 28% of the text size, never below 3: size 14 gives 3.92 and size
            ' 8 gives 3.
            Return Math.Max(3.0F, paint.TextSize * 0.28F)
        End Function

        Private Shared Function HasTrailingWhitespace(value As String) As Boolean
            Return Not String.IsNullOrEmpty(value) AndAlso Char.IsWhiteSpace(value(value.Length - 1))
        End Function

        Private Shared Function TryDrawWithHarfBuzz(canvas As SKCanvas,
                                        text As String,
                                        x As Single,
                                        baselineY As Single,
                                        paint As SKPaint) As Boolean
            If canvas Is Nothing OrElse paint Is Nothing Then Return False
            If String.IsNullOrEmpty(text) Then Return False

            Try
                Dim tf = If(paint.Typeface, SKTypeface.[Default])
                Using font As New SKFont(tf, paint.TextSize, 1, 0)
                    Using shaper As New SKShaper(tf)
                        Dim result = shaper.Shape(text, font)
                        If result Is Nothing Then Return False

                        ' HarfBuzz can return 0 points for some glyph available fonts.
                        If result.Codepoints Is Nothing OrElse result.Points Is Nothing Then Return False
                        If result.Codepoints.Length <= 0 OrElse result.Points.Length <= 0 Then Return False
                        If result.Codepoints.Length <> result.Points.Length Then Return False

                        Using builder As New SKTextBlobBuilder()
                            Dim glyphs As UShort() = ToGlyphUShorts(result.Codepoints)
                            If glyphs.Length <= 0 OrElse glyphs.Length <> result.Points.Length Then Return False

                            builder.AddPositionedRun(
                            glyphs.AsSpan(),
                            font,
                            result.Points.AsSpan()
                        )

                            Using blob = builder.Build()
                                If blob Is Nothing Then Return False
                                ' Glyph points are relative to the run origin, so the blob is
                                ' placed at x and baselineY here.
                                canvas.DrawText(blob, x, baselineY, paint)
                            End Using
                        End Using

                        Return True
                    End Using
                End Using
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' HarfBuzz reports glyph IDs as 32-bit values while the Skia run takes 16-bit IDs. Any
        ''' value above 65535 is written as glyph 0.
        ''' </summary>
        Private Shared Function ToGlyphUShorts(codepoints As UInteger()) As UShort()
            If codepoints Is Nothing OrElse codepoints.Length = 0 Then Return Array.Empty(Of UShort)()

            Dim glyphs(codepoints.Length - 1) As UShort
            For i As Integer = 0 To codepoints.Length - 1
                If codepoints(i) > 65535UI Then
                    glyphs(i) = 0
                Else
                    glyphs(i) = CUShort(codepoints(i))
                End If
            Next
            Return glyphs
        End Function


        ''' <summary>
        ''' Measures total shaped advance from the left and right extremes of the HarfBuzz glyph points.
        ''' </summary>
        Private Shared Function MeasureResultWidth(result As SKShaper.Result) As Single
            If result Is Nothing Then Return 0.0F
            If result.Points Is Nothing OrElse result.Points.Length = 0 Then Return 0.0F

            ' Uses glyph origins only, so a single-glyph result measures 0.
            Dim minX As Single = result.Points(0).X
            Dim maxX As Single = result.Points(0).X

            For i As Integer = 1 To result.Points.Length - 1
                Dim x = result.Points(i).X
                If x < minX Then minX = x
                If x > maxX Then maxX = x
            Next

            Return Math.Max(0.0F, maxX - minX)
        End Function

        Private Shared Function GetOrCreateMeasure(text As String, paint As SKPaint) As MeasureEntry
            ' This is the same 4096-character cutoff as the shape cache, so long text is measured
            ' fresh on every call.
            Dim cacheMeasurements As Boolean = text.Length <= LARGE_TEXT_CACHE_THRESHOLD
            Dim key As New MeasureKey(text, paint)
            If cacheMeasurements Then
                ' Lookup and store use separate lock sections, so a measurement can be computed
                ' twice concurrently. Either result is equivalent and the last store wins.
                SyncLock _gate
                    Dim cached As MeasureEntry = Nothing
                    If _measureCache.TryGetValue(key, cached) Then Return cached
                End SyncLock
            End If

            Dim e As New MeasureEntry()
            If RequiresSystemFontFallback(text) Then
                ' Symbol/icon glyphs above the Latin/Extended range usually live in a
                ' fallback font (separate platform typeface path from Latin fonts).
                ' Keep those advances in the same measuring pass as drawing; otherwise
                ' mixed rows under-report their width and can draw glyphs outside borders.
                Dim systemMeasured = MeasureWithSystemFontFallback(text, paint)
                e.Width = Math.Max(0.0F, systemMeasured.Width)
                e.Height = Math.Max(0.0F, systemMeasured.Height)
            Else
                Dim harfMeasuredWidth As Single = 0.0F
                Dim harfMeasuredHeight As Single = 0.0F

                If TryMeasureWithHarfBuzz(text, paint, harfMeasuredWidth, harfMeasuredHeight) Then
                    e.Width = harfMeasuredWidth
                    e.Height = harfMeasuredHeight
                ElseIf IsRtl(text) Then
                    Dim rtlMeasured = MeasureRtlText(text, paint)
                    e.Width = Math.Max(0.0F, rtlMeasured.Width)
                    e.Height = Math.Max(0.0F, rtlMeasured.Height)
                Else
                    e.Width = Math.Max(0.0F, paint.MeasureText(text))
                    Dim metrics As SKFontMetrics
                    paint.GetFontMetrics(metrics)
                    e.Height = Math.Max(0.0F, metrics.Descent - metrics.Ascent)
                End If
            End If

            If cacheMeasurements Then
                SyncLock _gate
                    ' Clearing at Count >= 2048 caps the cache at 2048 entries. The next store
                    ' after a clear starts it again from one entry.
                    If _measureCache.Count >= CACHE_LIMIT Then _measureCache.Clear()
                    _measureCache(key) = e
                End SyncLock
            End If

            Return e
        End Function

        Private Const CACHE_LIMIT As Integer = 2048

        ''' <summary>Build caret-x coordinates for hit-testing a click against glyph boundaries.</summary>
        Public Shared Function BuildCaretXs(text As String, paint As SKPaint, textX As Single, isRtl As Boolean) As Single()
            Dim safeText As String = If(text, String.Empty)
            Dim count As Integer = safeText.Length
            Dim arr(count) As Single

            ' Null text or a missing paint still yields a one-element array holding textX.
            If count = 0 OrElse paint Is Nothing Then
                arr(0) = textX
                Return arr
            End If

            ' Huge text can currently expose an edge case in platform/HarfBuzz shaping.
            ' A logical caret still needs an ordered measurable position for every
            ' character, but the draw path may intentionally avoid shaped blobs for these
            ' very long runs. Use a linear character-advance model here: it is order-
            ' preserving, avoids glyph arrays, and handles RTL by advancing positions from
            ' the RTL-aligned origin toward the logical start.
            If count >= LARGE_CARET_MAP_THRESHOLD Then
                Return BuildCaretXsLinear(safeText, paint, textX, isRtl)
            End If

            ' Every prefix or suffix is measured separately, so the work grows with the square of
            ' the length. Each substring also becomes its own measure-cache entry, which is why
            ' long text takes the linear path.
            If Not isRtl Then
                arr(0) = textX
                For i = 1 To count
                    Dim prefix As String = safeText.Substring(0, i)
                    arr(i) = textX + MeasureWidth(prefix, paint)
                Next
            Else
                For i = 0 To count
                    Dim suffix As String = safeText.Substring(i)
                    arr(i) = textX + MeasureWidth(suffix, paint)
                Next
            End If
            Return arr
        End Function
        ''' <summary>
        ''' Sums per-character advances with no kerning or shaping. Positions can drift slightly
        ''' from the shaped drawing, but they always stay ordered.
        ''' </summary>
        Private Shared Function BuildCaretXsLinear(text As String, paint As SKPaint, textX As Single, isRtl As Boolean) As Single()
            Dim count As Integer = If(text, String.Empty).Length
            Dim arr(count) As Single

            If count = 0 OrElse paint Is Nothing Then
                arr(0) = textX
                Return arr
            End If

            Dim advances(count - 1) As Single
            For i = 0 To count - 1
                advances(i) = MeasureCharAdvance(text(i), paint)
            Next

            If Not isRtl Then
                arr(0) = textX
                Dim cursor As Single = textX
                For i = 0 To count - 1
                    cursor += advances(i)
                    arr(i + 1) = cursor
                Next
                Return arr
            End If

            ' In RTL text the logical left boundary is visually to the right of the
            ' text origin. Start at the total advance and subtract advances in logical
            ' reading order; this keeps caret 0 at the text end and caret count at start.
            Dim total As Single = 0.0F
            For i = 0 To count - 1
                total += advances(i)
            Next
            ' For example, advances 5, 6 and 7 with textX 10 give 28, 23, 17 and 10.
            Dim leftEdge As Single = textX + total
            arr(0) = leftEdge
            For i = 0 To count - 1
                leftEdge -= advances(i)
                arr(i + 1) = leftEdge
            Next
            Return arr
        End Function

        Private Shared Function MeasureCharAdvance(ch As Char, paint As SKPaint) As Single
            If paint Is Nothing Then Return 0.0F
            ' Tabs count as four spaces, the same rule MeasureWhitespaceAdvance uses, so linear
            ' caret maps agree with trailing-whitespace widths.
            If ch = ControlChars.Tab Then Return MeasureSingleSpace(paint) * 4.0F
            If Char.IsWhiteSpace(ch) Then Return MeasureSingleSpace(paint)

            ' Non-whitespace characters go through MeasureWidth, so each distinct character is
            ' cached once per typeface and size.
            Return Math.Max(0.0F, MeasureWidth(ch.ToString(), paint))
        End Function

        Private Shared Function MeasureRtlText(text As String, paint As SKPaint) As SizeF
            Using gdiFont As Font = CreateGdiFont(text, paint)
                ' The 1x1 bitmap exists only to obtain a Graphics with pixel units for measuring.
                Using probe As Bitmap = New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
                    Using g As Graphics = Graphics.FromImage(probe)
                        g.PageUnit = GraphicsUnit.Pixel
                        g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                        g.SmoothingMode = SmoothingMode.AntiAlias
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g.PixelOffsetMode = PixelOffsetMode.HighQuality

                        Using sf As New StringFormat(StringFormat.GenericTypographic)
                            sf.FormatFlags = StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
                            sf.Trimming = StringTrimming.None
                            sf.Alignment = StringAlignment.Near
                            sf.LineAlignment = StringAlignment.Near

                            ' Pixel-aware fallback: returning pt values here while bitmap
                            ' dimensions are derived from canvas pixels can clip trailing
                            ' Arabic glyphs in nested control cells.
                            Dim measured = g.MeasureString(text, gdiFont, Integer.MaxValue, sf)
                            ' Clamped to at least 1 pixel so the drawing bitmap built from this
                            ' size is never empty before padding.
                            If measured.Width < 1 Then measured.Width = 1
                            If measured.Height < 1 Then measured.Height = 1
                            Return measured
                        End Using
                    End Using
                End Using
            End Using
        End Function

        Private Shared Sub DrawRtlWithGdi(canvas As SKCanvas, text As String, x As Single, baselineY As Single, paint As SKPaint)
            Dim measured = MeasureRtlText(text, paint)
            ' Padding is 45% of the text size, rounded up, with a minimum of 8: size 14 gives 8
            ' and size 30 gives 14. It leaves room for glyph overhang outside the measured box.
            Dim padding As Integer = Math.Max(8, CInt(Math.Ceiling(paint.TextSize * 0.45F)))
            Dim bmpWidth As Integer = Math.Max(1, CInt(Math.Ceiling(measured.Width)) + padding * 2)
            Dim bmpHeight As Integer = Math.Max(1, CInt(Math.Ceiling(measured.Height)) + padding * 2)

            Using bmp As New Bitmap(bmpWidth, bmpHeight, PixelFormat.Format32bppPArgb)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.Transparent)
                    g.PageUnit = GraphicsUnit.Pixel
                    g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.PixelOffsetMode = PixelOffsetMode.HighQuality

                    Using gdiFont As Font = CreateGdiFont(text, paint)
                        Using sf As New StringFormat(StringFormat.GenericTypographic)
                            sf.FormatFlags = StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
                            sf.Trimming = StringTrimming.None
                            sf.Alignment = StringAlignment.Near
                            sf.LineAlignment = StringAlignment.Near

                            ' Copies the paint's ARGB channels into a GDI brush so the fallback
                            ' text keeps the paint's color and alpha.
                            Using textBrush As New SolidBrush(Color.FromArgb(CInt(paint.Color.Alpha), CInt(paint.Color.Red), CInt(paint.Color.Green), CInt(paint.Color.Blue)))
                                g.DrawString(text, gdiFont, textBrush, New RectangleF(padding, padding, bmpWidth - padding * 2, bmpHeight - padding * 2), sf)
                            End Using
                        End Using
                    End Using
                End Using

                Using skBmp As SKBitmap = BitmapToSKBitmap(bmp)
                    Dim metrics As SKFontMetrics
                    paint.GetFontMetrics(metrics)
                    ' Ascent is negative, so top lies above the baseline. Subtracting the padding
                    ' places the bitmap so GDI's text origin lands at (x, top).
                    Dim top As Single = baselineY + metrics.Ascent
                    Dim drawX As Single = CSng(Math.Round(x - padding))
                    Dim drawY As Single = CSng(Math.Round(top - padding))

                    Using bmpPaint As New SKPaint With {.IsAntialias = True, .FilterQuality = SKFilterQuality.High}
                        canvas.DrawBitmap(skBmp, drawX, drawY, bmpPaint)
                    End Using
                End Using
            End Using
        End Sub
        Private Shared Function RequiresSystemFontFallback(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False

            For Each ch As Char In text
                Dim codePoint As Integer = AscW(ch)
                If codePoint < 0 Then codePoint += 65536
                ' Basic Latin up to Latin Extended-B can use the embedded UI font
                ' path.  Everything above it is treated as potentially coming from a CJK/
                ' symbol/icon fallback font and uses the GDI system-font bridge in both
                ' measuring and drawing so tab width, hover width and paint geometry stay
                ' consistent.
                If codePoint > &H24F Then Return True
            Next

            Return False
        End Function

        Private Shared Function MeasureWithSystemFontFallback(text As String, paint As SKPaint, Optional forceLeftToRight As Boolean = False) As SizeF
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return SizeF.Empty

            Using gdiFont As Font = CreateGdiFont(text, paint)
                Using probe As Bitmap = New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
                    Using g As Graphics = Graphics.FromImage(probe)
                        PrepareGraphicsForText(g)

                        Using sf As StringFormat = CreateSystemTextFormat(text, forceLeftToRight)
                            ' Pixel-aware fallback: returning pt values here while bitmap
                            ' dimensions are derived from canvas pixels can clip trailing
                            ' Arabic glyphs in nested control cells.
                            Dim measured = g.MeasureString(text, gdiFont, Integer.MaxValue, sf)
                            ' Only negatives are clipped here. DrawWithSystemFontFallback adds
                            ' padding, so a zero size still yields a valid bitmap.
                            If measured.Width < 0 Then measured.Width = 0
                            If measured.Height < 0 Then measured.Height = 0
                            Return measured
                        End Using
                    End Using
                End Using
            End Using
        End Function

        Private Shared Sub DrawWithSystemFontFallback(canvas As SKCanvas,
                                               text As String,
                                               x As Single,
                                               baselineY As Single,
                                               paint As SKPaint,
                                               Optional forceLeftToRight As Boolean = False)
            If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then Return

            Dim measured = MeasureWithSystemFontFallback(text, paint)
            ' Padding is half the text size, rounded up, with a minimum of 8: size 14 gives 8 and
            ' size 20 gives 10.
            Dim padding As Integer = Math.Max(8, CInt(Math.Ceiling(paint.TextSize * 0.5F)))
            Dim bmpWidth As Integer = Math.Max(1, CInt(Math.Ceiling(measured.Width)) + padding * 2)
            Dim bmpHeight As Integer = Math.Max(1, CInt(Math.Ceiling(measured.Height)) + padding * 2)

            Using bmp As New Bitmap(bmpWidth, bmpHeight, PixelFormat.Format32bppPArgb)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.Transparent)
                    PrepareGraphicsForText(g)

                    Using gdiFont As Font = CreateGdiFont(text, paint)
                        Using sf As StringFormat = CreateSystemTextFormat(text, forceLeftToRight)
                            Using textBrush As New SolidBrush(Color.FromArgb(CInt(paint.Color.Alpha), CInt(paint.Color.Red), CInt(paint.Color.Green), CInt(paint.Color.Blue)))
                                g.DrawString(text, gdiFont, textBrush, New RectangleF(padding, padding, bmpWidth - padding * 2, bmpHeight - padding * 2), sf)
                            End Using
                        End Using
                    End Using
                End Using

                Using skBmp As SKBitmap = BitmapToSKBitmap(bmp)
                    Dim metrics As SKFontMetrics
                    paint.GetFontMetrics(metrics)
                    Dim top As Single = baselineY + metrics.Ascent

                    ' Snap to whole pixels before drawing the ephemeral GDI text bitmap.
                    ' The measuring bitmap and the visible tab-header draw path can otherwise
                    ' land on one side of a pixel boundary (often depending on accumulated tab
                    ' X positions), causing Arabic/Persian Latin camelCase runs to disappear
                    ' while Chinese/Japanese glyphs still render from the system-font path.
                    ' Drawing it at integer pixels keeps the same letters readable in headers,
                    ' tab labels and right-aligned runs across zoom levels and screen DPIs.
                    Dim drawX As Single = CSng(Math.Round(x - padding))
                    Dim drawY As Single = CSng(Math.Round(top - padding))

                    Using bmpPaint As New SKPaint With {.IsAntialias = True, .FilterQuality = SKFilterQuality.High}
                        canvas.DrawBitmap(skBmp, drawX, drawY, bmpPaint)
                    End Using
                End Using
            End Using
        End Sub


        Private Shared Sub PrepareGraphicsForText(g As Graphics)
            If g Is Nothing Then Return
            g.PageUnit = GraphicsUnit.Pixel
            g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
        End Sub

        Private Shared Function CreateSystemTextFormat(text As String, Optional forceLeftToRight As Boolean = False) As StringFormat
            ' GenericTypographic drops the extra padding GDI+ adds around measured strings, so
            ' measured and drawn widths agree.
            Dim sf As New StringFormat(StringFormat.GenericTypographic)
            ' NoWrap together with an unlimited layout width keeps the measurement on one line.
            ' NoClip lets glyph overhang draw past the layout rectangle into the padding.
            sf.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
            ' forceLeftToRight suppresses only the right-to-left flag. Font selection still
            ' follows IsRtl.
            If Not forceLeftToRight AndAlso IsRtl(text) Then
                sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.DirectionRightToLeft
            End If
            sf.Trimming = StringTrimming.None
            sf.Alignment = StringAlignment.Near
            sf.LineAlignment = StringAlignment.Near
            Return sf
        End Function

        Private Shared Function CreateGdiFont(text As String, paint As SKPaint) As Font
            ' Clamped to at least 1 because a Font cannot be built with a zero or negative size.
            ' The font uses GraphicsUnit.Pixel so its size matches the Skia pixel text size.
            Dim textSize As Single = Math.Max(1.0F, paint.TextSize)
            ' GDI+ is the most reliable in-process script fallback path under WinForms.
            ' For RTL text, pick the first installed script-capable family from this list
            ' so measuring and drawing use the same font; otherwise use Segoe UI or the
            ' generic sans-serif family.
            If IsRtl(text) Then
                For Each familyName In New String() {"Segoe UI", "Arial", "Tahoma", "Microsoft Sans Serif"}
                    Try
                        Dim candidate As New Font(familyName, textSize, FontStyle.Regular, GraphicsUnit.Pixel)
                        ' GDI+ quietly substitutes another family when the requested one is not
                        ' installed. Comparing the resolved name catches that, and the rejected
                        ' candidate is disposed before the next name is tried.
                        If String.Equals(candidate.FontFamily.Name, familyName, StringComparison.OrdinalIgnoreCase) Then Return candidate
                        candidate.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.Swallow(ex)
                    End Try
                Next
            End If
            Try
                ' Non-RTL text, or RTL text with no matching family installed, uses Segoe UI. If
                ' that constructor throws, the generic sans-serif family is used.
                Return New Font("Segoe UI", textSize, FontStyle.Regular, GraphicsUnit.Pixel)
            Catch
                Return New Font(FontFamily.GenericSansSerif, textSize, FontStyle.Regular, GraphicsUnit.Pixel)
            End Try
        End Function

        Private Shared Function BitmapToSKBitmap(bmp As Bitmap) As SKBitmap
            ' Do not use Bitmap.Clone(...PixelFormat...) here. On Linux/GDI+ builds
            ' that pixel-format conversion can collapse glyph alpha to opaque black,
            ' turning tab/header text into solid black rectangles at some zoom levels.
            ' The temporary text bitmap is already 32bpp premultiplied ARGB, so lock it
            ' directly and copy the bytes into the Skia bitmap without filtering alpha.
            Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
            ' The bitmap is locked in the same 32bpp premultiplied format it was created with, so
            ' no conversion happens. Its little-endian B,G,R,A byte order matches Skia's Bgra8888
            ' with premultiplied alpha.
            Dim data As BitmapData = bmp.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format32bppPArgb)
            Try
                Dim skBmp As New SKBitmap(bmp.Width, bmp.Height, SKColorType.Bgra8888, SKAlphaType.Premul)
                ' Each row copies exactly Width * 4 bytes. Each side's own stride (data.Stride and
                ' skBmp.RowBytes) places the rows, because GDI+ rows may carry padding bytes past
                ' the pixels.
                Dim rowBytes As Integer = bmp.Width * 4
                Dim row(rowBytes - 1) As Byte

                For y As Integer = 0 To bmp.Height - 1
                    Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), row, 0, rowBytes)
                    Dim dst As IntPtr = IntPtr.Add(skBmp.GetPixels(), y * skBmp.RowBytes)
                    Marshal.Copy(row, 0, dst, rowBytes)
                Next

                ' The caller owns and must dispose the returned SKBitmap. The Finally unlocks the
                ' GDI bitmap even if the copy throws.
                Return skBmp
            Finally
                bmp.UnlockBits(data)
            End Try
        End Function

    End Class
End Namespace
