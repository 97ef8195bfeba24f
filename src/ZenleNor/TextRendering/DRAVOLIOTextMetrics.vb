' Measures text with SkiaSharp and turns raw font metrics into non-negative widths, line heights
' and baselines for layout. DRAVOLIOTextMetrics.Measure gathers font metrics, shaped width, line
' height and baseline into an immutable Facts object, with a zero width for empty text or a
' missing paint. ResolveFontMetrics and the simple width helpers fall back to the default typeface
' and a 13-unit size when the paint's typeface or size is missing or unusable. Failures are passed
' to the exception silencer and become zero values. DRAVOLIOTextWidthMeasureSession caches simple
' widths per string for one paint.
Option Strict On
Option Explicit On

Imports ZenleNor.TextRendering
Imports SkiaSharp

Namespace ZenleNor.TextRendering
''' <summary>
''' Static helpers only, since the constructor is private.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextMetrics

    Private Sub New()
    End Sub

    Friend Shared Function Measure(ByVal text As String, ByVal paint As SKPaint) As Facts
        Dim resolvedMetrics As SKFontMetrics

        ' Even without text or paint, the result keeps real line height and ascent values, so an
        ' empty line still takes vertical space.
        If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then
            resolvedMetrics = ResolveFontMetrics(paint)
            Dim emptyLineHeight As Single = ResolveLineHeight(resolvedMetrics, paint)
            Return New Facts(
                0.0F,
                emptyLineHeight,
                ResolveBaseline(resolvedMetrics),
                resolvedMetrics.Ascent,
                resolvedMetrics.Descent,
                resolvedMetrics.Leading)
        End If

        resolvedMetrics = ResolveFontMetrics(paint)
        Dim width As Single = DRAVOLIOShapedText.MeasureWidth(text, paint)
        Dim lineHeight As Single = ResolveLineHeight(resolvedMetrics, paint)
        Dim baseline As Single = ResolveBaseline(resolvedMetrics)

        Return New Facts(
            width,
            lineHeight,
            baseline,
            resolvedMetrics.Ascent,
            resolvedMetrics.Descent,
            resolvedMetrics.Leading)
    End Function

    Friend Shared Function MeasureSimpleTextWidth(ByVal text As String, ByVal paint As SKPaint) As Single
        If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then
            Return 0.0F
        End If

        Try
            ' A paint without a typeface is measured with the default typeface at the paint's own
            ' size.
            Dim typeface As SKTypeface = If(paint.Typeface, SKTypeface.Default)
            Return MeasureSimpleTextWidth(text, typeface, paint.TextSize)
        Catch ex As Exception
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(
                ex,
                Nothing,
                "MeasureSimpleTextWidth")
            Return 0.0F
        End Try
    End Function

    Friend Shared Function MeasureSimpleTextWidth(ByVal text As String, ByVal typeface As SKTypeface, ByVal textSize As Single) As Single
        If String.IsNullOrEmpty(text) Then
            Return 0.0F
        End If

        Try
            Dim resolvedTypeface As SKTypeface = If(typeface, SKTypeface.Default)
            Dim resolvedTextSize As Single = textSize
            ' NaN, infinite, zero or negative sizes become 13, the same fallback used by
            ' ResolveFontMetrics.
            If Single.IsNaN(resolvedTextSize) OrElse Single.IsInfinity(resolvedTextSize) OrElse resolvedTextSize <= 0.0F Then
                resolvedTextSize = 13.0F
            End If

            Using font As New SKFont(resolvedTypeface, resolvedTextSize, 1.0F, 0.0F)
                ' Casting Nothing to SKPaint picks the MeasureText overload that takes a paint,
                ' with no paint given; only the font sets the width.
                Return SanitizeNonNegative(font.MeasureText(text, CType(Nothing, SKPaint)))
            End Using
        Catch ex As Exception
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(
                ex,
                Nothing,
                "MeasureSimpleTextWidth")
            Return 0.0F
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing, an all-zero metrics value, when the font cannot be built, which leaves
    ''' ResolveLineHeight on its fallback steps.
    ''' </summary>
    Friend Shared Function ResolveFontMetrics(ByVal paint As SKPaint) As SKFontMetrics
        Try
            Dim typeface As SKTypeface = Nothing
            If paint IsNot Nothing Then
                typeface = paint.Typeface
            End If

            If typeface Is Nothing Then
                typeface = SKTypeface.Default
            End If

            Dim textSize As Single = If(paint Is Nothing, 13.0F, paint.TextSize)
            If Single.IsNaN(textSize) OrElse Single.IsInfinity(textSize) OrElse textSize <= 0.0F Then
                textSize = 13.0F
            End If

            Using font As New SKFont(typeface, textSize, 1.0F, 0.0F)
                Return font.Metrics
            End Using
        Catch ex As Exception
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(
                ex,
                Nothing,
                "ResolveFontMetrics")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries each source in turn and accepts the first result above 1. With Ascent -11 and Descent
    ''' 3 the height is 14. With all-zero metrics and TextSize 12 it is 15. With no paint it is 16.
    ''' </summary>
    Friend Shared Function ResolveLineHeight(ByVal metrics As SKFontMetrics, ByVal paint As SKPaint) As Single
        Dim lineHeight As Single = SanitizeNonNegative(metrics.Descent - metrics.Ascent)

        ' Only adds leading when ascent and descent alone give a height of 1 or less.
        If lineHeight <= 1.0F Then
            lineHeight = SanitizeNonNegative(metrics.Descent - metrics.Ascent + metrics.Leading)
        End If

        If lineHeight <= 1.0F AndAlso paint IsNot Nothing Then
            lineHeight = SanitizeNonNegative(paint.TextSize * 1.25F)
        End If

        If lineHeight <= 1.0F Then
            lineHeight = 16.0F
        End If

        Return lineHeight
    End Function

    Friend Shared Function ResolveBaseline(ByVal metrics As SKFontMetrics) As Single
        ' Skia reports ascent as negative above the baseline, so Ascent -11 puts the baseline 11
        ' below the line top.
        Return SanitizeNonNegative(-metrics.Ascent)
    End Function

    ''' <summary>
    ''' Finds the baseline Y that centers the ascent-to-descent span vertically in bounds. With MidY
    ''' 50, Ascent -11 and Descent 3 it returns 50 - (-8 / 2) = 54.
    ''' </summary>
    Friend Shared Function ResolveCenteredBaselineY(ByVal bounds As SKRect, ByVal paint As SKPaint) As Single
        If bounds.IsEmpty Then
            Return 0.0F
        End If

        If paint Is Nothing Then
            Return bounds.MidY
        End If

        Dim metrics As SKFontMetrics = ResolveFontMetrics(paint)
        Return bounds.MidY - (metrics.Ascent + metrics.Descent) / 2.0F
    End Function

    Private Shared Function SanitizeNonNegative(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If

        Return value
    End Function

    ''' <summary>
    ''' Allows negative values through, because ascent is normally negative.
    ''' </summary>
    Private Shared Function SanitizeFinite(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 0.0F
        End If

        Return value
    End Function

    ''' <summary>
    ''' Immutable result. Width, Height and Baseline are clamped to non-negative, while Ascent,
    ''' Descent and Leading keep their sign and are only forced finite.
    ''' </summary>
    Friend NotInheritable Class Facts

        Friend ReadOnly Property Width As Single

        Friend ReadOnly Property Height As Single

        Friend ReadOnly Property Baseline As Single

        Friend ReadOnly Property Ascent As Single

        Friend ReadOnly Property Descent As Single

        Friend ReadOnly Property Leading As Single

        Friend Sub New(ByVal width As Single, ByVal height As Single, ByVal baseline As Single, ByVal ascent As Single, ByVal descent As Single, ByVal leading As Single)
            Me.Width = DRAVOLIOTextMetrics.SanitizeNonNegative(width)
            Me.Height = DRAVOLIOTextMetrics.SanitizeNonNegative(height)
            Me.Baseline = DRAVOLIOTextMetrics.SanitizeNonNegative(baseline)
            Me.Ascent = DRAVOLIOTextMetrics.SanitizeFinite(ascent)
            Me.Descent = DRAVOLIOTextMetrics.SanitizeFinite(descent)
            Me.Leading = DRAVOLIOTextMetrics.SanitizeFinite(leading)
        End Sub

    End Class

End Class

''' <summary>
''' Remembers the width of each string for one paint, so repeated strings are measured once. Widths
''' are never recomputed, so later changes to the paint do not affect strings already cached.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextWidthMeasureSession

    Private ReadOnly _paint As SKPaint
    Private ReadOnly _cache As Dictionary(Of String, Single)

    Private Sub New(ByVal paint As SKPaint)
        _paint = paint
        ' Ordinal comparison keeps strings that differ in case or culture-equivalent forms as
        ' separate entries.
        _cache = New Dictionary(Of String, Single)(StringComparer.Ordinal)
    End Sub

    Friend Shared Function ForPaint(ByVal paint As SKPaint) As DRAVOLIOTextWidthMeasureSession
        Return New DRAVOLIOTextWidthMeasureSession(paint)
    End Function

    Friend Function Measure(ByVal text As String) As Single
        ' Null and empty text return zero without touching the cache.
        Dim key As String = If(text, String.Empty)
        If key.Length = 0 Then
            Return 0.0F
        End If

        Dim cachedWidth As Single = 0.0F
        If _cache.TryGetValue(key, cachedWidth) Then
            Return cachedWidth
        End If

        Dim measuredWidth As Single = DRAVOLIOTextMetrics.MeasureSimpleTextWidth(key, _paint)
        ' A zero width from a failed measurement is cached too, so that string is not measured
        ' again.
        _cache(key) = measuredWidth
        Return measuredWidth
    End Function

End Class

End Namespace
