' Shortens a string with a trailing ellipsis so that, when drawn with a given SkiaSharp paint, it
' fits a pixel width, and remembers each answer in one process-wide dictionary behind one lock.
' FitEllipsis cleans up odd inputs, checks the cache, computes through FitEllipsisCore outside the
' lock, then stores the result. FitEllipsisCore binary-searches for the longest prefix whose
' measured width plus the ellipsis fits, and KeepSurrogatePairWhole pulls that cut back so it does
' not split a surrogate pair. ClearCaches empties this cache and the shaped-text cache together.
' The Text class forwards both entry points.
Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.TextRendering

Namespace ZenleNor
Friend NotInheritable Class DRAVOLIOTextCore
    ''' <summary>
    ''' When the cache already holds this many entries, the next store clears all of them rather
    ''' than evicting a single entry.
    ''' </summary>
    Private Const FIT_CACHE_LIMIT As Integer = 2048
    Private Shared ReadOnly _gate As New Object
    Private Shared ReadOnly _fitCache As New Dictionary(Of FitKey, String)

    Private Sub New()
    End Sub

    Friend Shared Function FitEllipsis(ByVal value As String, ByVal maxWidth As Single, ByVal paint As SKPaint) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        If paint Is Nothing Then Return value
        ' A NaN or infinite width is treated as zero, so it falls through to the ellipsis-only
        ' result below.
        If Single.IsNaN(maxWidth) OrElse Single.IsInfinity(maxWidth) Then maxWidth = 0.0F
        If maxWidth <= 0.0F Then Return "…"

        ' The key holds the width rounded to tenths of a pixel, so 100.01 and 100.04 share one
        ' cache entry.
        Dim key As New FitKey(value, maxWidth, paint)
        SyncLock _gate
            Dim cached As String = Nothing
            If _fitCache.TryGetValue(key, cached) Then Return cached
        End SyncLock

        ' Measuring happens outside the lock, so slow shaping does not block other callers. Two
        ' threads may compute the same key at once, and the later store wins.
        Dim result As String = FitEllipsisCore(value, maxWidth, paint)

        SyncLock _gate
            If _fitCache.Count >= FIT_CACHE_LIMIT Then _fitCache.Clear()
            _fitCache(key) = result
        End SyncLock

        Return result
    End Function

    Friend Shared Sub ClearCaches()
        SyncLock _gate
            _fitCache.Clear()
        End SyncLock

        ' Failures while clearing the shaped-text cache go to the silencer, so clearing this
        ' class's cache is never undone by them.
        Try
            DRAVOLIOShapedText.ClearCache()
        Catch ex As Exception
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
        End Try
    End Sub

    Private Shared Function FitEllipsisCore(ByVal value As String, ByVal maxWidth As Single, ByVal paint As SKPaint) As String
        ' If the whole string already fits, it comes back unchanged with no ellipsis.
        If DRAVOLIOShapedText.MeasureWidth(value, paint) <= maxWidth Then Return value

        Dim ellipsisWidth As Single = DRAVOLIOShapedText.MeasureWidth("…", paint)
        ' If even the ellipsis alone is too wide, no prefix can be kept.
        If ellipsisWidth >= maxWidth Then Return "…"

        Dim lo As Integer = 0
        Dim hi As Integer = value.Length
        Dim best As Integer = 0

        ' Binary search over prefix length, relying on width growing with length. For a 10-char
        ' string, lo=0 and hi=10 give mid=5. If 5 chars plus the ellipsis fit, best=5 and the
        ' search moves to 6..10; otherwise it moves to 0..4.
        While lo <= hi
            Dim mid As Integer = lo + ((hi - lo) \ 2)
            Dim candidateWidth As Single = DRAVOLIOShapedText.MeasureWidth(value.Substring(0, mid), paint)
            If candidateWidth + ellipsisWidth <= maxWidth Then
                best = mid
                lo = mid + 1
            Else
                hi = mid - 1
            End If
        End While

        ' The search counts UTF-16 units, so it can land between the halves of a surrogate pair.
        best = KeepSurrogatePairWhole(value, best)

        ' When no character fits next to the ellipsis, only the ellipsis is returned.
        If best <= 0 Then Return "…"
        Return value.Substring(0, best) & "…"
    End Function

    ''' <summary>
    ''' A cut at length that would end between the two halves of a surrogate pair (an emoji) moves
    ''' back by one, so the kept prefix never ends in half a character.
    ''' </summary>
    Friend Shared Function KeepSurrogatePairWhole(ByVal value As String, ByVal length As Integer) As Integer
        If length > 0 AndAlso length < value.Length AndAlso Char.IsHighSurrogate(value(length - 1)) AndAlso Char.IsLowSurrogate(value(length)) Then Return length - 1
        Return length
    End Function

    Private Shared Function MakePaintKey(ByVal paint As SKPaint) As String
        If paint Is Nothing Then Return "paint:null"

        Dim tf As SKTypeface = paint.Typeface
        Dim tfKey As String = "tf:null"
        If tf IsNot Nothing Then
            Try
                tfKey = "tf:" & tf.Handle.ToInt64().ToString(CultureInfo.InvariantCulture)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                tfKey = "tf:" & tf.ToString()
            End Try
        End If

        ' The fingerprint is the typeface handle, the size to three decimals and the color as an
        ' unsigned integer. Reading the handle falls back to ToString if it throws.
        Return tfKey & "|" & paint.TextSize.ToString("0.###", CultureInfo.InvariantCulture) & "|" & CUInt(paint.Color).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Value-equality cache key: text compared ordinally, width in tenths, and the paint
    ''' fingerprint string.
    ''' </summary>
    Private Structure FitKey
        Implements IEquatable(Of FitKey)

        Friend ReadOnly Value As String
        Friend ReadOnly MaxWidthTenths As Integer
        Friend ReadOnly PaintKey As String

        Friend Sub New(ByVal value As String, ByVal maxWidth As Single, ByVal paint As SKPaint)
            Me.Value = If(value, String.Empty)
            ' Negative widths clamp to 0 before scaling, so 12.34 becomes 123.
            Me.MaxWidthTenths = CInt(Math.Max(0.0F, maxWidth) * 10.0F)
            Me.PaintKey = DRAVOLIOTextCore.MakePaintKey(paint)
        End Sub

        Public Overloads Function Equals(ByVal other As FitKey) As Boolean Implements IEquatable(Of FitKey).Equals
            Return Me.MaxWidthTenths = other.MaxWidthTenths AndAlso String.Equals(Me.Value, other.Value, StringComparison.Ordinal) AndAlso String.Equals(Me.PaintKey, other.PaintKey, StringComparison.Ordinal)
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is FitKey AndAlso Equals(CType(obj, FitKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Hashing is done in a Long. The high and low 32 bits are then folded together, and
            ' the sign bit is masked off so the hash is non-negative.
            Dim h As Long = 17
            h = (h * 31) Xor Me.MaxWidthTenths
            If Me.Value IsNot Nothing Then h = (h * 31) Xor Me.Value.GetHashCode()
            If Me.PaintKey IsNot Nothing Then h = (h * 31) Xor Me.PaintKey.GetHashCode()
            Return CInt((h Xor (h >> 32)) And &H7FFFFFFF)
        End Function
    End Structure
End Class

''' <summary>
''' Thin facade that forwards to DRAVOLIOTextCore.
''' </summary>
Friend NotInheritable Class Text
    Private Sub New()
    End Sub

    Friend Shared Function FitEllipsis(ByVal value As String, ByVal maxWidth As Single, ByVal paint As SKPaint) As String
        Return DRAVOLIOTextCore.FitEllipsis(value, maxWidth, paint)
    End Function

    Friend Shared Sub ClearCache()
        DRAVOLIOTextCore.ClearCaches()
    End Sub
End Class
End Namespace
