' File: TextRendering/DRAVOLIOTextShapedRun.vb
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports SkiaSharp.HarfBuzz

Namespace JalriRex.TextRendering

    ''' <summary>
    ''' Internal project-owned cache model for shaped text.
    '''
    ''' This does NOT try to replace DRAVOLIOShapedText yet.
    ''' It is the foundation object so DRAVOLIOShapedText can later become the only entry
    ''' for both measurement and rendering, with offscreen/export using the same object.
    '''
    ''' Design goal:
    ''' - SKShaper owns shaping + bidi/direction detection.
    ''' - DRAVOLIOTextShapedRun owns caching-friendly immutable data.
    ''' - DRAVOLIOSkiaTextRenderer later draws it glyph-by-glyph.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextShapedRun

        ''' <summary>
        ''' The text, glyph origins and cluster offsets are never Nothing, because the constructor
        ''' swaps a null argument for an empty value.
        ''' </summary>
        Private ReadOnly _text As String
        Private ReadOnly _glyphXs As Single()
        Private ReadOnly _clusters As Integer()

        Public ReadOnly Property Text As String
            Get
                Return _text
            End Get
        End Property

        ''' <summary>
        ''' Horizontal glyph origins in run-local coordinates.
        ''' Index N = start X of glyph N.
        ''' </summary>
        Public ReadOnly Property GlyphXs As Single()
            Get
                Return _glyphXs
            End Get
        End Property

        ''' <summary>
        ''' Byte offset for each glyph's cluster (UTF-8 byte index into Text).
        ''' Stored as Integer to keep the model simple in .NET Framework projects.
        ''' </summary>
        Public ReadOnly Property Clusters As Integer()
            Get
                Return _clusters
            End Get
        End Property

        ''' <summary>
        ''' The count comes only from GlyphXs. Clusters is filled from a separate shaper array, and
        ''' its length is not compared here.
        ''' </summary>
        Public ReadOnly Property GlyphCount As Integer
            Get
                If _glyphXs Is Nothing Then Return 0
                Return _glyphXs.Length
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return GlyphCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Private, so instances only come from Shape or Empty.
        ''' </summary>
        Private Sub New(text As String, glyphXs As Single(), clusters As Integer())
            _text = If(text, String.Empty)
            _glyphXs = If(glyphXs, Array.Empty(Of Single)())
            _clusters = If(clusters, Array.Empty(Of Integer)())
        End Sub

        Public Shared Function Empty(text As String) As DRAVOLIOTextShapedRun
            Return New DRAVOLIOTextShapedRun(If(text, String.Empty), Array.Empty(Of Single)(), Array.Empty(Of Integer)())
        End Function

        ''' <summary>
        ''' Never throws. It returns an empty run for null or empty text, a null paint, a shaper
        ''' result without points or clusters, or any exception.
        ''' </summary>
        Public Shared Function Shape(text As String, paint As SKPaint) As DRAVOLIOTextShapedRun
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then
                Return Empty(text)
            End If

            Try
                ' A paint with no typeface falls back to SKTypeface.Default, so shaping still
                ' happens.
                Dim typeface = If(paint.Typeface, SKTypeface.Default)
                Using font As New SKFont(typeface, paint.TextSize)
                    Using shaper As New SKShaper(typeface)
                        Dim shaped = shaper.Shape(text, font)
                        If shaped Is Nothing OrElse shaped.Points Is Nothing OrElse shaped.Clusters Is Nothing Then
                            Return Empty(text)
                        End If

                        ' Only X is kept and Y offsets are dropped. For example, points (0,0) and
                        ' (7.5,0) give xs {0, 7.5}.
                        Dim xs As Single() = New Single(shaped.Points.Length - 1) {}
                        For i As Integer = 0 To shaped.Points.Length - 1
                            xs(i) = shaped.Points(i).X
                        Next

                        Dim uClusters As UInteger() = shaped.Clusters
                        Dim iClusters As Integer() = New Integer(uClusters.Length - 1) {}
                        For i As Integer = 0 To uClusters.Length - 1
                            ' CInt on a UInteger above Integer.MaxValue throws OverflowException,
                            ' so large offsets are pinned to Integer.MaxValue instead.
                            If uClusters(i) > Integer.MaxValue Then
                                iClusters(i) = Integer.MaxValue
                            Else
                                iClusters(i) = CInt(uClusters(i))
                            End If
                        Next

                        Return New DRAVOLIOTextShapedRun(text, xs, iClusters)
                    End Using
                End Using
            Catch
                Return Empty(text)
            End Try
        End Function

    End Class

End Namespace
