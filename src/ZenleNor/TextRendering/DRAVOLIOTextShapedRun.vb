' Shapes a string with HarfBuzz through SkiaSharp and keeps the result as the source text plus
' parallel arrays: each glyph's x-position and its cluster index. Shape is the only way to build a
' shaped run. Null or empty text, a missing paint, missing shaping data or any exception all
' produce an Empty run with no glyphs, so callers test IsEmpty instead of catching. The arrays are
' handed out directly, so a caller that writes to them changes the run.
Imports SkiaSharp
Imports SkiaSharp.HarfBuzz

Namespace ZenleNor.TextRendering
Friend NotInheritable Class DRAVOLIOTextShapedRun
    Private ReadOnly _text As String
    Private ReadOnly _glyphXs As Single()
    Private ReadOnly _clusters As Integer()

    Friend ReadOnly Property Text() As String
        Get
            Return _text
        End Get
    End Property

    Friend ReadOnly Property GlyphXs() As Single()
        Get
            Return _glyphXs
        End Get
    End Property

    Friend ReadOnly Property Clusters() As Integer()
        Get
            Return _clusters
        End Get
    End Property

    Friend ReadOnly Property GlyphCount() As Integer
        Get
            Return If(_glyphXs Is Nothing, 0, _glyphXs.Length)
        End Get
    End Property

    Friend ReadOnly Property IsEmpty() As Boolean
        Get
            Return GlyphCount = 0
        End Get
    End Property

    Friend Shared Function Empty(ByVal text As String) As DRAVOLIOTextShapedRun
        Return New DRAVOLIOTextShapedRun(If(text, String.Empty), Array.Empty(Of Single)(), Array.Empty(Of Integer)())
    End Function

    Friend Shared Function Shape(ByVal text As String, ByVal paint As SKPaint) As DRAVOLIOTextShapedRun
        If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return Empty(text)

        Try
            ' Falls back to the default typeface when the paint has none, so shaping can still
            ' proceed.
            Dim typeface As SKTypeface = If(paint.Typeface, SKTypeface.[Default])
            ' The font uses the paint's text size with a horizontal scale of 1 and no skew.
            Using font As New SKFont(typeface, paint.TextSize, 1F, 0F)
                Using shaper As New SKShaper(typeface)
                    Dim shaping As SKShaper.Result = shaper.Shape(text, font)
                    If shaping Is Nothing Then Return Empty(text)
                    If shaping.Points Is Nothing OrElse shaping.Clusters Is Nothing Then Return Empty(text)

                    ' Only the x coordinate of each glyph position is kept; y is dropped.
                    Dim xs(shaping.Points.Length - 1) As Single
                    For i As Integer = 0 To shaping.Points.Length - 1
                        xs(i) = shaping.Points(i).X
                    Next

                    Dim clusterValues As UInteger() = shaping.Clusters
                    Dim clusters(clusterValues.Length - 1) As Integer
                    For i As Integer = 0 To clusterValues.Length - 1
                        ' Cluster values arrive as UInteger. Anything above Integer.MaxValue is
                        ' clamped to it, because CInt would overflow.
                        If clusterValues(i) > Integer.MaxValue Then
                            clusters(i) = Integer.MaxValue
                        Else
                            clusters(i) = CInt(clusterValues(i))
                        End If
                    Next

                    Return New DRAVOLIOTextShapedRun(text, xs, clusters)
                End Using
            End Using
        Catch ex As Exception
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
            Return Empty(text)
        End Try
    End Function

    ''' <summary>
    ''' Null arrays or text are replaced with empty ones, so the properties never return Nothing.
    ''' </summary>
    Private Sub New(ByVal text As String, ByVal glyphXs As Single(), ByVal clusters As Integer())
        _text = If(text, String.Empty)
        _glyphXs = If(glyphXs, Array.Empty(Of Single)())
        _clusters = If(clusters, Array.Empty(Of Integer)())
    End Sub
End Class
End Namespace
