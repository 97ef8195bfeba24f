' Holds an immutable summary of a grid's column, row and visible-row counts together with its
' findings, and derives readiness from them. The constructor clamps counts to zero or above, drops
' null findings and snapshots the rest into an array. Later changes to the source sequence
' therefore don't affect the report. Readiness depends only on whether any finding has Error
' severity.
Imports System.Collections.ObjectModel

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIODataGridReadinessFinding
        Friend Sub New(code As String, message As String, severity As DRAVOLIODataGridFindingSeverity)
            ' Null code or message text is stored as an empty string, so readers never see
            ' Nothing.
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
            Me.Severity = severity
        End Sub

        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property Severity As DRAVOLIODataGridFindingSeverity
    End Class

    Friend NotInheritable Class DRAVOLIODataGridReadinessReport
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIODataGridReadinessFinding)

        Friend Sub New(columnCount As Integer,
                       rowCount As Integer,
                       visibleRowCount As Integer,
                       findings As IEnumerable(Of DRAVOLIODataGridReadinessFinding))

            Me.ColumnCount = Math.Max(0, columnCount)
            Me.RowCount = Math.Max(0, rowCount)
            Me.VisibleRowCount = Math.Max(0, visibleRowCount)
            ' A null findings sequence becomes empty. ToArray copies the filtered items before
            ' they are wrapped read-only.
            _findings = New ReadOnlyCollection(Of DRAVOLIODataGridReadinessFinding)(
                (If(findings, Enumerable.Empty(Of DRAVOLIODataGridReadinessFinding)())).
                Where(Function(finding) finding IsNot Nothing).
                ToArray())
        End Sub

        Friend ReadOnly Property ColumnCount As Integer
        Friend ReadOnly Property RowCount As Integer
        Friend ReadOnly Property VisibleRowCount As Integer

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIODataGridReadinessFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Only Error-severity findings block readiness; findings of any other severity
                ' leave it true.
                Return Not _findings.Any(Function(finding) finding.Severity = DRAVOLIODataGridFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property ReadyForCommercialFoundation As Boolean
            Get
                ' This also requires at least one column, so an error-free but empty grid is not
                ' counted as ready here.
                Return IsReady AndAlso ColumnCount > 0
            End Get
        End Property
    End Class
End Namespace
