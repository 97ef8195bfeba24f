' Describes one visual line produced by wrapping. It records the line's position among all wrapped
' lines, the logical line it came from, the range it covers in the full text, and its own text,
' bounds, baseline, direction and inline layout. All values are fixed at construction. The index
' helpers convert between positions in the full text and positions within this line, clamping to
' the line's range so the result is always a valid offset for it.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.TextInput
    ''' <summary>
    ''' Linea wrappata interna alle widget input.
    ''' Mantiene identitŕ logica, range nel testo originale e layout inline della linea.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextWrappedLine

        Private _WrappedLineIndex As Integer
        Private _LogicalLineIndex As Integer
        Private _StartIndex As Integer
        Private _Length As Integer
        Private _Text As String
        Private _Bounds As SKRect
        Private _BaselineY As Single
        Private _IsRtl As Boolean
        Private _InlineLayout As DRAVOLIOTextInlineLayout

        Friend Sub New(ByVal wrappedLineIndex As Integer,
                       ByVal logicalLineIndex As Integer,
                       ByVal startIndex As Integer,
                       ByVal length As Integer,
                       ByVal text As String,
                       ByVal bounds As SKRect,
                       ByVal baselineY As Single,
                       ByVal isRtl As Boolean,
                       ByVal inlineLayout As DRAVOLIOTextInlineLayout)

            ' Indices and length must not be negative, while text may be Nothing and is then
            ' stored as empty. Bounds, baseline and inline layout are stored as given, with no
            ' check against the text.
            If wrappedLineIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(wrappedLineIndex))
            If logicalLineIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(logicalLineIndex))
            If startIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(startIndex))
            If length < 0 Then Throw New ArgumentOutOfRangeException(NameOf(length))

            Me._WrappedLineIndex = wrappedLineIndex
            Me._LogicalLineIndex = logicalLineIndex
            Me._StartIndex = startIndex
            Me._Length = length
            Me._Text = If(text, String.Empty)
            Me._Bounds = bounds
            Me._BaselineY = baselineY
            Me._IsRtl = isRtl
            Me._InlineLayout = inlineLayout

        End Sub

        ''' <summary>Indice assoluto della linea wrappata nell'intera composizione testuale.</summary>
        Friend ReadOnly Property WrappedLineIndex As Integer
            Get
                Return Me._WrappedLineIndex
            End Get
        End Property

        ''' <summary>Indice della linea logica originale che ha generato questa linea wrappata.</summary>
        Friend ReadOnly Property LogicalLineIndex As Integer
            Get
                Return Me._LogicalLineIndex
            End Get
        End Property

        Friend ReadOnly Property StartIndex As Integer
            Get
                Return Me._StartIndex
            End Get
        End Property

        Friend ReadOnly Property Length As Integer
            Get
                Return Me._Length
            End Get
        End Property

        Friend ReadOnly Property Text As String
            Get
                Return Me._Text
            End Get
        End Property

        Friend ReadOnly Property Bounds As SKRect
            Get
                Return Me._Bounds
            End Get
        End Property

        Friend ReadOnly Property BaselineY As Single
            Get
                Return Me._BaselineY
            End Get
        End Property

        Friend ReadOnly Property IsRtl As Boolean
            Get
                Return Me._IsRtl
            End Get
        End Property

        Friend ReadOnly Property InlineLayout As DRAVOLIOTextInlineLayout
            Get
                Return Me._InlineLayout
            End Get
        End Property

        ''' <summary>
        ''' One past the last character; for start 10 and length 5 it is 15.
        ''' </summary>
        Friend ReadOnly Property EndIndexExclusive As Integer
            Get
                Return Me.StartIndex + Me.Length
            End Get
        End Property

        ''' <summary>
        ''' The end is inclusive, so a caret placed right after the last character belongs to this
        ''' line. An index on the boundary between two adjacent lines therefore matches both.
        ''' </summary>
        Friend Function ContainsTextIndex(ByVal index As Integer) As Boolean
            Return index >= Me.StartIndex AndAlso index <= Me.EndIndexExclusive
        End Function

        ''' <summary>
        ''' Example with start 10 and length 5: 8 becomes 10, 20 becomes 15, and 12 stays 12.
        ''' </summary>
        Friend Function ClampTextIndex(ByVal index As Integer) As Integer
            If index < Me.StartIndex Then Return Me.StartIndex
            If index > Me.EndIndexExclusive Then Return Me.EndIndexExclusive
            Return index
        End Function

        ''' <summary>
        ''' Clamps first, so an index outside the line maps to 0 or Length. For start 10 and length
        ''' 5, 12 gives 2 and 20 gives 5.
        ''' </summary>
        Friend Function ToLocalIndex(ByVal textIndex As Integer) As Integer
            Return Me.ClampTextIndex(textIndex) - Me.StartIndex
        End Function

        ''' <summary>
        ''' The inverse of ToLocalIndex, with the local offset clamped to 0..Length. For start 10
        ''' and length 5, -2 gives 10 and 9 gives 15.
        ''' </summary>
        Friend Function ToGlobalIndex(ByVal localIndex As Integer) As Integer
            If localIndex < 0 Then localIndex = 0
            If localIndex > Me.Length Then localIndex = Me.Length
            Return Me.StartIndex + localIndex
        End Function

    End Class
End Namespace
