Namespace ZenleNor.TextInput

''' <summary>
''' Represents one selected multiline segment on a wrapped line.
''' The SelectionStart/SelectionEndExclusive values remain global document text
''' indexes so existing caret/edit routes can keep using the single-line string
''' selection model, while LocalStart/LocalEndExclusive are derived per line for
''' shaped geometry.
''' _Foundation infrastructure for future DRAVOLIOTextInput multiline expansion._
''' </summary>
Friend NotInheritable Class DRAVOLIOTextMultilineSelectionSpan

#Region " Fields "

    Private _Line As DRAVOLIOTextWrappedLine
    Private _SelectionStart As Integer
    Private _SelectionEndExclusive As Integer

#End Region

#Region " Properties "

    Friend ReadOnly Property Line As DRAVOLIOTextWrappedLine
        Get
            Return _Line
        End Get
    End Property

    Friend ReadOnly Property SelectionStart As Integer
        Get
            Return _SelectionStart
        End Get
    End Property

    Friend ReadOnly Property SelectionEndExclusive As Integer
        Get
            Return _SelectionEndExclusive
        End Get
    End Property

    ''' <summary>
    ''' The length is measured in global indexes, so it equals the difference between the local
    ''' values only when ToLocalIndex is a plain offset.
    ''' </summary>
    Friend ReadOnly Property Length As Integer
        Get
            Return SelectionEndExclusive - SelectionStart
        End Get
    End Property

    Friend ReadOnly Property LocalStart As Integer
        Get
            Return Line.ToLocalIndex(SelectionStart)
        End Get
    End Property

    Friend ReadOnly Property LocalEndExclusive As Integer
        Get
            Return Line.ToLocalIndex(SelectionEndExclusive)
        End Get
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Both indexes are global document positions with end not below start, and an empty span is
    ''' allowed. The constructor does not check that the span lies inside the line.
    ''' </summary>
    Friend Sub New(line As DRAVOLIOTextWrappedLine, selectionStart As Integer, selectionEndExclusive As Integer)
        If line Is Nothing Then Throw New ArgumentNullException(NameOf(line))
        If selectionStart < 0 Then Throw New ArgumentOutOfRangeException(NameOf(selectionStart))
        If selectionEndExclusive < selectionStart Then Throw New ArgumentOutOfRangeException(NameOf(selectionEndExclusive))

        _Line = line
        _SelectionStart = selectionStart
        _SelectionEndExclusive = selectionEndExclusive
    End Sub

#End Region

End Class

End Namespace
