' Carries highlighter output: a span marks a half-open range of characters and the style to draw
' it with. A style holds an optional colour, bold and italic flags and a font family name. The
' constructor clamps negative start and length to zero and substitutes an empty style for Nothing,
' so Style is never Nothing.
Imports SkiaSharp

Namespace JalriRex.TextInput

    ''' <summary>One token run covering [Start, Start+Length) in a line.</summary>
    Public NotInheritable Class DRAVOLIOTextSyntaxSpan
        Public ReadOnly Property Start As Integer
        Public ReadOnly Property Length As Integer
        Public ReadOnly Property Style As DRAVOLIOTextSyntaxStyle

        Public Sub New(start As Integer, length As Integer, style As DRAVOLIOTextSyntaxStyle)
            Me.Start = Math.Max(0, start)
            Me.Length = Math.Max(0, length)
            Me.Style = If(style, New DRAVOLIOTextSyntaxStyle())
        End Sub

        ''' <summary>
        ''' Exclusive end; Start 4 and Length 3 give End 7, covering indices 4 to 6.
        ''' </summary>
        Public ReadOnly Property [End] As Integer
            Get
                Return Start + Length
            End Get
        End Property
    End Class

    Public NotInheritable Class DRAVOLIOTextSyntaxStyle
        ''' <summary>
        ''' Nothing leaves the paint's existing colour in place.
        ''' </summary>
        Public Property Foreground As SKColor?
        Public Property Bold As Boolean
        Public Property Italic As Boolean
        Public Property FontFamily As String

        Public Shared Function FromColor(color As SKColor) As DRAVOLIOTextSyntaxStyle
            Return New DRAVOLIOTextSyntaxStyle() With {.Foreground = color}
        End Function

        ''' <summary>
        ''' Returns a separate copy, so changing one style does not alter the other.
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
