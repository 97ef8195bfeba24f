' Immutable description of one line: its index, its start offset, its text length without the
' break, and a break length of 0..2. End and next-line positions are derived from these. The
' constructor rejects negative values, and break lengths above 2, with
' ArgumentOutOfRangeException.
Option Strict On
Option Explicit On

Imports System
Imports System.Diagnostics

Namespace JalriRex.TextInput

    Friend NotInheritable Class DRAVOLIOTextLineRange

        Public ReadOnly Property LineIndex As Integer
        Public ReadOnly Property StartIndex As Integer
        Public ReadOnly Property Length As Integer
        Public ReadOnly Property LineBreakLength As Integer

        Public Sub New(ByVal lineIndex As Integer,
                           ByVal startIndex As Integer,
                           ByVal length As Integer,
                           ByVal lineBreakLength As Integer)

            If lineIndex < 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(lineIndex))
            End If

            If startIndex < 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(startIndex))
            End If

            If length < 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(length))
            End If

            If lineBreakLength < 0 OrElse lineBreakLength > 2 Then
                Throw New ArgumentOutOfRangeException(NameOf(lineBreakLength))
            End If

            Me.LineIndex = lineIndex
            Me.StartIndex = startIndex
            Me.Length = length
            Me.LineBreakLength = lineBreakLength

        End Sub

        ''' <summary>
        ''' The offset just before the break, which is the caret position at the end of the line.
        ''' </summary>
        Public ReadOnly Property EndIndexExclusive As Integer
            Get
                Return StartIndex + Length
            End Get
        End Property

        ''' <summary>
        ''' For example, start 4, length 2 and a one-character break give 7.
        ''' </summary>
        Public ReadOnly Property NextLineStartIndex As Integer
            Get
                Return StartIndex + Length + LineBreakLength
            End Get
        End Property

        Public ReadOnly Property HasLineBreak As Boolean
            Get
                Return LineBreakLength > 0
            End Get
        End Property

        Public Function ContainsTextIndex(ByVal index As Integer) As Boolean
            ' Both ends are inclusive, so the end-of-line caret belongs to the line. In scanner
            ' output every line except the last is followed by a break, so two lines never share
            ' an index.
            Return index >= StartIndex AndAlso index <= EndIndexExclusive
        End Function

        Public Function ClampIndexToLine(ByVal index As Integer) As Integer
            If index < StartIndex Then Return StartIndex
            If index > EndIndexExclusive Then Return EndIndexExclusive
            Return index
        End Function

        ''' <summary>
        ''' Tolerates a source shorter than the range: the result is truncated, or empty, instead of
        ''' throwing.
        ''' </summary>
        Public Function GetText(ByVal source As String) As String

            Dim s As String = If(source, String.Empty)
            If StartIndex >= s.Length Then Return String.Empty

            Dim count As Integer = Math.Min(Length, s.Length - StartIndex)
            If count <= 0 Then Return String.Empty

            Return s.Substring(StartIndex, count)

        End Function

        <Conditional("DEBUG")>
        Private Sub Validate()
        End Sub

    End Class

End Namespace
