' Shortens a string to fit a pixel width by keeping the longest prefix that fits beside an
' ellipsis, and caches each answer. DRAVOLIOTextCore holds the search and a shared cache behind
' one lock, keyed by text, width in tenths and a paint identity. Text forwards its two calls to it
' unchanged. Widths come from DRAVOLIOShapedText, whose cache ClearCaches empties along with the
' fit cache.
Imports SkiaSharp
Imports SkiaSharp.HarfBuzz
Imports System.Collections.Generic
Imports System.Globalization
Imports JalriRex.Diagnostics
Imports JalriRex.TextRendering

Namespace JalriRex

    ''' <summary>
    ''' Canonical text service for DRAVOLIO.
    '''
    ''' Direction of the stack:
    ''' - Text      = public high-level text functions
    ''' - DRAVOLIOTextCore = internal cache/invalidation + advanced fit logic
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCore

        Private Sub New()
        End Sub

        Private Structure FitKey
            Implements IEquatable(Of FitKey)

            Public ReadOnly Value As String
            Public ReadOnly MaxWidthTenths As Integer
            Public ReadOnly PaintKey As String

            Public Sub New(value As String, maxWidth As Single, paint As SKPaint)
                Me.Value = If(value, String.Empty)
                ' CInt rounds to the nearest tenth, so 120.04 and 119.96 both key as 1200 and
                ' share whichever result was cached first. A width above about 214 million
                ' overflows CInt and throws.
                MaxWidthTenths = CInt(Math.Max(0.0F, maxWidth) * 10.0F)
                PaintKey = MakePaintKey(paint)
            End Sub

            Public Overloads Function Equals(other As FitKey) As Boolean Implements IEquatable(Of FitKey).Equals
                Return MaxWidthTenths = other.MaxWidthTenths AndAlso
                       String.Equals(Value, other.Value, StringComparison.Ordinal) AndAlso
                       String.Equals(PaintKey, other.PaintKey, StringComparison.Ordinal)
            End Function

            Public Overrides Function Equals(obj As Object) As Boolean
                If TypeOf obj Is FitKey Then
                    Return Equals(CType(obj, FitKey))
                End If
                Return False
            End Function

            ''' <summary>
            ''' Mixing in Long keeps the multiplies from overflowing, and folding in the high half
            ''' then masking the sign bit leaves a value CInt accepts. The Nothing checks cover a
            ''' default FitKey, whose fields were never set.
            ''' </summary>
            Public Overrides Function GetHashCode() As Integer
                Dim hash As Long = 17
                hash = (hash * 31L) Xor MaxWidthTenths
                If Value IsNot Nothing Then hash = (hash * 31L) Xor Value.GetHashCode()
                If PaintKey IsNot Nothing Then hash = (hash * 31L) Xor PaintKey.GetHashCode()
                Return CInt((hash Xor (hash >> 32)) And &H7FFFFFFF)
            End Function
        End Structure

        ''' <summary>
        ''' Reaching this count clears the entire cache rather than evicting single entries, so the
        ''' cache never holds more than 2048 keys.
        ''' </summary>
        Private Const FIT_CACHE_LIMIT As Integer = 2048
        Private Shared ReadOnly _gate As New Object()
        Private Shared ReadOnly _fitCache As New Dictionary(Of FitKey, String)()

        ''' <summary>
        ''' Null or empty text gives String.Empty, and a Nothing paint returns the text as is. NaN,
        ''' infinite, zero or negative widths give the ellipsis alone. All of these return before
        ''' the cache is touched.
        ''' </summary>
        Public Shared Function FitEllipsis(value As String, maxWidth As Single, paint As SKPaint) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            If paint Is Nothing Then Return value

            If Single.IsNaN(maxWidth) OrElse Single.IsInfinity(maxWidth) Then maxWidth = 0.0F
            If maxWidth <= 0.0F Then Return "…"

            Dim key As New FitKey(value, maxWidth, paint)
            Dim cached As String

            ' Lookup and store lock separately, so the measurement between them runs unlocked. Two
            ' threads missing on one key both compute it, and the later store wins.
            SyncLock _gate
                cached = Nothing
                If _fitCache.TryGetValue(key, cached) Then
                    Return cached
                End If
            End SyncLock

            Dim result As String = FitEllipsisCore(value, maxWidth, paint)

            SyncLock _gate
                If _fitCache.Count >= FIT_CACHE_LIMIT Then _fitCache.Clear()
                _fitCache(key) = result
            End SyncLock

            Return result
        End Function

        ''' <summary>
        ''' An exception from the shaped-text clear goes to DRAVOLIOExceptionSilencer.Swallow, so
        ''' callers see no failure from that step.
        ''' </summary>
        Public Shared Sub ClearCaches()
            SyncLock _gate
                _fitCache.Clear()
            End SyncLock

            Try
                DRAVOLIOShapedText.ClearCache()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ClearCaches",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\TextInput\Core\DRAVOLIOTextCore.vb", 119)
            End Try
        End Sub

        ''' <summary>
        ''' Binary search over prefix length 0..value.Length for the longest prefix whose width plus
        ''' the ellipsis width fits; it relies on longer prefixes never measuring narrower. For 8
        ''' characters where 5 fit and 6 do not: mid 4 fits (best 4, lo 5), mid 6 fails (hi 5), mid
        ''' 5 fits (best 5, lo 6). The loop then ends and the result is 5 characters plus the
        ''' ellipsis.
        ''' </summary>
        Private Shared Function FitEllipsisCore(value As String, maxWidth As Single, paint As SKPaint) As String
            If DRAVOLIOShapedText.MeasureWidth(value, paint) <= maxWidth Then Return value

            Dim ellipsisW As Single = DRAVOLIOShapedText.MeasureWidth("…", paint)
            If ellipsisW >= maxWidth Then Return "…"

            Dim lo As Integer = 0
            Dim hi As Integer = value.Length
            Dim best As Integer = 0

            While lo <= hi
                Dim mid As Integer = lo + ((hi - lo) \ 2)
                Dim w As Single = DRAVOLIOShapedText.MeasureWidth(value.Substring(0, mid), paint)

                If w + ellipsisW <= maxWidth Then
                    best = mid
                    lo = mid + 1
                Else
                    hi = mid - 1
                End If
            End While

            If best <= 0 Then Return "…"
            Return value.Substring(0, best) & "…"
        End Function

        ''' <summary>
        ''' Joins three parts with a vertical bar: the typeface's native handle (or its ToString if
        ''' reading the handle fails), TextSize to at most three decimals (12.34567 becomes 12.346),
        ''' and Color as an unsigned integer. Other paint settings are not in the key, so paints
        ''' that differ only in them share cache entries.
        ''' </summary>
        Private Shared Function MakePaintKey(paint As SKPaint) As String
            If paint Is Nothing Then Return "paint:null"

            Dim tf = paint.Typeface
            Dim tfKey As String = "tf:null"
            If tf IsNot Nothing Then
                Try
                    tfKey = "tf:" & CType(DirectCast(tf, SKObject).Handle, IntPtr).ToInt64().ToString(CultureInfo.InvariantCulture)
                Catch
                    tfKey = "tf:" & tf.ToString()
                End Try
            End If

            Dim sizeKey = paint.TextSize.ToString("0.###", CultureInfo.InvariantCulture)
            Dim colorKey = CUInt(paint.Color).ToString(CultureInfo.InvariantCulture)
            Return tfKey & "|" & sizeKey & "|" & colorKey
        End Function

    End Class

    ''' <summary>
    ''' High-level public text service.
    ''' Use this unless a low-level DRAVOLIOShapedText/DRAVOLIOSkiaTextRenderer call is truly required.
    ''' </summary>
    Friend NotInheritable Class Text
        Private Sub New()
        End Sub

        Public Shared Function FitEllipsis(value As String, maxWidth As Single, paint As SKPaint) As String
            Return DRAVOLIOTextCore.FitEllipsis(value, maxWidth, paint)
        End Function

        Public Shared Sub ClearCache()
            DRAVOLIOTextCore.ClearCaches()
        End Sub
    End Class


End Namespace
