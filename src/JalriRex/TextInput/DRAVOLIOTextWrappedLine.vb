' Immutable record for one visual line produced by DRAVOLIOTextParagraphLayout. It holds the
' line's place in wrap order and its source logical line, its global text range, screen bounds,
' baseline and inline layout. The index helpers convert between global buffer indices and offsets
' local to this line, clamping into the line's range instead of failing.
Imports SkiaSharp

Namespace JalriRex.TextInput

    ''' <summary>
    ''' Immutable wrapped visual line record used by paragraph-level layout.
    ''' Each visual line maps to a [start,end) range inside the global text buffer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextWrappedLine

        Public ReadOnly Property WrappedLineIndex As Integer
        Public ReadOnly Property LogicalLineIndex As Integer
        Public ReadOnly Property StartIndex As Integer
        Public ReadOnly Property Length As Integer
        Public ReadOnly Property Text As String
        Public ReadOnly Property Bounds As SKRect
        Public ReadOnly Property BaselineY As Single
        Public ReadOnly Property IsRtl As Boolean
        Public ReadOnly Property InlineLayout As DRAVOLIOTextInlineLayout

        Public Sub New(wrappedLineIndex As Integer,
                       logicalLineIndex As Integer,
                       startIndex As Integer,
                       length As Integer,
                       text As String,
                       bounds As SKRect,
                       baselineY As Single,
                       isRtl As Boolean,
                       inlineLayout As DRAVOLIOTextInlineLayout)
            ' Indices and length must be non-negative; the other fields are stored unchecked, and
            ' Nothing text becomes empty.
            If wrappedLineIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(wrappedLineIndex))
            If logicalLineIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(logicalLineIndex))
            If startIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(startIndex))
            If length < 0 Then Throw New ArgumentOutOfRangeException(NameOf(length))

            Me.WrappedLineIndex = wrappedLineIndex
            Me.LogicalLineIndex = logicalLineIndex
            Me.StartIndex = startIndex
            Me.Length = length
            Me.Text = If(text, String.Empty)
            Me.Bounds = bounds
            Me.BaselineY = baselineY
            Me.IsRtl = isRtl
            Me.InlineLayout = inlineLayout
        End Sub

        Public ReadOnly Property EndIndexExclusive As Integer
            Get
                Return StartIndex + Length
            End Get
        End Property

        ''' <summary>
        ''' The end is inclusive, so the position just after the last character counts as inside
        ''' this line and the caret can sit at a line end.
        ''' </summary>
        Public Function ContainsTextIndex(index As Integer) As Boolean
            Return index >= StartIndex AndAlso index <= EndIndexExclusive
        End Function

        Public Function ClampTextIndex(index As Integer) As Integer
            If index < StartIndex Then Return StartIndex
            If index > EndIndexExclusive Then Return EndIndexExclusive
            Return index
        End Function

        ''' <summary>
        ''' Example: with StartIndex 10 and Length 5, index 3 gives 0 and index 17 gives 5, because
        ''' the index is first clamped into [10, 15].
        ''' </summary>
        Public Function ToLocalIndex(textIndex As Integer) As Integer
            Return ClampTextIndex(textIndex) - StartIndex
        End Function

        ''' <summary>
        ''' Clamps into [0, Length] before adding the start, so offsets from the inline layout
        ''' cannot land outside this line.
        ''' </summary>
        Public Function ToGlobalIndex(localIndex As Integer) As Integer
            If localIndex < 0 Then localIndex = 0
            If localIndex > Length Then localIndex = Length
            Return StartIndex + localIndex
        End Function

    End Class

End Namespace
