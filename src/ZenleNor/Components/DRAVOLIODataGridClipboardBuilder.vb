' Turns a range of a data view's visible rows and columns into delimited text for the clipboard. A
' profile chooses four things: tab or comma delimiter, formatted display text or raw values,
' whether a header line is emitted, and whether hidden columns are skipped. BuildVisibleRange
' first puts the row range in order and clamps it, then picks columns through ResolveColumns. It
' then builds each line through FormatLine and EscapeCell and joins the lines with
' Environment.NewLine. A null view, a view with no visible rows, an empty row range or an empty
' column selection each yield an empty string.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text

Namespace ZenleNor.Components
''' <summary>
''' Immutable set of clipboard options; the constructor is private, so the four shared presets below
''' are the only instances that can exist.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridClipboardProfile

    Private ReadOnly _delimiter As DRAVOLIODataGridClipboardDelimiter
    Private ReadOnly _valueMode As DRAVOLIODataGridClipboardValueMode
    Private ReadOnly _includeHeaders As Boolean
    Private ReadOnly _visibleColumnsOnly As Boolean

    ''' <summary>
    ''' Used by BuildVisibleRange when no profile is passed: tab-separated display text without a
    ''' header line; all four presets set visibleColumnsOnly to True.
    ''' </summary>
    Private Shared _FormattedTsv As New DRAVOLIODataGridClipboardProfile(
        DRAVOLIODataGridClipboardDelimiter.Tab,
        DRAVOLIODataGridClipboardValueMode.Formatted,
        False,
        True)

    Private Shared _FormattedTsvWithHeaders As New DRAVOLIODataGridClipboardProfile(
        DRAVOLIODataGridClipboardDelimiter.Tab,
        DRAVOLIODataGridClipboardValueMode.Formatted,
        True,
        True)

    Private Shared _RawTsvWithHeaders As New DRAVOLIODataGridClipboardProfile(
        DRAVOLIODataGridClipboardDelimiter.Tab,
        DRAVOLIODataGridClipboardValueMode.Raw,
        True,
        True)

    Private Shared _FormattedCsvWithHeaders As New DRAVOLIODataGridClipboardProfile(
        DRAVOLIODataGridClipboardDelimiter.Comma,
        DRAVOLIODataGridClipboardValueMode.Formatted,
        True,
        True)

    Friend Shared ReadOnly Property FormattedTsv As DRAVOLIODataGridClipboardProfile
        Get
            Return _FormattedTsv
        End Get
    End Property

    Friend Shared ReadOnly Property FormattedTsvWithHeaders As DRAVOLIODataGridClipboardProfile
        Get
            Return _FormattedTsvWithHeaders
        End Get
    End Property

    Friend Shared ReadOnly Property RawTsvWithHeaders As DRAVOLIODataGridClipboardProfile
        Get
            Return _RawTsvWithHeaders
        End Get
    End Property

    Friend Shared ReadOnly Property FormattedCsvWithHeaders As DRAVOLIODataGridClipboardProfile
        Get
            Return _FormattedCsvWithHeaders
        End Get
    End Property

    Private Sub New(
        ByVal delimiter As DRAVOLIODataGridClipboardDelimiter,
        ByVal valueMode As DRAVOLIODataGridClipboardValueMode,
        ByVal includeHeaders As Boolean,
        ByVal visibleColumnsOnly As Boolean)

        _delimiter = delimiter
        _valueMode = valueMode
        _includeHeaders = includeHeaders
        _visibleColumnsOnly = visibleColumnsOnly
    End Sub

    Friend ReadOnly Property Delimiter As DRAVOLIODataGridClipboardDelimiter
        Get
            Return Me._delimiter
        End Get
    End Property

    Friend ReadOnly Property ValueMode As DRAVOLIODataGridClipboardValueMode
        Get
            Return Me._valueMode
        End Get
    End Property

    Friend ReadOnly Property IncludeHeaders As Boolean
        Get
            Return Me._includeHeaders
        End Get
    End Property

    Friend ReadOnly Property VisibleColumnsOnly As Boolean
        Get
            Return Me._visibleColumnsOnly
        End Get
    End Property

End Class

Friend NotInheritable Class DRAVOLIODataGridClipboardBuilder

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Row and column bounds may arrive in either order, as from a drag upward or leftward; both
    ''' pairs are ordered and clamped before use, and bad input yields empty text instead of an
    ''' exception.
    ''' </summary>
    Friend Shared Function BuildVisibleRange(
        ByVal view As DRAVOLIODataView,
        ByVal rowStart As Integer,
        ByVal rowEnd As Integer,
        ByVal columnStart As Integer,
        ByVal columnEnd As Integer,
        ByVal includeAllVisibleColumns As Boolean,
        ByVal profile As DRAVOLIODataGridClipboardProfile) As String

        If view Is Nothing Then
            Return String.Empty
        End If

        If view.VisibleRowCount <= 0 Then
            Return String.Empty
        End If

        Dim resolvedProfile = If(profile, DRAVOLIODataGridClipboardProfile.FormattedTsv)
        ' Example: rowStart 7 and rowEnd 2 with 5 visible rows give rowFrom 2 and rowTo 4; the end
        ' is clamped to the last visible row, and a negative start is raised to 0.
        Dim rowFrom As Integer = Math.Max(0, Math.Min(rowStart, rowEnd))
        Dim rowTo As Integer = Math.Min(view.VisibleRowCount - 1, Math.Max(rowStart, rowEnd))
        ' Both bounds below zero, such as -3 and -1, leave rowTo at -1, below rowFrom 0, so
        ' nothing is copied.
        If rowTo < rowFrom Then
            Return String.Empty
        End If

        Dim columns = ResolveColumns(
            view,
            columnStart,
            columnEnd,
            includeAllVisibleColumns,
            resolvedProfile.VisibleColumnsOnly)

        If columns.Count = 0 Then
            Return String.Empty
        End If

        Dim lines As New List(Of String)()

        ' The header line uses the same column list and delimiter as the data lines, so header and
        ' cell positions line up.
        If resolvedProfile.IncludeHeaders Then
            Dim headerValues As New List(Of String)()
            For Each column In columns
                headerValues.Add(If(column.HeaderText, String.Empty))
            Next
            lines.Add(FormatLine(headerValues, resolvedProfile.Delimiter))
        End If

        For rowIndex = rowFrom To rowTo
            Dim row = view.GetVisibleRow(rowIndex)
            ' A null row is skipped rather than emitted as an empty line, so the output can have
            ' fewer lines than the range.
            If row Is Nothing Then
                Continue For
            End If

            Dim cells As New List(Of String)()
            For Each column In columns
                cells.Add(ResolveCellText(row, column, resolvedProfile.ValueMode))
            Next

            lines.Add(FormatLine(cells, resolvedProfile.Delimiter))
        Next

        ' No newline follows the last line.
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' Scans columns in view order, so the result keeps the grid's column order whatever the order
    ''' of columnStart and columnEnd.
    ''' </summary>
    Private Shared Function ResolveColumns(
        ByVal view As DRAVOLIODataView,
        ByVal columnStart As Integer,
        ByVal columnEnd As Integer,
        ByVal includeAllVisibleColumns As Boolean,
        ByVal visibleColumnsOnly As Boolean) As List(Of DRAVOLIODataGridColumn)

        Dim result As New List(Of DRAVOLIODataGridColumn)()
        If view Is Nothing OrElse view.Columns.Count = 0 Then
            Return result
        End If

        Dim columnFrom As Integer = Math.Max(0, Math.Min(columnStart, columnEnd))
        Dim columnTo As Integer = Math.Min(view.Columns.Count - 1, Math.Max(columnStart, columnEnd))

        For columnIndex = 0 To view.Columns.Count - 1
            Dim column = view.Columns(columnIndex)
            If column Is Nothing Then
                Continue For
            End If

            ' The range is measured in indexes over all columns, hidden ones included, and hidden
            ' columns inside it are then dropped; for example, range 1..3 with column 2 hidden
            ' yields columns 1 and 3.
            If visibleColumnsOnly AndAlso Not column.IsVisible Then
                Continue For
            End If

            ' includeAllVisibleColumns ignores the range and takes every column that passed the
            ' checks above.
            If includeAllVisibleColumns OrElse (columnIndex >= columnFrom AndAlso columnIndex <= columnTo) Then
                result.Add(column)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Raw mode reads the underlying value by column key and formats it here; any other mode uses
    ''' the row's display text for the column.
    ''' </summary>
    Private Shared Function ResolveCellText(
        ByVal row As DRAVOLIODataGridRow,
        ByVal column As DRAVOLIODataGridColumn,
        ByVal valueMode As DRAVOLIODataGridClipboardValueMode) As String

        If row Is Nothing OrElse column Is Nothing Then
            Return String.Empty
        End If

        If valueMode = DRAVOLIODataGridClipboardValueMode.Raw Then
            Return FormatRawValue(row.GetValue(column.Key))
        End If

        Return row.GetText(column)
    End Function

    ''' <summary>
    ''' Formats with the default format in the current culture: IFormattable values such as numbers
    ''' and dates use ToString(Nothing, culture), and other values go through Convert.ToString.
    ''' </summary>
    Private Shared Function FormatRawValue(ByVal value As Object) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Dim formattable = TryCast(value, IFormattable)
        If formattable IsNot Nothing Then
            Return formattable.ToString(Nothing, CultureInfo.CurrentCulture)
        End If

        Return Convert.ToString(value, CultureInfo.CurrentCulture)
    End Function

    Private Shared Function FormatLine(
        ByVal values As IEnumerable(Of String),
        ByVal delimiter As DRAVOLIODataGridClipboardDelimiter) As String

        ' Any delimiter value other than Comma produces tab separators.
        Dim separator As String = If(delimiter = DRAVOLIODataGridClipboardDelimiter.Comma, ",", vbTab)
        Dim builder As New StringBuilder()
        Dim firstCell As Boolean = True

        For Each value In values
            If Not firstCell Then
                builder.Append(separator)
            End If

            builder.Append(EscapeCell(value, delimiter))
            firstCell = False
        Next

        Return builder.ToString()
    End Function

    Private Shared Function EscapeCell(
        ByVal value As String,
        ByVal delimiter As DRAVOLIODataGridClipboardDelimiter) As String

        Dim text As String = If(value, String.Empty)

        ' Comma mode uses CSV quoting: a field holding a quote, comma, CR or LF is wrapped in
        ' quotes, with inner quotes doubled; for example, a"b,c becomes "a""b,c".
        If delimiter = DRAVOLIODataGridClipboardDelimiter.Comma Then
            Dim mustQuote As Boolean =
                text.IndexOf("""", StringComparison.Ordinal) >= 0 OrElse
                text.IndexOf(",", StringComparison.Ordinal) >= 0 OrElse
                text.IndexOf(ControlChars.Cr) >= 0 OrElse
                text.IndexOf(ControlChars.Lf) >= 0

            Dim escapedText = text.Replace("""", """""")
            If mustQuote Then
                Return """" & escapedText & """"
            End If

            Return escapedText
        End If

        ' Tab mode has no quoting, so each tab, CR and LF is replaced by a space to keep one cell
        ' per column and one row per line; a tab between x and y becomes "x y".
        Return text.Replace(ControlChars.Tab, " "c).
                    Replace(ControlChars.Cr, " "c).
                    Replace(ControlChars.Lf, " "c)
    End Function

End Class
End Namespace
