' Defines a report table as a key, a title, ordered columns and rows of string cells. Column and
' row objects normalize their input when built. The table's AddColumn and AddRow create them
' through those classes and throw if the result fails IsValid, so the stored lists hold only valid
' entries; both return the table for chaining. NormalizeText (null to empty, then trim) is the
' text rule shared across the reporting classes. NormalizeId builds on it for keys. A row's cell
' count is not checked against the column count.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace ZenleNor.Reporting

''' <summary>
''' Simple report table column metadata.
''' </summary>
Friend NotInheritable Class DRAVOLIOReportTableColumn
    Friend Sub New(key As String, headerText As String, widthDip As Double)
        Me.Key = NormalizeText(key)
        Me.HeaderText = NormalizeText(headerText)
        ' Bad widths fall back to 96 DIP instead of failing, so only an empty key or header can
        ' make a column invalid.
        Me.WidthDip = If(DRAVOLIOReportPageSettings.IsFinite(widthDip) AndAlso widthDip > 0, widthDip, 96.0)
    End Sub

    Friend ReadOnly Property Key As String
    Friend ReadOnly Property HeaderText As String
    Friend ReadOnly Property WidthDip As Double

    Friend ReadOnly Property IsValid As Boolean
        Get
            Return Key.Length > 0 AndAlso HeaderText.Length > 0 AndAlso WidthDip > 0
        End Get
    End Property

    Friend Shared Function Create(key As String,
                                  headerText As String,
                                  Optional widthDip As Double = 96.0) As DRAVOLIOReportTableColumn
        Return New DRAVOLIOReportTableColumn(key, headerText, widthDip)
    End Function

    Friend Shared Function NormalizeText(value As String) As String
        ' Only leading and trailing whitespace is removed, so "  a  b " becomes "a  b".
        Return If(value Is Nothing, String.Empty, value.Trim())
    End Function
End Class

''' <summary>
''' Simple report table row represented by string cell values.
''' </summary>
Friend NotInheritable Class DRAVOLIOReportTableRow

    Private ReadOnly _cells As IReadOnlyList(Of String)

    Friend Sub New(values As IEnumerable(Of String))
        ' Cells are copied into a new list, so later changes to the caller's array or sequence do
        ' not reach the row.
        Me._cells = New ReadOnlyCollection(Of String)(NormalizeCells(values))
    End Sub

    Friend ReadOnly Property Cells As IReadOnlyList(Of String)
        Get
            Return _cells
        End Get
    End Property

    Friend ReadOnly Property CellCount As Integer
        Get
            Return _cells.Count
        End Get
    End Property

    Friend ReadOnly Property IsValid As Boolean
        Get
            ' Blank cells still count, so Create("") gives one empty cell and is valid. Only a row
            ' with zero cells fails.
            Return _cells.Count > 0
        End Get
    End Property

    Friend Shared Function Create(ParamArray values As String()) As DRAVOLIOReportTableRow
        Return New DRAVOLIOReportTableRow(values)
    End Function

    Private Shared Function NormalizeCells(values As IEnumerable(Of String)) As List(Of String)
        Dim result As New List(Of String)()
        ' A null sequence, such as Create(Nothing), gives an empty row, which is invalid.
        If values Is Nothing Then Return result

        For Each item As String In values
            result.Add(DRAVOLIOReportTableColumn.NormalizeText(item))
        Next

        Return result
    End Function
End Class

''' <summary>
''' Simple table report definition. Column count drives HTML table generation.
''' </summary>
Friend NotInheritable Class DRAVOLIOReportTable

    Private ReadOnly _columns As New List(Of DRAVOLIOReportTableColumn)()
    Private ReadOnly _rows As New List(Of DRAVOLIOReportTableRow)()

    Private Sub New(key As String, title As String)
        Me.Key = NormalizeId(key)
        Me.Title = DRAVOLIOReportTableColumn.NormalizeText(title)
        ' A blank title falls back to the normalized key, so key "Monthly Sales" with no title
        ' gives the title "monthly-sales".
        If Me.Title.Length = 0 Then Me.Title = Me.Key
    End Sub

    Friend ReadOnly Property Key As String
    Friend ReadOnly Property Title As String

    Friend ReadOnly Property Columns As IReadOnlyList(Of DRAVOLIOReportTableColumn)
        Get
            ' Returns a copy, so callers cannot add columns except through AddColumn.
            Return New ReadOnlyCollection(Of DRAVOLIOReportTableColumn)(_columns.ToList())
        End Get
    End Property

    Friend ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIOReportTableRow)
        Get
            Return New ReadOnlyCollection(Of DRAVOLIOReportTableRow)(_rows.ToList())
        End Get
    End Property

    Friend ReadOnly Property ColumnCount As Integer
        Get
            Return _columns.Count
        End Get
    End Property

    Friend ReadOnly Property RowCount As Integer
        Get
            Return _rows.Count
        End Get
    End Property

    Friend ReadOnly Property IsValid As Boolean
        Get
            ' A freshly created table has no columns or rows, so it stays invalid until at least
            ' one of each is added.
            Return Key.Length > 0 AndAlso
                   Title.Length > 0 AndAlso
                   _columns.Count > 0 AndAlso
                   _rows.Count > 0 AndAlso
                   _columns.All(Function(column) column IsNot Nothing AndAlso column.IsValid) AndAlso
                   _rows.All(Function(row) row IsNot Nothing AndAlso row.IsValid)
        End Get
    End Property

    Friend Function AddColumn(key As String,
                              headerText As String,
                              Optional widthDip As Double = 96.0) As DRAVOLIOReportTable
        Dim column As DRAVOLIOReportTableColumn = DRAVOLIOReportTableColumn.Create(key, headerText, widthDip)
        ' The exception names the key parameter even when the blank header text is the cause.
        ' Width cannot cause it, because invalid widths are already defaulted.
        If Not column.IsValid Then
            Throw New ArgumentException("A report table column requires a key, header text, and positive width.", NameOf(key))
        End If

        _columns.Add(column)
        Return Me
    End Function

    Friend Function AddRow(ParamArray values As String()) As DRAVOLIOReportTable
        Dim row As DRAVOLIOReportTableRow = DRAVOLIOReportTableRow.Create(values)
        ' Throws only when no values are passed; blank cell values are accepted.
        If Not row.IsValid Then
            Throw New ArgumentException("A report table row requires at least one cell.", NameOf(values))
        End If

        _rows.Add(row)
        Return Me
    End Function

    Friend Shared Function Create(key As String,
                                  title As String) As DRAVOLIOReportTable
        Return New DRAVOLIOReportTable(key, title)
    End Function

    Friend Shared Function NormalizeId(value As String) As String
        Dim normalized As String = DRAVOLIOReportTableColumn.NormalizeText(value)
        If normalized.Length = 0 Then Return String.Empty
        ' Only the space character is replaced, each one separately. " Sales Report " becomes
        ' "sales-report", "a  b" becomes "a--b", and tabs inside the text are kept.
        Return normalized.Replace(" "c, "-"c).ToLowerInvariant()
    End Function
End Class

End Namespace
