' Checks a data view and the row and header heights before a DataGrid renders or edits, and
' records each problem as a coded finding in a readiness report. Evaluate returns at once with
' zero counts when the view is missing; otherwise it checks columns, both heights and the shared
' virtualization gate, and keeps collecting findings instead of stopping at the first one. The
' report filters out null findings and counts as ready only when none has Error severity, which is
' the flag the closure manifest reads.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports ZenleNor.Virtualization

Namespace ZenleNor.Components

    ''' <summary>
    ''' Classifies a DRAVOLIODataGridReadinessFinding.
    ''' </summary>
    Friend Enum DRAVOLIODataGridFindingSeverity
        ''' <summary>
        ''' Represents Info state or mode.
        ''' </summary>
        Info

        ''' <summary>
        ''' Represents Error state or mode.
        ''' </summary>
        [Error]
    End Enum

    ''' <summary>
    ''' Describes one DataGrid readiness finding.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridReadinessFinding
        ''' <summary>
        ''' Initializes a new DRAVOLIODataGridReadinessFinding instance.
        ''' </summary>
        Public Sub New(code As String,
                       message As String,
                       severity As DRAVOLIODataGridFindingSeverity)
            ' Null code or message is stored as an empty string, so readers never have to check
            ' for Nothing.
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
            Me.Severity = severity
        End Sub

        ''' <summary>
        ''' Gets the Code value.
        ''' </summary>
        Friend ReadOnly Property Code As String

        ''' <summary>
        ''' Gets the Message value.
        ''' </summary>
        Friend ReadOnly Property Message As String

        ''' <summary>
        ''' Gets the Severity value.
        ''' </summary>
        Friend ReadOnly Property Severity As DRAVOLIODataGridFindingSeverity

    End Class

    ''' <summary>
    ''' Describes the aggregate DataGrid foundation readiness.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridReadinessReport
        ''' <summary>
        ''' Initializes a new DRAVOLIODataGridReadinessReport instance.
        ''' </summary>
        Public Sub New(columnCount As Integer,
                       rowCount As Integer,
                       visibleRowCount As Integer,
                       findings As IEnumerable(Of DRAVOLIODataGridReadinessFinding))
            ' Negative counts are clamped to zero, so a report made with -3 rows reports 0.
            Me.ColumnCount = Math.Max(0, columnCount)
            Me.RowCount = Math.Max(0, rowCount)
            Me.VisibleRowCount = Math.Max(0, visibleRowCount)
            ' Null findings are removed and the rest copied into a new list, so changes to the
            ' caller's sequence after this point do not affect the report.
            Me.Findings = New ReadOnlyCollection(Of DRAVOLIODataGridReadinessFinding)(
                If(findings Is Nothing,
                   New List(Of DRAVOLIODataGridReadinessFinding),
                   findings.Where(Function(item) item IsNot Nothing).ToList()))
        End Sub

        ''' <summary>
        ''' Gets the ColumnCount value.
        ''' </summary>
        Friend ReadOnly Property ColumnCount As Integer

        ''' <summary>
        ''' Gets the RowCount value.
        ''' </summary>
        Friend ReadOnly Property RowCount As Integer

        ''' <summary>
        ''' Gets the VisibleRowCount value.
        ''' </summary>
        Friend ReadOnly Property VisibleRowCount As Integer

        ''' <summary>
        ''' Gets the Findings value.
        ''' </summary>
        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIODataGridReadinessFinding)

        ''' <summary>
        ''' Gets the ReadyForCommercialFoundation value.
        ''' </summary>
        Friend ReadOnly Property ReadyForCommercialFoundation As Boolean
            Get
                ' Info findings never block readiness, and an empty findings list counts as ready;
                ' Evaluate itself only ever adds Error findings.
                Return Not Findings.Any(Function(item) item.Severity = DRAVOLIODataGridFindingSeverity.Error)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Evaluates whether the DataView/DataGrid foundation is usable before rendering/editing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridReadinessGate
        ''' <summary>
        ''' Private so the type is only used through its shared members and constants.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each constant is the Code of one finding kind that Evaluate can produce, so callers can
        ''' compare against these constants instead of the message text.
        ''' </summary>
        Friend Const MissingDataViewCode As String = "DRAVOLIODataGrid.MissingDataView"
        Friend Const MissingColumnsCode As String = "DRAVOLIODataGrid.MissingColumns"
        Friend Const InvalidRowHeightCode As String = "DRAVOLIODataGrid.InvalidRowHeight"
        Friend Const InvalidHeaderHeightCode As String = "DRAVOLIODataGrid.InvalidHeaderHeight"
        Friend Const VirtualizationNotReadyCode As String = "DRAVOLIODataGrid.VirtualizationNotReady"
        Friend Const InvalidColumnPolicyCode As String = "DRAVOLIODataGrid.InvalidColumnPolicy"

        ''' <summary>
        ''' Evaluates the DataGrid readiness state.
        ''' </summary>
        Friend Shared Function Evaluate(view As DRAVOLIODataView,
                                        rowHeightPx As Single,
                                        headerHeightPx As Single) As DRAVOLIODataGridReadinessReport
            Dim findings As New List(Of DRAVOLIODataGridReadinessFinding)()

            If view Is Nothing Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    MissingDataViewCode,
                    "DRAVOLIODataGrid requires a DRAVOLIODataView instance.",
                    DRAVOLIODataGridFindingSeverity.Error))
                ' The early return is needed because every later check reads the view; the report
                ' then holds exactly one finding and all counts are zero.
                Return New DRAVOLIODataGridReadinessReport(0, 0, 0, findings)
            End If

            ' An empty column list skips the column checks and adds one MissingColumns finding.
            If view.Columns.Count = 0 Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    MissingColumnsCode,
                    "DRAVOLIODataGrid requires at least one column before commercial use.",
                    DRAVOLIODataGridFindingSeverity.Error))
            Else
                ' Null columns are skipped, and each column narrower than its minimum adds its own
                ' finding, so two bad columns give two findings with the same code.
                For Each column In view.Columns
                    If column Is Nothing Then Continue For

                    If column.WidthDip < column.MinWidthDip Then
                        findings.Add(New DRAVOLIODataGridReadinessFinding(
                            InvalidColumnPolicyCode,
                            "DataGrid column width must not be smaller than its minimum width.",
                            DRAVOLIODataGridFindingSeverity.Error))
                    End If
                Next
            End If

            ' The explicit NaN test is needed because a comparison with NaN is False, so NaN would
            ' otherwise pass the test against zero.
            If rowHeightPx <= 0.0F OrElse Single.IsNaN(rowHeightPx) OrElse Single.IsInfinity(rowHeightPx) Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    InvalidRowHeightCode,
                    "Row height must be a positive pixel value.",
                    DRAVOLIODataGridFindingSeverity.Error))
            End If

            If headerHeightPx <= 0.0F OrElse Single.IsNaN(headerHeightPx) OrElse Single.IsInfinity(headerHeightPx) Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    InvalidHeaderHeightCode,
                    "Header height must be a positive pixel value.",
                    DRAVOLIODataGridFindingSeverity.Error))
            End If

            ' The row height is raised to at least 1 for the virtualization check, so a row height
            ' of -5 still reaches the shared gate as 1 and only the row-height finding reports it.
            Dim virtualizationOptions As New DRAVOLIOVirtualizationOptions(
                Math.Max(0, view.VisibleRowCount),
                Math.Max(1.0F, rowHeightPx),
                3,
                DRAVOLIOVirtualizationAxis.Vertical,
                DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)

            Dim virtualizationReadiness = DRAVOLIOVirtualizationGate.Evaluate(virtualizationOptions)

            ' The shared gate's rejection becomes one finding here, whatever reason the gate had.
            If Not virtualizationReadiness.IsReady Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    VirtualizationNotReadyCode,
                    "Shared DRAVOLIOVirtualizedItemsSystem rejected the DataGrid row plan.",
                    DRAVOLIODataGridFindingSeverity.Error))
            End If

            ' The counts come straight from the view, so ColumnCount includes any null columns
            ' skipped above.
            Return New DRAVOLIODataGridReadinessReport(
                view.Columns.Count,
                view.Rows.Count,
                view.VisibleRowCount,
                findings)
        End Function

    End Class

End Namespace
