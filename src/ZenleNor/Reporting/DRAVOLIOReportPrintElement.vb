' Describes one immutable, positioned drawing instruction, with position and size in DIPs relative
' to the page content area. The constructor cleans every input. Text is trimmed through
' NormalizeText, non-finite positions become 0, and non-positive or non-finite sizes become 1. The
' table key goes through the table's NormalizeId. Table-related elements also carry row and column
' indexes, which default to -1.
Namespace ZenleNor.Reporting

''' <summary>
''' One positioned drawing instruction produced by the report print plan builder.
''' Coordinates are relative to printable page content.
''' </summary>
Friend NotInheritable Class DRAVOLIOReportPrintElement
    Friend Sub New(kind As DRAVOLIOReportPrintElementKind,
                   text As String,
                   xDip As Double,
                   yDip As Double,
                   widthDip As Double,
                   heightDip As Double,
                   Optional tableKey As String = "",
                   Optional rowIndex As Integer = -1,
                   Optional columnIndex As Integer = -1)
        Me.Kind = kind
        Me.Text = DRAVOLIOReportTableColumn.NormalizeText(text)
        ' Zero and negative positions are kept. Only NaN or infinity is replaced with 0.
        Me.XDip = NormalizeNumber(xDip)
        Me.YDip = NormalizeNumber(yDip)
        ' Sizes of zero, below zero or non-finite become 1, so a width of -5 is stored as 1. This
        ' makes IsValid True for every constructed element.
        Me.WidthDip = NormalizePositive(widthDip)
        Me.HeightDip = NormalizePositive(heightDip)
        ' This is normalized the same way as DRAVOLIOReportTable.Key, so passing either the raw
        ' key or the table's Key gives the same value.
        Me.TableKey = DRAVOLIOReportTable.NormalizeId(tableKey)
        ' Indexes are stored as given, with no range check against any table.
        Me.RowIndex = rowIndex
        Me.ColumnIndex = columnIndex
    End Sub

    Friend ReadOnly Property Kind As DRAVOLIOReportPrintElementKind
    Friend ReadOnly Property Text As String
    Friend ReadOnly Property XDip As Double
    Friend ReadOnly Property YDip As Double
    Friend ReadOnly Property WidthDip As Double
    Friend ReadOnly Property HeightDip As Double
    Friend ReadOnly Property TableKey As String
    Friend ReadOnly Property RowIndex As Integer
    Friend ReadOnly Property ColumnIndex As Integer

    Friend ReadOnly Property IsTableElement As Boolean
        Get
            ' Only these three kinds count as table elements. Any other kind returns False even if
            ' it carries a TableKey.
            Return Kind = DRAVOLIOReportPrintElementKind.TableTitle OrElse
                   Kind = DRAVOLIOReportPrintElementKind.TableHeaderCell OrElse
                   Kind = DRAVOLIOReportPrintElementKind.TableCell
        End Get
    End Property

    Friend ReadOnly Property IsValid As Boolean
        Get
            Return WidthDip > 0 AndAlso HeightDip > 0
        End Get
    End Property

    Private Shared Function NormalizeNumber(value As Double) As Double
        Return If(DRAVOLIOReportPageSettings.IsFinite(value), value, 0R)
    End Function

    Private Shared Function NormalizePositive(value As Double) As Double
        Return If(DRAVOLIOReportPageSettings.IsFinite(value) AndAlso value > 0, value, 1R)
    End Function
End Class

End Namespace
