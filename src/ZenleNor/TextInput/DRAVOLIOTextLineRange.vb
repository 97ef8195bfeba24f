' Describes where one line sits in a text string with four stored numbers: its line number, start
' offset, content length and the length of the break that follows it. End and next-line offsets
' are computed from these on each read, and the constructor rejects negative values and break
' lengths above 2. The range holds no text; GetText reads from whatever string the caller passes,
' so that string must be the one that was scanned to produce the range.
Imports System.Diagnostics

Namespace ZenleNor.TextInput

''' <summary>
''' Immutable text range for one line in an DRAVOLIOTextMultilineDocument.
''' Offsets are indexes into the normalized document text used by multiline
''' caret, selection, wrapping and renderer code.
''' 
''' * Invariants
''' * - StartIndex >= 0
''' * - Length >= 0
''' * - LineBreakLength is 0..2
''' * - EndIndexExclusive = StartIndex + Length
''' * - NextLineStartIndex = EndIndexExclusive + LineBreakLength
''' </summary>
Friend NotInheritable Class DRAVOLIOTextLineRange

#Region " Fields "

    Private _LineIndex As Integer
    Private _StartIndex As Integer
    Private _Length As Integer
    ''' <summary>
    ''' Break characters are kept out of Length: for ab followed by CRLF and cd, the first range has
    ''' StartIndex 0, Length 2 and LineBreakLength 2, so NextLineStartIndex is 4.
    ''' </summary>
    Private _LineBreakLength As Integer

#End Region

#Region " Properties "

    Friend ReadOnly Property LineIndex As Integer
        Get
            Return _LineIndex
        End Get
    End Property

    Friend ReadOnly Property StartIndex As Integer
        Get
            Return _StartIndex
        End Get
    End Property

    Friend ReadOnly Property Length As Integer
        Get
            Return _Length
        End Get
    End Property

    Friend ReadOnly Property LineBreakLength As Integer
        Get
            Return _LineBreakLength
        End Get
    End Property

    Friend ReadOnly Property EndIndexExclusive As Integer
        Get
            Return StartIndex + Length
        End Get
    End Property

    Friend ReadOnly Property NextLineStartIndex As Integer
        Get
            Return StartIndex + Length + LineBreakLength
        End Get
    End Property

    ''' <summary>
    ''' The scanner gives a break length of 0 only to the last range it appends, so this is False
    ''' for the final line of a scan.
    ''' </summary>
    Friend ReadOnly Property HasLineBreak As Boolean
        Get
            Return LineBreakLength > 0
        End Get
    End Property

#End Region

#Region " Constructors "

    Friend Sub New(lineIndex As Integer, startIndex As Integer, length As Integer, lineBreakLength As Integer)

        If lineIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(lineIndex))
        If startIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(startIndex))
        If length < 0 Then Throw New ArgumentOutOfRangeException(NameOf(length))
        If lineBreakLength < 0 OrElse lineBreakLength > 2 Then Throw New ArgumentOutOfRangeException(NameOf(lineBreakLength))

        _LineIndex = lineIndex
        _StartIndex = startIndex
        _Length = length
        _LineBreakLength = lineBreakLength

    End Sub

#End Region

#Region " Public Methods "

    Friend Function ContainsTextIndex(index As Integer) As Boolean
        ' Caret may legally sit at EndIndexExclusive.
        Return index >= StartIndex AndAlso index <= EndIndexExclusive
    End Function

    ''' <summary>
    ''' Keeps the result within the line's content plus its end position: with StartIndex 4 and
    ''' Length 2, index 9 becomes 6 and index 1 becomes 4.
    ''' </summary>
    Friend Function ClampIndexToLine(index As Integer) As Integer
        If index < StartIndex Then Return StartIndex
        If index > EndIndexExclusive Then Return EndIndexExclusive
        Return index
    End Function

    Friend Function GetText(source As String) As String

        Dim value = If(source, String.Empty)

        If StartIndex >= value.Length Then
            Return String.Empty
        End If

        ' Trims the read to what the string holds: StartIndex 4 and Length 5 over a 7-character
        ' string return the 3 characters from index 4.
        Dim available = Math.Min(Length, value.Length - StartIndex)
        If available <= 0 Then
            Return String.Empty
        End If

        Return value.Substring(StartIndex, available)

    End Function

#End Region

#Region " Functions "

    <Conditional("DEBUG")>
    Private Sub Validate()
        Debug.Assert(StartIndex >= 0)
        Debug.Assert(Length >= 0)
        Debug.Assert(LineBreakLength >= 0 AndAlso LineBreakLength <= 2)
        Debug.Assert(EndIndexExclusive = StartIndex + Length)
        Debug.Assert(NextLineStartIndex = EndIndexExclusive + LineBreakLength)
    End Sub

#End Region

End Class

End Namespace
