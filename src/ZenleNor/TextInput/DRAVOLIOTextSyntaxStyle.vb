' Data types for syntax highlighting: a span marks a range of characters in the displayed text and
' carries the style the styled renderer applies to that range.
Imports ZenleNor.TextRendering
Imports SkiaSharp

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextSyntaxSpan

        Public ReadOnly Property Start As Integer
        Public ReadOnly Property Length As Integer
        Public ReadOnly Property Style As DRAVOLIOTextSyntaxStyle

        Public Sub New(ByVal start As Integer, ByVal length As Integer, ByVal style As DRAVOLIOTextSyntaxStyle)
            ' A negative start or length is clamped to 0 and a missing style becomes an empty one,
            ' so Style is never Nothing and End is never before Start.
            Me.Start = Math.Max(0, start)
            Me.Length = Math.Max(0, length)
            Me.Style = If(style, New DRAVOLIOTextSyntaxStyle())
        End Sub

        ''' <summary>
        ''' The end is exclusive: a span (2,3) covers indices 2, 3 and 4 and ends at 5.
        ''' </summary>
        Public ReadOnly Property [End] As Integer
            Get
                Return Start + Length
            End Get
        End Property

    End Class

    Friend NotInheritable Class DRAVOLIOTextSyntaxStyle

        ''' <summary>
        ''' Nothing leaves the paint's colour unchanged.
        ''' </summary>
        Public Property Foreground As SKColor?
        Public Property Bold As Boolean
        Public Property Italic As Boolean
        Public Property FontFamily As String

        Public Shared Function FromColor(ByVal color As SKColor) As DRAVOLIOTextSyntaxStyle
            Return New DRAVOLIOTextSyntaxStyle() With {
                .Foreground = color
            }
        End Function

        ''' <summary>
        ''' Every member is a value or a string, so the copy shares nothing mutable with the
        ''' original.
        ''' </summary>
        Public Function Clone() As DRAVOLIOTextSyntaxStyle
            Return New DRAVOLIOTextSyntaxStyle() With {
                .Foreground = Foreground,
                .Bold = Bold,
                .Italic = Italic,
                .FontFamily = FontFamily
            }
        End Function

    End Class

End Namespace
