' Measures and draws single lines of text onto SkiaSharp canvases, choosing per string between
' HarfBuzz shaping, plain SkiaSharp drawing and GDI+ rasterization. Every measure and draw entry
' point first asks RequiresSystemFontFallback. Strings with code units outside the supported
' ranges go to GDI+. The rest are shaped with SKShaper, falling back to GDI+ for right-to-left
' text and to SKCanvas.DrawText otherwise. GDI+ output is drawn into a padded transparent bitmap,
' copied into an SKBitmap and blitted so the top of its text box sits at the baseline plus the
' Skia ascent. Widths and line heights for strings up to 4096 characters are memoized in a shared
' dictionary keyed by text, typeface handle and size, and BuildCaretXs derives caret positions
' from those cached widths, while shaped runs have their own cache and ClearCache empties both.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports ZenleNor.Diagnostics
Imports SkiaSharp
Imports SkiaSharp.HarfBuzz

Namespace ZenleNor.TextRendering

    ''' <summary>
    ''' Internal shaping and measurement cache for text rendering. Shaped runs are cached
    ''' per (text, typeface, size) through <see cref="GetShapedRun"/>, and measured sizes
    ''' are cached through <see cref="MeasureWidth"/>. Both caches are cleared wholesale
    ''' when they overflow, and both can be wiped with <see cref="ClearCache"/>.
    ''' </summary>
    ''' <remarks>
    ''' <para>
    ''' <b>Drawing paths.</b>
    ''' Text containing codepoints outside the primary shaper's ranges is drawn and
    ''' measured with GDI+ system fonts. Other text is shaped with HarfBuzz; if that
    ''' fails, LTR text is drawn with SkiaSharp directly and RTL text with GDI+.
    ''' </para>
    ''' <para>
    ''' <b>Thread safety.</b>
    ''' The measure cache is guarded by <see cref="_gate"/> and the shape cache by
    ''' <see cref="_shapeLock"/>.
    ''' </para>
    ''' </remarks>
    Friend NotInheritable Class DRAVOLIOShapedText
        Private Sub New()
            ' no instances.
        End Sub

        ' ── Cache limits ──────────────────────────────────────────────────────────
        ''' <summary>Max rows retained by the text-run shape cache.</summary>
        Private Const SHAPE_CACHE_LIMIT As Integer = 512

        ' ── Shape cache ───────────────────────────────────────────────────────────
        ' (string, typeface, font size) -> shaped run.
        Private Shared ReadOnly _shapeCache As New Dictionary(Of ShapeKey, DRAVOLIOTextShapedRun)()
        ''' <summary>
        ''' Guards only _shapeCache. It is never held while shaping and never taken together with
        ''' _gate, so the two locks have no ordering rule.
        ''' </summary>
        Private Shared ReadOnly _shapeLock As New Object()

        ''' <summary>Above this, no caching (long text &gt; 4096 chars).</summary>
        Private Const LARGE_TEXT_CACHE_THRESHOLD As Integer = 4096
        ''' <summary>At or above this, <see cref="BuildCaretXs"/> uses a linear measure array.</summary>
        Private Const LARGE_CARET_MAP_THRESHOLD As Integer = 2048

        ' ── Measure cache ─────────────────────────────────────────────────────────
        ' (text, typeface, font size) -> measured width + line height.
        ''' <summary>At or above this, the measure cache is cleared wholesale.</summary>
        Private Const CACHE_LIMIT As Integer = 2048
        ''' <summary>
        ''' Values are shared MeasureEntry objects: every hit returns the same instance, so callers
        ''' must read Width and Height and never assign them.
        ''' </summary>
        Private Shared ReadOnly _measureCache As New Dictionary(Of MeasureKey, MeasureEntry)()
        ''' <summary>
        ''' Guards only _measureCache. Measurement itself runs outside the lock, so two threads
        ''' missing on the same key may both measure it, and the second write simply replaces the
        ''' first.
        ''' </summary>
        Private Shared ReadOnly _gate As New Object()

        ' ── Shape cache ───────────────────────────────────────────────────────────

        ''' <summary>
        ''' Returns the cached, pre-shaped run for <paramref name="text"/> + <paramref name="paint"/>,
        ''' shaping (and caching) on miss. When <paramref name="text"/> exceeds
        ''' <see cref="LARGE_TEXT_CACHE_THRESHOLD"/> characters, this bypasses the cache
        ''' entirely and calls <see cref="DRAVOLIOTextShapedRun.Shape"/> per call.
        ''' </summary>
        Friend Shared Function GetShapedRun(text As String, paint As SKPaint) As DRAVOLIOTextShapedRun
            ' Null text is passed through to DRAVOLIOTextShapedRun.Empty. A null paint also returns an
            ' empty run and is never cached.
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then
                ' Empty text and a missing paint both return here before any key is built, so
                ' ShapeKey never receives a null paint from this method.
                Return DRAVOLIOTextShapedRun.Empty(text)
            End If
            ' Strings longer than 4096 characters are reshaped on every call and never stored,
            ' which keeps single huge lines out of the cache. A string of exactly 4096 characters
            ' is still cached.
            If text.Length > LARGE_TEXT_CACHE_THRESHOLD Then
                Return DRAVOLIOTextShapedRun.Shape(text, paint)
            End If

            ' The key captures only the typeface handle and the size times 1000, so two paints
            ' with the same typeface and size share an entry even if colour or other paint
            ' settings differ.
            Dim key = New ShapeKey(text, paint)
            Dim r As DRAVOLIOTextShapedRun
            SyncLock _shapeLock
                Dim v As DRAVOLIOTextShapedRun = Nothing
                ' Returning from inside SyncLock releases the lock on the way out.
                If _shapeCache.TryGetValue(key, v) Then Return v
            End SyncLock

            ' Shaping runs outside the lock so a slow shape does not block other readers.
            ' Concurrent misses on the same key may each shape the text, and the later store wins.
            r = DRAVOLIOTextShapedRun.Shape(text, paint)

            SyncLock _shapeLock
                ' The test is strictly greater than, so the cache reaches 513 entries before the
                ' next insert clears it and starts over with one entry. Clearing wholesale avoids
                ' any recency tracking.
                If _shapeCache.Count > SHAPE_CACHE_LIMIT Then _shapeCache.Clear()
                _shapeCache(key) = r
            End SyncLock
            Return r
        End Function

        ' ── Whole-cache invalidation ──────────────────────────────────────────────
        ''' <summary>Clears the measure cache and the shape cache.</summary>
        Friend Shared Sub ClearCache()
            ' Each lock is taken and released on its own, so a thread reading between the two
            ' blocks can see an empty measure cache next to a still-filled shape cache.
            SyncLock _gate
                _measureCache.Clear()
            End SyncLock
            SyncLock _shapeLock
                _shapeCache.Clear()
            End SyncLock
        End Sub

        ' ── Immediate-visible direction query (no shaping required) ────────────────

        ''' <summary>Returns <c>True</c> when <paramref name="text"/> contains a codepoint
        ''' from a right-to-left script range (Hebrew, Arabic and their supplements and
        ''' presentation forms).</summary>
        Friend Shared Function IsRtl(text As String) As Boolean
            ' Null and empty strings count as left-to-right.
            If String.IsNullOrEmpty(text) Then Return False
            For Each ch In text
                ' Works on UTF-16 code units, so surrogate halves never match any of these ranges.
                Dim c = AscW(ch)
                ' These six ranges also appear in IsPrimaryShaperSupportedCodepoint, so Hebrew or
                ' Arabic mixed with Latin stays on the HarfBuzz path. For example, "abc" followed
                ' by U+05D0 returns True at the fourth character.
                If (c >= &H590 AndAlso c <= &H5FF) OrElse
                   (c >= &H600 AndAlso c <= &H6FF) OrElse
                   (c >= &H750 AndAlso c <= &H77F) OrElse
                   (c >= &H8A0 AndAlso c <= &H8FF) OrElse
                   (c >= &HFB50 AndAlso c <= &HFDFF) OrElse
                   (c >= &HFE70 AndAlso c <= &HFEFF) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns the advance width of <paramref name="text"/> for <paramref name="paint"/>,
        ''' routing through the shared measure cache.
        ''' </summary>
        Friend Shared Function MeasureWidth(text As String, paint As SKPaint) As Single
            ' Width comes from GetOrCreateMeasure, which picks GDI+ system fonts, HarfBuzz, GDI+
            ' right-to-left or plain SkiaSharp measurement, in that order of precedence.
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return 0F
            Return GetOrCreateMeasure(text, paint).Width
        End Function
        ' ── Draw helper ──────────────────────────────────────────────────────────

        ''' <summary>
        ''' Draws <paramref name="text"/> starting at <paramref name="x"/> / baseline
        ''' <paramref name="baselineY"/> on <paramref name="canvas"/> using <paramref name="paint"/>.
        ''' Text needing system fonts is drawn with GDI+; otherwise HarfBuzz is tried first,
        ''' then LTR lines use SkiaSharp directly and RTL lines are rasterized with GDI+.
        ''' A null <paramref name="canvas"/> or <paramref name="paint"/> or empty text is a no-op.
        ''' </summary>
        Friend Shared Sub Draw(canvas As SKCanvas, text As String, x As Single, baselineY As Single, paint As SKPaint)
            If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
            ' Checked first so text with unsupported code units never reaches HarfBuzz. The GDI+
            ' draw then follows the direction IsRtl detects.
            If RequiresSystemFontFallback(text) Then
                DrawWithSystemFontFallback(canvas, text, x, baselineY, paint)
                Return
            End If

            ' Returns here only when a text blob was actually drawn; any shaping failure or
            ' rejected result falls through.
            If TryDrawWithHarfBuzz(canvas, text, x, baselineY, paint) Then Return

            ' This is the same test GetOrCreateMeasure applies after a HarfBuzz failure, so the
            ' drawn path matches the measured path for these strings.
            If Not IsRtl(text) Then
                ' LTR text: use SkiaSharp's standard renderer.
                canvas.DrawText(text, x, baselineY, paint)
                Return
            End If
            ' Reached only for right-to-left text whose HarfBuzz shaping failed.
            DrawRtlWithGdi(canvas, text, x, baselineY, paint)
        End Sub

        ''' <summary>
        ''' Returns the advance width of <paramref name="text"/> for <paramref name="paint"/>,
        ''' forcing left-to-right orientation for the system-font fallback.
        ''' </summary>
        Friend Shared Function MeasureWidthLeftToRight(text As String, paint As SKPaint) As Single
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return 0F
            If RequiresSystemFontFallback(text) Then
                ' This measurement bypasses GetOrCreateMeasure and is not cached. Forcing
                ' left-to-right only changes the StringFormat direction flag, and negative widths
                ' are clamped to zero.
                Return Math.Max(0F, MeasureWithSystemFontFallback(text, paint, True).Width)
            End If
            ' For other text, direction has no effect on measurement, so the shared cached width
            ' is returned; the measure cache key holds no direction.
            Return MeasureWidth(text, paint)
        End Function

        ''' <summary>
        ''' Mirrors Draw but never uses the GDI+ right-to-left path. After a HarfBuzz failure, RTL
        ''' text is drawn with SKCanvas.DrawText, and system-font text is drawn with the direction
        ''' flag suppressed.
        ''' </summary>
        Friend Shared Sub DrawLeftToRight(canvas As SKCanvas, text As String, x As Single, baselineY As Single, paint As SKPaint)
            If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
            If RequiresSystemFontFallback(text) Then
                DrawWithSystemFontFallback(canvas, text, x, baselineY, paint, True)
                Return
            End If

            If TryDrawWithHarfBuzz(canvas, text, x, baselineY, paint) Then Return
            ' Unlike Draw, no IsRtl check comes before this call.
            canvas.DrawText(text, x, baselineY, paint)
        End Sub

        ' ── Caret-advance builder ─────────────────────────────────────────────────

        ''' <summary>
        ''' Returns the caret X position for every index <c>0..Text.Length</c>. Short text is
        ''' measured per prefix (LTR) or per suffix (RTL) through the measure cache; text of
        ''' <see cref="LARGE_CARET_MAP_THRESHOLD"/> characters or more sums per-character advances.
        ''' </summary>
        Friend Shared Function BuildCaretXs(text As String, paint As SKPaint, textX As Single, isRtl As Boolean) As Single()
            ' Null text is treated as empty, so the result always has at least one slot.
            Dim src = If(text, String.Empty)
            Dim len = src.Length
            ' VB array bounds are inclusive, so this allocates len + 1 slots: one caret position
            ' before each character and one after the last.
            Dim result(len) As Single
            ' With nothing to measure, the only caret sits at textX.
            If len = 0 OrElse paint Is Nothing Then
                result(0) = textX
                Return result
            End If
            ' At 2048 characters or more, the prefix approach would build and measure thousands of
            ' substrings. Per-character advances are summed instead, and these ignore kerning and
            ' shaping between characters.
            If len >= LARGE_CARET_MAP_THRESHOLD Then
                ' Avoid per-index substring materialization for very large text.
                Return BuildCaretXsLinear(src, paint, textX, isRtl)
            End If

            ' LTR: caret i is textX plus the width of the first i characters. For "ab" the result
            ' is {textX, textX + w("a"), textX + w("ab")}. Each width comes through the measure
            ' cache, so repeated calls on the same text are cheap.
            If Not isRtl Then
                result(0) = textX
                For i = 1 To len
                    Dim key = src.Substring(0, i)
                    result(i) = textX + MeasureWidth(key, paint)
                Next
            Else
                ' RTL: caret i is textX plus the width of the text from index i to the end, so
                ' index 0 is the rightmost position. At index len, Substring returns an empty
                ' string and MeasureWidth returns 0, giving textX. For "ab" the result is {textX +
                ' w("ab"), textX + w("b"), textX}.
                For i = 0 To len
                    Dim key = src.Substring(i)
                    result(i) = textX + MeasureWidth(key, paint)
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' BuildCaretXs has already handled empty text and a null paint before calling this, so the
        ''' guard below only matters for other callers.
        ''' </summary>
        Private Shared Function BuildCaretXsLinear(text As String, paint As SKPaint, textX As Single, isRtl As Boolean) As Single()
            Dim len = If(text, String.Empty).Length
            Dim result(len) As Single
            If len = 0 OrElse paint Is Nothing Then
                result(0) = textX
                Return result
            End If

            ' One advance per UTF-16 code unit, each measured in isolation, so positions are a
            ' running sum rather than a shaped measurement of the whole line.
            Dim advances(len - 1) As Single
            For i = 0 To len - 1
                advances(i) = MeasureCharAdvance(text(i), paint)
            Next

            ' LTR positions accumulate left to right. With advances 5 and 7 the result is {textX,
            ' textX + 5, textX + 12}.
            If Not isRtl Then
                result(0) = textX
                Dim cursor As Single = textX
                For i = 0 To len - 1
                    cursor += advances(i)
                    result(i + 1) = cursor
                Next
                Return result
            End If

            ' RTL needs the total first because caret 0 sits at the right edge.
            Dim total As Single = 0F
            For i = 0 To len - 1
                total += advances(i)
            Next

            ' With advances 5 and 7 the total is 12, so the result is {textX + 12, textX + 7,
            ' textX}, decreasing toward the left edge.
            Dim rightEdge = textX + total
            result(0) = rightEdge
            For i = 0 To len - 1
                rightEdge -= advances(i)
                result(i + 1) = rightEdge
            Next
            Return result
        End Function

        Private Shared Function MeasureCharAdvance(ch As Char, paint As SKPaint) As Single
            If paint Is Nothing Then Return 0F
            ' A tab counts as four spaces and other whitespace as one space, the same rule
            ' MeasureWhitespaceAdvance applies.
            If ch = ChrW(9) Then Return MeasureSingleSpace(paint) * 4F
            If Char.IsWhiteSpace(ch) Then Return MeasureSingleSpace(paint)
            ' Non-whitespace goes through the cached MeasureWidth, so each distinct character is
            ' measured once per typeface and size. Negative widths are clamped to zero.
            Return Math.Max(0F, MeasureWidth(ch.ToString(), paint))
        End Function

        ' ── HarfBuzz measurement and drawing ─────────────────────────────────────
        '
        ' Shapes the full line via HarfBuzz. Every call here is wrapped in a narrow
        ' Try/Catch; shaper failures are swallowed and reported as False so the
        ' callers fall back to their other paths.

        Private Shared Function TryMeasureWithHarfBuzz(text As String, paint As SKPaint, ByRef width As Single, ByRef height As Single) As Boolean
            ' Both outputs are zeroed first, so callers see 0 on every False return.
            width = 0F
            height = 0F
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return False
            Try
                ' A paint without a typeface is shaped with SKTypeface.Default, while the cache
                ' keys record handle 0 for it.
                Dim typeface = If(paint.Typeface, SKTypeface.Default)
                ' Scale 1 and skew 0 give an unscaled, unskewed font at the paint's text size.
                Using font As New SKFont(typeface, paint.TextSize, 1F, 0F)
                    Using shaper As New SKShaper(typeface)
                        Dim result = shaper.Shape(text, font)
                        If result Is Nothing Then
                            Return False
                        End If

                        ' The shaper's width is preferred. When it is zero or negative, the spread
                        ' of glyph origins from MeasureResultWidth is used instead.
                        width = Math.Max(0F, result.Width)
                        If width <= 0F Then
                            width = MeasureResultWidth(result)
                        End If
                        ' When the string ends in whitespace, the width is raised to at least the
                        ' trimmed core width plus the whitespace advances, so trailing spaces and
                        ' tabs always add width. The core measurement calls back into this method
                        ' on trimmed text, which has no trailing whitespace, so the recursion
                        ' stops after one level.
                        If HasTrailingWhitespace(text) Then
                            width = Math.Max(width, MeasureTrailingWhitespaceAware(text, paint))
                        End If

                        Dim metrics = font.Metrics
                        ' Line height is descent minus ascent. SkiaSharp reports ascent as
                        ' negative, so ascent -9 and descent 3 give a height of 12.
                        height = Math.Max(0F, metrics.Descent - metrics.Ascent)
                        Return True
                    End Using
                End Using
            Catch ex As Exception
                ' The failure goes to the silencer and the method reports False, which sends
                ' GetOrCreateMeasure on to its right-to-left or simple measurement path.
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                width = 0F
                height = 0F
                Return False
            End Try
        End Function

        Private Shared Function MeasureTrailingWhitespaceAware(text As String, paint As SKPaint) As Single
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return 0F

            ' TrimEnd with no arguments strips every trailing whitespace character, so the
            ' substring after it is exactly the trailing whitespace run.
            Dim coreText = text.TrimEnd()
            Dim trailingWhitespace = text.Substring(coreText.Length)
            Dim coreWidth As Single = 0F
            Dim coreHeight As Single = 0F
            ' An all-whitespace string has an empty core and contributes only whitespace advances.
            ' A HarfBuzz failure on the core falls back to the simple SkiaSharp width.
            If coreText.Length > 0 AndAlso Not TryMeasureWithHarfBuzz(coreText, paint, coreWidth, coreHeight) Then
                coreWidth = DRAVOLIOTextMetrics.MeasureSimpleTextWidth(coreText, paint)
            End If

            ' For "ab" plus a tab, with a 5-pixel space, the result is the width of "ab" plus 20.
            Return coreWidth + MeasureWhitespaceAdvance(trailingWhitespace, paint)
        End Function

        ''' <summary>
        ''' Sums advances one character at a time: a tab counts as four spaces, other whitespace as
        ''' one space, and anything else as its simple SkiaSharp width.
        ''' </summary>
        Private Shared Function MeasureWhitespaceAdvance(value As String, paint As SKPaint) As Single
            If String.IsNullOrEmpty(value) OrElse paint Is Nothing Then Return 0F

            Dim width As Single = 0F
            For Each ch In value
                If ch = ChrW(9) Then
                    width += MeasureSingleSpace(paint) * 4F
                ElseIf Char.IsWhiteSpace(ch) Then
                    width += MeasureSingleSpace(paint)
                Else
                    width += DRAVOLIOTextMetrics.MeasureSimpleTextWidth(ch.ToString(), paint)
                End If
            Next

            Return width
        End Function

        Private Shared Function MeasureSingleSpace(paint As SKPaint) As Single
            ' The 4-pixel value is used only when there is no paint to measure with.
            If paint Is Nothing Then Return 4F

            Dim direct = DRAVOLIOTextMetrics.MeasureSimpleTextWidth(" ", paint)
            ' When a lone space measures zero, the difference between "n n" and "nn" recovers the
            ' space advance from its effect between two glyphs.
            If direct > 0F Then Return direct

            Dim paired = DRAVOLIOTextMetrics.MeasureSimpleTextWidth("n n", paint)
            Dim [single] = DRAVOLIOTextMetrics.MeasureSimpleTextWidth("nn", paint)
            Dim delta = paired - [single]
            If delta > 0F Then Return delta

            ' Last resort is 28% of the text size with a 3-pixel floor, for example 5.6 at size 20
            ' and 3 at size 10.
            Return Math.Max(3F, paint.TextSize * 0.28F)
        End Function

        Private Shared Function HasTrailingWhitespace(value As String) As Boolean
            ' Only the final code unit is tested, and empty strings return False.
            Return Not String.IsNullOrEmpty(value) AndAlso Char.IsWhiteSpace(value(value.Length - 1))
        End Function

        Private Shared Function TryDrawWithHarfBuzz(canvas As SKCanvas, text As String, x As Single, baselineY As Single, paint As SKPaint) As Boolean
            ' Returns False without touching the canvas on invalid input, so Draw can fall through
            ' to another path.
            If canvas Is Nothing OrElse paint Is Nothing Then Return False
            If String.IsNullOrEmpty(text) Then Return False

            Try
                Dim typeface = If(paint.Typeface, SKTypeface.Default)
                Using font As New SKFont(typeface, paint.TextSize, 1F, 0F)
                    Using shaper As New SKShaper(typeface)
                        Dim result = shaper.Shape(text, font)
                        If result Is Nothing Then Return False
                        ' Glyphs and positions must both exist, be non-empty and have equal
                        ' counts, because AddPositionedRun pairs them index by index.
                        If result.Codepoints Is Nothing OrElse result.Points Is Nothing Then Return False
                        If result.Codepoints.Length <= 0 OrElse result.Points.Length <= 0 Then Return False
                        If result.Codepoints.Length <> result.Points.Length Then Return False

                        Using builder As New SKTextBlobBuilder()
                            ' The conversion keeps the count, so the second length check only
                            ' fails for an empty array.
                            Dim glyphs = ToGlyphUShorts(result.Codepoints)
                            If glyphs.Length <= 0 OrElse glyphs.Length <> result.Points.Length Then Return False
                            ' Positions are relative to the blob origin, which the DrawText call
                            ' below places at (x, baselineY).
                            builder.AddPositionedRun(glyphs.AsSpan(), font, result.Points.AsSpan())
                            Using blob As SKTextBlob = builder.Build()
                                If blob Is Nothing Then
                                    Return False
                                End If
                                canvas.DrawText(blob, x, baselineY, paint)
                            End Using
                        End Using
                        ' Returns True only after the blob has been drawn. An exception thrown
                        ' during drawing still lands in the Catch and returns False.
                        Return True
                    End Using
                End Using
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Shaper output is UInteger but text-blob glyphs are UShort. Any value above 65535 becomes
        ''' glyph 0 rather than wrapping, and the output length always equals the input length.
        ''' </summary>
        Private Shared Function ToGlyphUShorts(codepoints() As UInteger) As UShort()
            If codepoints Is Nothing OrElse codepoints.Length = 0 Then Return Array.Empty(Of UShort)()
            Dim glyphs(codepoints.Length - 1) As UShort
            For i = 0 To codepoints.Length - 1
                If codepoints(i) > 65535UI Then
                    glyphs(i) = 0US
                Else
                    glyphs(i) = CUShort(codepoints(i))
                End If
            Next
            Return glyphs
        End Function

        Private Shared Function MeasureResultWidth(result As SKShaper.Result) As Single
            If result Is Nothing Then Return 0F
            Dim points = result.Points
            If points Is Nothing OrElse points.Length = 0 Then Return 0F
            ' The width is the distance between the leftmost and rightmost glyph origins. It
            ' excludes the last glyph's own advance, so a single glyph yields 0.
            Dim minX As Single = points(0).X
            Dim maxX As Single = points(0).X
            For i = 1 To points.Length - 1
                Dim x = points(i).X
                If x < minX Then minX = x
                If x > maxX Then maxX = x
            Next
            Return Math.Max(0F, maxX - minX)
        End Function

        ' ── Private measure cache ─────────────────────────────────────────────────

        Private Shared Function GetOrCreateMeasure(text As String, paint As SKPaint) As MeasureEntry
            ' Text longer than 4096 characters is measured on every call and never stored.
            Dim useCache = text.Length <= LARGE_TEXT_CACHE_THRESHOLD
            ' The key is built even when the cache is skipped; in that case it goes unused.
            Dim key = New MeasureKey(text, paint)
            If useCache Then
                SyncLock _gate
                    Dim hit As MeasureEntry = Nothing
                    If _measureCache.TryGetValue(key, hit) Then
                        Return hit
                    End If
                End SyncLock
            End If

            ' A fresh entry is filled by exactly one of four paths, tried in this order: GDI+
            ' system fonts, HarfBuzz, GDI+ right-to-left, then plain SkiaSharp width with the
            ' resolved line height.
            Dim e = New MeasureEntry()
            If RequiresSystemFontFallback(text) Then
                Dim fallbackSize = MeasureWithSystemFontFallback(text, paint)
                e.Width = Math.Max(0F, fallbackSize.Width)
                e.Height = Math.Max(0F, fallbackSize.Height)
            Else
                Dim shapedWidth As Single = 0F
                Dim shapedHeight As Single = 0F
                ' The HarfBuzz width and height are stored as returned; both are already clamped
                ' to zero or above.
                If TryMeasureWithHarfBuzz(text, paint, shapedWidth, shapedHeight) Then
                    e.Width = shapedWidth
                    e.Height = shapedHeight
                ElseIf IsRtl(text) Then
                    Dim rtlSize = MeasureRtlText(text, paint)
                    e.Width = Math.Max(0F, rtlSize.Width)
                    e.Height = Math.Max(0F, rtlSize.Height)
                Else
                    e.Width = DRAVOLIOTextMetrics.MeasureSimpleTextWidth(text, paint)
                    Dim metrics = DRAVOLIOTextMetrics.ResolveFontMetrics(paint)
                    e.Height = DRAVOLIOTextMetrics.ResolveLineHeight(metrics, paint)
                End If
            End If

            If useCache Then
                SyncLock _gate
                    ' Unlike the shape cache, this test is greater-or-equal, so the dictionary
                    ' never holds more than 2048 entries. On reaching the limit it is emptied
                    ' before the new entry is added.
                    If _measureCache.Count >= CACHE_LIMIT Then
                        _measureCache.Clear()
                    End If
                    _measureCache(key) = e
                End SyncLock
            End If

            Return e
        End Function

        ''' <summary>
        ''' Measures RTL text with GDI+ using a right-to-left, non-wrapping string format.
        ''' Each dimension is at least 1 pixel.
        ''' </summary>
        Private Shared Function MeasureRtlText(text As String, paint As SKPaint) As SizeF
            ' Every GDI+ object used for the measurement is created and disposed within this call.
            ' The 1x1 bitmap only supplies a Graphics to measure against.
            Using gdiFont = CreateGdiFont(text, paint)
                Using dummy As New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
                    Using g = Graphics.FromImage(dummy)
                        g.PageUnit = GraphicsUnit.Pixel
                        g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                        g.SmoothingMode = SmoothingMode.AntiAlias
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g.PixelOffsetMode = PixelOffsetMode.HighQuality
                        Using fmt As New StringFormat(StringFormat.GenericTypographic)
                            ' Right-to-left with no wrapping, so the whole string measures as one
                            ' line. The Integer.MaxValue layout width below keeps it from being
                            ' constrained.
                            fmt.FormatFlags = StringFormatFlags.DirectionRightToLeft Or
                                              StringFormatFlags.NoWrap Or
                                              StringFormatFlags.NoClip
                            fmt.Trimming = StringTrimming.None
                            fmt.Alignment = StringAlignment.Near
                            fmt.LineAlignment = StringAlignment.Near

                            Dim size = g.MeasureString(text, gdiFont, Integer.MaxValue, fmt)
                            ' Both dimensions are raised to at least 1, so DrawRtlWithGdi never
                            ' sizes its bitmap from a zero measurement.
                            If size.Width < 1 Then size.Width = 1
                            If size.Height < 1 Then size.Height = 1
                            Return size
                        End Using
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>Draws an RTL run with GDI+ into a padded bitmap and copies that bitmap
        ''' onto the SkiaSharp canvas.</summary>
        Private Shared Sub DrawRtlWithGdi(canvas As SKCanvas, text As String, x As Single, baselineY As Single, paint As SKPaint)
            ' Render via GDI+. The bitmap size equals the GDI+ RTL measurement plus a
            ' padding on each side so edge pixels survive.
            Dim size = MeasureRtlText(text, paint)
            ' Padding scales with text size and has an 8-pixel floor. Size 12 gives ceil(5.4) = 6,
            ' which is raised to 8, and size 40 gives 18.
            Dim padding = Math.Max(8, CInt(Math.Ceiling(paint.TextSize * 0.45F)))
            ' For a measured width of 50.2 at size 40, bw = 51 + 36 = 87.
            Dim bw = Math.Max(1, CInt(Math.Ceiling(size.Width) + padding * 2))
            Dim bh = Math.Max(1, CInt(Math.Ceiling(size.Height) + padding * 2))
            Using bmp As New Bitmap(bw, bh, PixelFormat.Format32bppPArgb)
                Using g = Graphics.FromImage(bmp)
                    ' Cleared to transparent so only glyph pixels cover the canvas when the bitmap
                    ' is blitted.
                    g.Clear(Color.Transparent)
                    g.PageUnit = GraphicsUnit.Pixel
                    g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.PixelOffsetMode = PixelOffsetMode.HighQuality
                    Using gdiFont = CreateGdiFont(text, paint)
                        Using fmt As New StringFormat(StringFormat.GenericTypographic)
                            fmt.FormatFlags = StringFormatFlags.DirectionRightToLeft Or
                                              StringFormatFlags.NoWrap Or
                                              StringFormatFlags.NoClip
                            fmt.Trimming = StringTrimming.None
                            fmt.Alignment = StringAlignment.Near
                            fmt.LineAlignment = StringAlignment.Near
                            ' The paint's ARGB components are copied straight into the GDI+ brush;
                            ' shaders and other paint effects do not apply on this path.
                            Using brush As New SolidBrush(Color.FromArgb(paint.Color.Alpha,
                                                                          paint.Color.Red,
                                                                          paint.Color.Green,
                                                                          paint.Color.Blue))
                                ' The layout rectangle starts at (padding, padding), so the text
                                ' box's top-left corner sits padding pixels inside the bitmap on
                                ' both axes.
                                g.DrawString(text, gdiFont, brush,
                                             New RectangleF(padding, padding, bw - padding * 2, bh - padding * 2),
                                             fmt)
                            End Using
                        End Using
                    End Using
                End Using

                ' Convert the GDI+ bitmap to an SKBitmap and draw it on the SkiaSharp canvas.
                Using skBmp = BitmapToSKBitmap(bmp)
                    ' The top of the text box sits at baselineY + ascent (ascent is negative).
                    Dim fm = DRAVOLIOTextMetrics.ResolveFontMetrics(paint)
                    ' Adding the negative ascent moves up from the baseline to where the top of
                    ' the GDI+ layout box should sit.
                    Dim bitmapBaselineY As Single = baselineY + fm.Ascent
                    ' Offset the blit by the padding so the text lands at (x, baselineY + ascent).
                    Dim tx = CSng(Math.Round(x - padding))
                    Dim ty = CSng(Math.Round(bitmapBaselineY - padding))
                    Using bp As New SKPaint() With {
                        .IsAntialias = True,
                        .FilterQuality = SKFilterQuality.High
                    }
                        ' The Using block disposes the SKBitmap as soon as it has been drawn.
                        canvas.DrawBitmap(skBmp, tx, ty, bp)
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Returns True at the first surrogate or unsupported code unit. One CJK character such as
        ''' U+4E00 in an otherwise Latin string sends the whole string to GDI+.
        ''' </summary>
        Private Shared Function RequiresSystemFontFallback(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            For Each ch In text
                ' Keep the codepoint non-negative before range classification.
                Dim code As Integer = AscW(ch)
                If code < 0 Then
                    code += &H10000
                End If
                ' Any surrogate forces the fallback regardless of range, so characters outside the
                ' Basic Multilingual Plane are never shaped by HarfBuzz here.
                If Char.IsSurrogate(ch) OrElse Not IsPrimaryShaperSupportedCodepoint(code) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Private Shared Function IsPrimaryShaperSupportedCodepoint(code As Integer) As Boolean
            ' Any code unit outside the listed ranges returns False. For example, Greek U+0393 is
            ' rejected, while the euro sign U+20AC is accepted.
            If code < 0 Then Return False
            If code <= &H24F Then Return True                                   ' Basic Latin + Latin-1 + Extended-A/B
            If code >= &H590 AndAlso code <= &H5FF Then Return True              ' Hebrew
            If code >= &H600 AndAlso code <= &H6FF Then Return True              ' Arabic
            If code >= &H750 AndAlso code <= &H77F Then Return True              ' Arabic Supplement
            If code >= &H8A0 AndAlso code <= &H8FF Then Return True              ' Arabic Extended-A
            If code >= &HFB50 AndAlso code <= &HFDFF Then Return True            ' Arabic presentation forms A
            If code >= &HFE70 AndAlso code <= &HFEFF Then Return True            ' Arabic presentation forms B
            If code >= &H2000 AndAlso code <= &H206F Then Return True            ' Punctuation
            If code >= &H20A0 AndAlso code <= &H20CF Then Return True            ' Currency symbols
            Return False
        End Function

        ''' <summary>
        ''' The size is not cached here. Callers are MeasureWidthLeftToRight, GetOrCreateMeasure and
        ''' DrawWithSystemFontFallback.
        ''' </summary>
        Private Shared Function MeasureWithSystemFontFallback(text As String, paint As SKPaint, Optional forceLeftToRight As Boolean = False) As SizeF
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then
                Return SizeF.Empty
            End If
            Using gdiFont = CreateGdiFont(text, paint)
                Using dummy As New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
                    Using g = Graphics.FromImage(dummy)
                        PrepareGraphicsForText(g)
                        Using fmt = CreateSystemTextFormat(text, forceLeftToRight)
                            Dim s = g.MeasureString(text, gdiFont, Integer.MaxValue, fmt)
                            ' Only negative values are clamped and a zero size is returned as is.
                            ' The padding in DrawWithSystemFontFallback still keeps its bitmap at
                            ' least 16 pixels on each side.
                            If s.Width < 0F Then s.Width = 0F
                            If s.Height < 0F Then s.Height = 0F
                            Return s
                        End Using
                    End Using
                End Using
            End Using
        End Function

        Private Shared Sub DrawWithSystemFontFallback(canvas As SKCanvas, text As String, x As Single, baselineY As Single, paint As SKPaint, Optional forceLeftToRight As Boolean = False)
            If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then
                Return
            End If

            ' The bitmap is sized from a measurement with default direction handling.
            ' forceLeftToRight only changes the StringFormat used to draw into it.
            Dim fallbackSize = MeasureWithSystemFontFallback(text, paint, False)
            ' Half the text size with an 8-pixel floor, a little more than the 0.45 factor in
            ' DrawRtlWithGdi. Size 30 gives 15.
            Dim padding = Math.Max(8, CInt(Math.Ceiling(paint.TextSize * 0.5F)))
            Dim bw = Math.Max(1, CInt(Math.Ceiling(fallbackSize.Width) + padding * 2))
            Dim bh = Math.Max(1, CInt(Math.Ceiling(fallbackSize.Height) + padding * 2))

            Using bmp As New Bitmap(bw, bh, PixelFormat.Format32bppPArgb)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.Transparent)
                    PrepareGraphicsForText(g)
                    Using gdiFont = CreateGdiFont(text, paint)
                        Using fmt = CreateSystemTextFormat(text, forceLeftToRight)
                            Using brush As New SolidBrush(Color.FromArgb(paint.Color.Alpha,
                                                                          paint.Color.Red,
                                                                          paint.Color.Green,
                                                                          paint.Color.Blue))
                                g.DrawString(text, gdiFont, brush,
                                             New RectangleF(padding, padding, bw - padding * 2, bh - padding * 2),
                                             fmt)
                            End Using
                        End Using
                    End Using
                End Using

                Using skBmp = BitmapToSKBitmap(bmp)
                    Dim metrics = DRAVOLIOTextMetrics.ResolveFontMetrics(paint)
                    ' Same placement as DrawRtlWithGdi: the layout box top goes to baselineY plus
                    ' the negative ascent, then the bitmap shifts up and left by the padding.
                    Dim bitmapBaselineY As Single = baselineY + metrics.Ascent
                    Dim tx = CSng(Math.Round(x - padding))
                    Dim ty = CSng(Math.Round(bitmapBaselineY - padding))
                    Using bp As New SKPaint() With {
                        .IsAntialias = True,
                        .FilterQuality = SKFilterQuality.High
                    }
                        canvas.DrawBitmap(skBmp, tx, ty, bp)
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Shared by the system-font measure and draw paths, so both lay out text with identical
        ''' pixel units and rendering hints.
        ''' </summary>
        Private Shared Sub PrepareGraphicsForText(g As Graphics)
            If g Is Nothing Then Return
            g.PageUnit = GraphicsUnit.Pixel
            g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
        End Sub

        Private Shared Function CreateSystemTextFormat(text As String, Optional forceLeftToRight As Boolean = False) As StringFormat
            Dim fmt = New StringFormat(StringFormat.GenericTypographic)
            ' Starts non-wrapping and unclipped. The right-to-left flag is added only when the
            ' text contains Hebrew or Arabic and direction is not forced.
            fmt.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
            If Not forceLeftToRight AndAlso IsRtl(text) Then
                fmt.FormatFlags = fmt.FormatFlags Or StringFormatFlags.DirectionRightToLeft
            End If
            fmt.Trimming = StringTrimming.None
            fmt.Alignment = StringAlignment.Near
            fmt.LineAlignment = StringAlignment.Near
            Return fmt
        End Function

        ''' <summary>
        ''' Returns a Font the caller must dispose. Its size is in pixels to match the Skia text
        ''' size, with a 1-pixel floor.
        ''' </summary>
        Private Shared Function CreateGdiFont(text As String, paint As SKPaint) As Font
            Dim pixelSize = Math.Max(1F, paint.TextSize)
            If IsRtl(text) Then
                Dim preferredFonts = {"Segoe UI", "Arial", "Tahoma", "Microsoft Sans Serif"}
                For Each fontName In preferredFonts
                    Try
                        Dim candidate = New Font(fontName, pixelSize, FontStyle.Regular, GraphicsUnit.Pixel)
                        ' GDI+ substitutes another family when the requested one is not installed,
                        ' so a candidate is kept only if its resolved family name matches.
                        ' Rejected candidates are disposed.
                        If String.Equals(candidate.FontFamily.Name, fontName, StringComparison.OrdinalIgnoreCase) Then
                            Return candidate
                        End If
                        candidate.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                    End Try
                Next
            End If

            Try
                ' Non-RTL text, and RTL text with no matching candidate, ends here.
                Return New Font("Segoe UI", pixelSize, FontStyle.Regular, GraphicsUnit.Pixel)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                Return New Font(FontFamily.GenericSansSerif, pixelSize, FontStyle.Regular, GraphicsUnit.Pixel)
            End Try
        End Function

        Private Shared Function BitmapToSKBitmap(bmp As Bitmap) As SKBitmap
            ' The bitmap is locked read-only in premultiplied ARGB format, whose in-memory byte
            ' order on little-endian machines is BGRA. That matches SKColorType.Bgra8888 with
            ' premultiplied alpha.
            Dim rect = New Rectangle(0, 0, bmp.Width, bmp.Height)
            Dim bd = bmp.LockBits(rect, ImageLockMode.[ReadOnly], PixelFormat.Format32bppPArgb)
            Try
                Dim skBmp As New SKBitmap(bmp.Width, bmp.Height, SKColorType.Bgra8888, SKAlphaType.Premul)
                ' Rows are copied one at a time because the GDI+ stride and the SKBitmap row bytes
                ' can exceed width times four. Only the pixel bytes pass through the one-row
                ' buffer.
                Dim rowBytes = bmp.Width * 4
                Dim buffer(rowBytes - 1) As Byte
                For y = 0 To bmp.Height - 1
                    Marshal.Copy(IntPtr.Add(bd.Scan0, y * bd.Stride), buffer, 0, rowBytes)
                    Dim dst = IntPtr.Add(skBmp.GetPixels(), y * skBmp.RowBytes)
                    Marshal.Copy(buffer, 0, dst, rowBytes)
                Next
                ' The caller owns and must dispose the returned SKBitmap. UnlockBits runs in
                ' Finally even if allocation or copying throws.
                Return skBmp
            Finally
                bmp.UnlockBits(bd)
            End Try
        End Function

        ' ── Caches ─────────────────────────────────────────────────────────────────

        Private Structure MeasureKey
            Implements IEquatable(Of MeasureKey)

            Friend ReadOnly Text As String
            ''' <summary>
            ''' The native typeface handle identifies the typeface. A null typeface becomes 0, so
            ''' every paint without a typeface shares entries.
            ''' </summary>
            Friend ReadOnly TypefaceHandle As Long
            ''' <summary>
            ''' Text size times 1000, rounded to an integer, so 12.5 becomes 12500 and sizes closer
            ''' than about 0.0005 map to the same key.
            ''' </summary>
            Friend ReadOnly Size1000 As Integer
            Friend Sub New(text As String, paint As SKPaint)
                Me.Text = If(text, String.Empty)
                Dim tf = If(paint Is Nothing, Nothing, paint.Typeface)
                TypefaceHandle = If(tf Is Nothing, 0L, tf.Handle.ToInt64())
                Size1000 = If(paint Is Nothing, 0, CInt(paint.TextSize * 1000F))
            End Sub
            Public Overloads Function Equals(other As MeasureKey) As Boolean Implements IEquatable(Of MeasureKey).Equals
                ' Text is compared ordinally, so strings that differ only in culture-equivalent
                ' forms get separate entries.
                Return TypefaceHandle = other.TypefaceHandle AndAlso
                       Size1000 = other.Size1000 AndAlso
                       String.Equals(Text, other.Text, StringComparison.Ordinal)
            End Function
            Public Overrides Function Equals(obj As Object) As Boolean
                Return TypeOf obj Is MeasureKey AndAlso Equals(DirectCast(obj, MeasureKey))
            End Function
            Public Overrides Function GetHashCode() As Integer
                ' Mixes the three fields in a Long, then folds the high half into the low half.
                ' Masking with &H7FFFFFFF keeps the result non-negative so the final CInt fits.
                Dim h As Long = 17
                h = (h * 31) Xor TypefaceHandle
                h = (h * 31) Xor Size1000
                If Text IsNot Nothing Then h = (h * 31) Xor Text.GetHashCode()
                Return CInt((h Xor (h >> 32)) And &H7FFFFFFF)
            End Function
        End Structure

        ''' <summary>
        ''' Holds the same three values as MeasureKey but declares no Equals or GetHashCode of its
        ''' own. Dictionary lookups therefore rely on the default structure equality, which compares
        ''' the fields.
        ''' </summary>
        Private Structure ShapeKey
            Friend ReadOnly Text As String
            Friend ReadOnly TypefaceHandle As Long
            Friend ReadOnly Size1000 As Integer
            Friend Sub New(text As String, paint As SKPaint)
                Me.Text = If(text, String.Empty)
                ' Null-conditional access leaves t as Nothing when paint is Nothing, though
                ' GetShapedRun never passes a null paint.
                Dim t As SKTypeface = paint?.Typeface
                TypefaceHandle = If(t Is Nothing, 0L, t.Handle.ToInt64())
                Dim ts As Single = If(paint Is Nothing, 0F, paint.TextSize)
                Size1000 = CInt(ts * 1000F)
            End Sub
        End Structure

        ''' <summary>
        ''' A reference type, so the cache and every caller that hits it share one instance per key.
        ''' </summary>
        Private NotInheritable Class MeasureEntry
            Friend Property Width As Single
            Friend Property Height As Single
        End Class
    End Class
End Namespace
