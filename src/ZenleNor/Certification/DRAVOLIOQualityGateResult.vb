' Holds the outcome of one quality gate as an immutable record and maps it to a certification
' status. The Passed, PassedWithWarnings, Failed and Skipped factories supply the status, blocking
' flag and counts for each outcome. The constructor trims text, clamps negative counts to zero and
' drops blank detail lines. HasProblem and CertificationStatus are computed from the stored values
' on each read, so they stay consistent with them.
Imports System.Collections.ObjectModel

Namespace ZenleNor.Certification
    Friend NotInheritable Class DRAVOLIOQualityGateResult
        ''' <summary>
        ''' Wraps a freshly filtered list, so later changes to the caller's detail sequence are not
        ''' seen.
        ''' </summary>
        Private ReadOnly _details As IReadOnlyList(Of String)

        Friend Sub New(gateKey As String, displayName As String, ownerName As String, certificationSystemKey As String, status As DRAVOLIOQualityGateStatus, isBlocking As Boolean, errorCount As Integer, warningCount As Integer, summary As String, details As IEnumerable(Of String))
            Me.GateKey = Normalize(gateKey)
            Me.DisplayName = Normalize(displayName)
            Me.OwnerName = Normalize(ownerName)
            Me.CertificationSystemKey = Normalize(certificationSystemKey)
            Me.Status = status
            Me.IsBlocking = isBlocking
            ' Clamping keeps counts non-negative: Failed with errorCount -2 stores 0 errors yet
            ' stays Failed and blocking.
            Me.ErrorCount = Math.Max(0, errorCount)
            Me.WarningCount = Math.Max(0, warningCount)
            Me.Summary = Normalize(summary)
            Me._details = New ReadOnlyCollection(Of String)(NormalizeDetails(details))
        End Sub

        Friend ReadOnly Property GateKey As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property OwnerName As String
        Friend ReadOnly Property CertificationSystemKey As String
        Friend ReadOnly Property Status As DRAVOLIOQualityGateStatus
        Friend ReadOnly Property IsBlocking As Boolean
        Friend ReadOnly Property ErrorCount As Integer
        Friend ReadOnly Property WarningCount As Integer
        Friend ReadOnly Property Summary As String
        Friend ReadOnly Property Details As IReadOnlyList(Of String)
            Get
                Return _details
            End Get
        End Property

        ''' <summary>
        ''' True for any outcome other than a clean pass; a result built directly with status Passed
        ''' and warningCount 3 also counts as a problem, even though its CertificationStatus is
        ''' Certified.
        ''' </summary>
        Friend ReadOnly Property HasProblem As Boolean
            Get
                Return Status = DRAVOLIOQualityGateStatus.Failed OrElse Status = DRAVOLIOQualityGateStatus.PassedWithWarnings OrElse Status = DRAVOLIOQualityGateStatus.Skipped OrElse ErrorCount > 0 OrElse WarningCount > 0
            End Get
        End Property

        Friend ReadOnly Property CertificationStatus As ZenleNorCertificationStatus
            Get
                ' IsBlocking is checked on its own, so a result constructed with status Passed and
                ' isBlocking True still maps to Blocked; this test runs first, so it wins over the
                ' monitoring case.
                If Status = DRAVOLIOQualityGateStatus.Failed OrElse IsBlocking Then
                    Return ZenleNorCertificationStatus.Blocked
                End If

                If Status = DRAVOLIOQualityGateStatus.PassedWithWarnings OrElse Status = DRAVOLIOQualityGateStatus.Skipped Then
                    Return ZenleNorCertificationStatus.CertifiedWithMonitoring
                End If

                Return ZenleNorCertificationStatus.Certified
            End Get
        End Property

        Friend Shared Function Passed(gateKey As String, displayName As String, ownerName As String, certificationSystemKey As String, summary As String, details As IEnumerable(Of String)) As DRAVOLIOQualityGateResult
            ' Both counts are fixed at 0 and the result does not block, so it maps to Certified.
            Return New DRAVOLIOQualityGateResult(gateKey, displayName, ownerName, certificationSystemKey, DRAVOLIOQualityGateStatus.Passed, False, 0, 0, summary, details)
        End Function

        Friend Shared Function PassedWithWarnings(gateKey As String, displayName As String, ownerName As String, certificationSystemKey As String, warningCount As Integer, summary As String, details As IEnumerable(Of String)) As DRAVOLIOQualityGateResult
            Return New DRAVOLIOQualityGateResult(gateKey, displayName, ownerName, certificationSystemKey, DRAVOLIOQualityGateStatus.PassedWithWarnings, False, 0, warningCount, summary, details)
        End Function

        Friend Shared Function Failed(gateKey As String, displayName As String, ownerName As String, certificationSystemKey As String, errorCount As Integer, warningCount As Integer, summary As String, details As IEnumerable(Of String)) As DRAVOLIOQualityGateResult
            ' Failed is the only factory that sets IsBlocking, so its results map to Blocked.
            Return New DRAVOLIOQualityGateResult(gateKey, displayName, ownerName, certificationSystemKey, DRAVOLIOQualityGateStatus.Failed, True, errorCount, warningCount, summary, details)
        End Function

        Friend Shared Function Skipped(gateKey As String, displayName As String, ownerName As String, certificationSystemKey As String, summary As String, details As IEnumerable(Of String)) As DRAVOLIOQualityGateResult
            ' One warning is recorded, so a skipped gate shows a warning count of 1 and maps to
            ' CertifiedWithMonitoring.
            Return New DRAVOLIOQualityGateResult(gateKey, displayName, ownerName, certificationSystemKey, DRAVOLIOQualityGateStatus.Skipped, False, 0, 1, summary, details)
        End Function

        ''' <summary>
        ''' Details are trimmed and empty or whitespace lines removed; null input yields an empty
        ''' list rather than an exception.
        ''' </summary>
        Private Shared Function NormalizeDetails(details As IEnumerable(Of String)) As List(Of String)
            Dim values As New List(Of String)()
            If details Is Nothing Then Return values
            For Each detail As String In details
                Dim value As String = Normalize(detail)
                If value.Length > 0 Then values.Add(value)
            Next
            Return values
        End Function

        Private Shared Function Normalize(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function
    End Class
End Namespace
