' Holds an immutable snapshot of one orchestrator run: a trimmed run id, a creation time marked as
' UTC and a read-only list of the non-null gate results. Every count, the Status and the Summary
' are recomputed on each read by looping over that list, so nothing is cached. Status is derived
' from the counts with a fixed order: blocked first, then monitored, then empty, then certified.
' CreateProblemDetails and FindByCertificationSystemKey are read-only queries over the same list.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace ZenleNor.Certification

    ''' <summary>
    ''' Quality Orchestrator produces the observation-layer quality report.
    ''' This object does not harvest evidence and does not store historical
    ''' quality states.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityReport
        Private ReadOnly _gateResults As IReadOnlyList(Of DRAVOLIOQualityGateResult)
        Private _RunId As String
        Private _CreatedUtc As Date

        Friend Sub New(runId As String,
                       createdUtc As Date,
                       gateResults As IEnumerable(Of DRAVOLIOQualityGateResult))

            Me._RunId = Normalize(runId)
            ' SpecifyKind only relabels the kind and keeps the clock value as given. A local time
            ' passed in is therefore marked UTC without being converted.
            Me._CreatedUtc = Date.SpecifyKind(createdUtc, DateTimeKind.Utc)
            ' Copying into a new list means later changes to the caller's sequence do not affect
            ' the report. Nulls are removed here, so the null checks in the loops below never
            ' fire.
            Me._gateResults = New ReadOnlyCollection(Of DRAVOLIOQualityGateResult)(NormalizeGateResults(gateResults))
        End Sub

        Friend ReadOnly Property RunId As String
            Get
                Return _RunId
            End Get
        End Property

        Friend ReadOnly Property CreatedUtc As Date
            Get
                Return _CreatedUtc
            End Get
        End Property

        Friend ReadOnly Property GateResults As IReadOnlyList(Of DRAVOLIOQualityGateResult)
            Get
                Return _gateResults
            End Get
        End Property

        Friend ReadOnly Property GateCount As Integer
            Get
                Return GateResults.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts strictly Passed. A gate that is PassedWithWarnings is counted under
        ''' MonitoredGateCount instead.
        ''' </summary>
        Friend ReadOnly Property PassedGateCount As Integer
            Get
                Dim result As Integer = 0

                For Each gateResult As DRAVOLIOQualityGateResult In GateResults
                    If gateResult Is Nothing Then Continue For
                    If gateResult.Status = DRAVOLIOQualityGateStatus.Passed Then
                        result += 1
                    End If
                Next

                Return result
            End Get
        End Property

        ''' <summary>
        ''' Both PassedWithWarnings and Skipped count as monitored. Any monitored gate, when none
        ''' block, moves Status to CertifiedWithMonitoring.
        ''' </summary>
        Friend ReadOnly Property MonitoredGateCount As Integer
            Get
                Dim result As Integer = 0

                For Each gateResult As DRAVOLIOQualityGateResult In GateResults
                    If gateResult Is Nothing Then Continue For

                    If gateResult.Status = DRAVOLIOQualityGateStatus.PassedWithWarnings OrElse
                       gateResult.Status = DRAVOLIOQualityGateStatus.Skipped Then

                        result += 1
                    End If
                Next

                Return result
            End Get
        End Property

        ''' <summary>
        ''' A gate counts once if it is flagged IsBlocking, has Failed status, or both.
        ''' </summary>
        Friend ReadOnly Property BlockingGateCount As Integer
            Get
                Dim result As Integer = 0

                For Each gateResult As DRAVOLIOQualityGateResult In GateResults
                    If gateResult Is Nothing OrElse gateResult.IsBlocking OrElse gateResult.Status = DRAVOLIOQualityGateStatus.Failed Then
                        result += 1
                    End If
                Next

                Return result
            End Get
        End Property

        ''' <summary>
        ''' Sums each gate's own ErrorCount. The same pattern is used for warnings below.
        ''' </summary>
        Friend ReadOnly Property TotalErrorCount As Integer
            Get
                Dim result As Integer = 0

                For Each gateResult As DRAVOLIOQualityGateResult In GateResults
                    If gateResult Is Nothing Then Continue For
                    result += gateResult.ErrorCount
                Next

                Return result
            End Get
        End Property

        Friend ReadOnly Property TotalWarningCount As Integer
            Get
                Dim result As Integer = 0

                For Each gateResult As DRAVOLIOQualityGateResult In GateResults
                    If gateResult Is Nothing Then Continue For
                    result += gateResult.WarningCount
                Next

                Return result
            End Get
        End Property

        Friend ReadOnly Property HasBlockingGates As Boolean
            Get
                Return BlockingGateCount > 0
            End Get
        End Property

        ''' <summary>
        ''' The checks run in order, so blocking wins over everything else. For example, three gates
        ''' with one Skipped and one Failed give Blocked, since BlockingGateCount is 1. Zero gates
        ''' give IncompleteGovernance, because both earlier counts are 0 then. Gates that are all
        ''' Passed and non-blocking give Certified.
        ''' </summary>
        Friend ReadOnly Property Status As ZenleNorCertificationStatus
            Get
                If HasBlockingGates Then
                    Return ZenleNorCertificationStatus.Blocked
                ElseIf MonitoredGateCount > 0 Then
                    Return ZenleNorCertificationStatus.CertifiedWithMonitoring
                ElseIf GateCount = 0 Then
                    Return ZenleNorCertificationStatus.IncompleteGovernance
                Else
                    Return ZenleNorCertificationStatus.Certified
                End If
            End Get
        End Property

        ''' <summary>
        ''' Each figure is formatted with the invariant culture so the text does not change with the
        ''' machine's locale. For example: "Quality Orchestrator ran 4 gate(s): 2 passed, 1
        ''' monitored, 1 blocking."
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                If GateCount = 0 Then
                    Return "Quality Orchestrator produced no gate results."
                End If

                Return "Quality Orchestrator ran " &
                       GateCount.ToString(CultureInfo.InvariantCulture) & " gate(s): " &
                       PassedGateCount.ToString(CultureInfo.InvariantCulture) & " passed, " &
                       MonitoredGateCount.ToString(CultureInfo.InvariantCulture) & " monitored, " &
                       BlockingGateCount.ToString(CultureInfo.InvariantCulture) & " blocking."
            End Get
        End Property

        ''' <summary>
        ''' Only the query key is trimmed; each gate's CertificationSystemKey is compared as stored,
        ''' ignoring case. A blank query returns an empty list at once.
        ''' </summary>
        Friend Function FindByCertificationSystemKey(systemKey As String) As IReadOnlyList(Of DRAVOLIOQualityGateResult)
            Dim normalizedKey As String = Normalize(systemKey)
            Dim result As New List(Of DRAVOLIOQualityGateResult)()

            If normalizedKey.Length = 0 Then Return result

            For Each gateResult As DRAVOLIOQualityGateResult In GateResults
                If gateResult Is Nothing Then Continue For
                If String.Equals(gateResult.CertificationSystemKey, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                    result.Add(gateResult)
                End If
            Next

            Return New ReadOnlyCollection(Of DRAVOLIOQualityGateResult)(result)
        End Function

        ''' <summary>
        ''' Lists only gates whose HasProblem is true. Each one gives a "DisplayName: Summary" line
        ''' followed by one "  - detail" line per entry in its Details, in list order.
        ''' </summary>
        Friend Function CreateProblemDetails() As IReadOnlyList(Of String)
            Dim result As New List(Of String)()

            For Each gateResult As DRAVOLIOQualityGateResult In GateResults
                If gateResult Is Nothing OrElse Not gateResult.HasProblem Then Continue For

                result.Add(gateResult.DisplayName & ": " & gateResult.Summary)

                For Each detail As String In gateResult.Details
                    result.Add("  - " & detail)
                Next
            Next

            Return New ReadOnlyCollection(Of String)(result)
        End Function

        ''' <summary>
        ''' A null sequence gives an empty list and null items are skipped. The constructor wraps
        ''' the result read-only.
        ''' </summary>
        Private Shared Function NormalizeGateResults(gateResults As IEnumerable(Of DRAVOLIOQualityGateResult)) As List(Of DRAVOLIOQualityGateResult)
            Dim result As New List(Of DRAVOLIOQualityGateResult)()

            If gateResults Is Nothing Then Return result

            For Each gateResult As DRAVOLIOQualityGateResult In gateResults
                If gateResult IsNot Nothing Then result.Add(gateResult)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Turns null into an empty string, then trims, so a blank run id or key becomes "".
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
