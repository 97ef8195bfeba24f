Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace ZenleNor.Certification

    ''' <summary>
    ''' Result of the Certification -> Quality Orchestrator connection audit.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCertificationOrchestrationClosureReport
        ''' <summary>
        ''' Holds the normalized findings in a read-only wrapper built once in the constructor; the
        ''' wrapped list is not exposed, so callers cannot add or remove entries through Findings.
        ''' </summary>
        Private ReadOnly _findings As IReadOnlyList(Of String)
        ''' <summary>
        ''' Both count fields are assigned only in the constructor, so they stay non-negative for
        ''' the life of the report.
        ''' </summary>
        Private _OrchestratedGateCount As Integer
        Private _DeclaredCertificationEntryCount As Integer

        Friend Sub New(orchestratedGateCount As Integer,
                       declaredCertificationEntryCount As Integer,
                       findings As IEnumerable(Of String))
            ' Negative counts are stored as 0.
            Me._OrchestratedGateCount = Math.Max(0, orchestratedGateCount)
            Me._DeclaredCertificationEntryCount = Math.Max(0, declaredCertificationEntryCount)
            ' The findings are copied into a new list first, so later changes to the caller's
            ' collection do not reach this report.
            Me._findings = New ReadOnlyCollection(Of String)(NormalizeFindings(findings))
        End Sub

        Friend ReadOnly Property OrchestratedGateCount As Integer
            Get
                Return _OrchestratedGateCount
            End Get
        End Property

        Friend ReadOnly Property DeclaredCertificationEntryCount As Integer
            Get
                Return _DeclaredCertificationEntryCount
            End Get
        End Property

        Friend ReadOnly Property Findings As IReadOnlyList(Of String)
            Get
                Return _findings
            End Get
        End Property

        ''' <summary>
        ''' Counts only the kept findings, so blank entries passed in never make IsClosed false.
        ''' </summary>
        Friend ReadOnly Property FindingCount As Integer
            Get
                Return Findings.Count
            End Get
        End Property

        ''' <summary>
        ''' Requires at least one gate as well as no findings. A report with zero gates is never
        ''' closed, even with zero findings.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                ' For example, 3 gates with 0 findings is closed, 3 gates with 1 finding is not,
                ' and 0 gates is never closed.
                Return OrchestratedGateCount > 0 AndAlso FindingCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                ' Invariant culture keeps the numbers the same on any machine locale; for example,
                ' counts 2, 5 and 0 give "2 orchestrated gate(s), 5 declared Certification
                ' entrie(s), 0 closure finding(s)."
                Return OrchestratedGateCount.ToString(CultureInfo.InvariantCulture) & " orchestrated gate(s), " &
                       DeclaredCertificationEntryCount.ToString(CultureInfo.InvariantCulture) & " declared Certification entrie(s), " &
                       FindingCount.ToString(CultureInfo.InvariantCulture) & " closure finding(s)."
            End Get
        End Property

        ''' <summary>
        ''' A maxCount below 1 is treated as 1. For example, maxCount 0 with three findings returns
        ''' one.
        ''' </summary>
        Friend Function CreateFindingDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Dim result As New List(Of String)()
            Dim limit As Integer = Math.Max(1, maxCount)

            For Each finding As String In Findings
                result.Add(finding)
                ' The check comes after Add, so the loop stops once limit entries are taken; with
                ' no findings the result is empty whatever maxCount is.
                If result.Count >= limit Then Exit For
            Next

            ' A new list is built on each call, so results for different maxCount values are
            ' independent.
            Return New ReadOnlyCollection(Of String)(result)
        End Function

        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            ' Gives the same three counts as Summary, one per entry, always in the order gates,
            ' entries, findings.
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "Orchestrated gate count: " & OrchestratedGateCount.ToString(CultureInfo.InvariantCulture),
                "Declared Certification entry count: " & DeclaredCertificationEntryCount.ToString(CultureInfo.InvariantCulture),
                "Closure finding count: " & FindingCount.ToString(CultureInfo.InvariantCulture)
            })
        End Function

        ''' <summary>
        ''' Null and blank findings are dropped and the rest are trimmed. FindingCount counts only
        ''' the kept ones.
        ''' </summary>
        Private Shared Function NormalizeFindings(findings As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()

            ' A null sequence gives an empty list, so the report then has zero findings.
            If findings Is Nothing Then Return result

            For Each finding As String In findings
                ' A null item becomes an empty string before Trim, so it reaches the length check
                ' and is dropped instead of raising an error.
                Dim value As String = If(finding, String.Empty).Trim()
                If value.Length > 0 Then result.Add(value)
            Next

            Return result
        End Function

    End Class

End Namespace
