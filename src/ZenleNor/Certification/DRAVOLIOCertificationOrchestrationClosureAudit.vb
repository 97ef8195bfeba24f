' Checks that the orchestrator's quality gate results line up with the declared certification
' manifest, and records every problem as a text finding rather than throwing. Verify drops null
' results, reads the declared manifest, builds the set of declared system keys and checks
' manifest-level conditions. It then checks each gate's key against that set, and all findings
' plus two counts go into the returned report. Keys are trimmed and compared case-insensitively
' throughout.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel

Namespace ZenleNor.Certification

    ''' <summary>
    ''' Verifies that Quality Orchestrator results are correctly connected to
    ''' the Certification System layer without creating a separate Certification
    ''' evaluation path.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCertificationOrchestrationClosureAudit
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The result is judged only through the findings list. For example, a gate key of "
        ''' Theming " matches a declared "theming", while a gate with a blank key gets a "has no
        ''' Certification system key" finding. An empty or null input still returns a report, with
        ''' zero gates and one finding.
        ''' </summary>
        Friend Shared Function Verify(gateResults As IEnumerable(Of DRAVOLIOQualityGateResult)) As DRAVOLIOCertificationOrchestrationClosureReport
            Dim orchestratedGateResults As IReadOnlyList(Of DRAVOLIOQualityGateResult) = NormalizeGateResults(gateResults)
            Dim findings As New List(Of String)()

            If orchestratedGateResults.Count = 0 Then
                findings.Add("Quality Orchestrator produced no gate results for Certification closure validation.")
            End If

            Dim certificationManifest As ZenleNorCertificationManifest = ZenleNorCertificationManifest.CreateDeclaredCurrent()
            Dim declaredEntries As IReadOnlyList(Of ZenleNorCertificationEntry)
            ' A missing manifest is treated as zero entries, so the key checks below still run and
            ' report a count of 0. Its absence gets its own finding further down.
            If certificationManifest Is Nothing Then
                declaredEntries = New ReadOnlyCollection(Of ZenleNorCertificationEntry)(New List(Of ZenleNorCertificationEntry)())
            Else
                declaredEntries = certificationManifest.Entries
            End If

            Dim declaredKeys As List(Of String) = CreateDeclaredSystemKeys(declaredEntries, findings)
            ' The closure audit requires its own key to be declared in the manifest, matched after
            ' trimming and ignoring case.
            If Not ContainsKey(declaredKeys, "certification-orchestration-closure") Then
                findings.Add("Declared Certification Manifest has no entry for the Certification Orchestration Closure Gate itself.")
            End If

            If certificationManifest Is Nothing Then
                findings.Add("Declared Certification Manifest is not available.")
            Else
                If Not certificationManifest.HasCompleteCommercialEvidenceSurface Then
                    findings.Add("Declared Certification Manifest does not have a complete commercial evidence surface.")
                End If
                If certificationManifest.HasCertificationBlocker Then
                    findings.Add("Declared Certification Manifest contains at least one blocker before Quality Orchestrator results are applied.")
                End If
            End If

            For Each gateResult As DRAVOLIOQualityGateResult In orchestratedGateResults
                If gateResult Is Nothing Then Continue For
                ' The gate key is trimmed only for the message text; the lookup itself relies on
                ' the normalized system key.
                Dim systemKey As String = Normalize(gateResult.CertificationSystemKey)
                If systemKey.Length = 0 Then
                    findings.Add("Gate '" & Normalize(gateResult.GateKey) & "' has no Certification system key.")
                ElseIf Not ContainsKey(declaredKeys, systemKey) Then
                    findings.Add("Gate '" & Normalize(gateResult.GateKey) & "' maps to Certification system key '" & systemKey & "', but no declared Certification entry owns that key.")
                End If
            Next

            Return New DRAVOLIOCertificationOrchestrationClosureReport(
                orchestratedGateCount:=orchestratedGateResults.Count,
                declaredCertificationEntryCount:=declaredEntries.Count,
                findings:=findings)
        End Function

        ''' <summary>
        ''' A null sequence gives an empty list, and null items are dropped. The copy is wrapped
        ''' read-only, so later changes to the caller's sequence cannot alter the counts.
        ''' </summary>
        Private Shared Function NormalizeGateResults(gateResults As IEnumerable(Of DRAVOLIOQualityGateResult)) As IReadOnlyList(Of DRAVOLIOQualityGateResult)
            Dim result As New List(Of DRAVOLIOQualityGateResult)()

            If gateResults IsNot Nothing Then
                For Each gateResult As DRAVOLIOQualityGateResult In gateResults
                    If gateResult IsNot Nothing Then result.Add(gateResult)
                Next
            End If

            Return New ReadOnlyCollection(Of DRAVOLIOQualityGateResult)(result)
        End Function

        ''' <summary>
        ''' Adds findings straight to the caller's list. It keeps the first occurrence of each key
        ''' and reports null entries, blank keys and repeats. For example, entries "a", " A " and ""
        ''' yield the keys ["a"], plus a duplicate finding for 'A' and a no-key finding for the
        ''' third entry.
        ''' </summary>
        Private Shared Function CreateDeclaredSystemKeys(entries As IEnumerable(Of ZenleNorCertificationEntry),
                                                         findings As List(Of String)) As List(Of String)
            Dim result As New List(Of String)()

            If entries Is Nothing Then Return result

            For Each entry As ZenleNorCertificationEntry In entries
                If entry Is Nothing Then
                    findings.Add("Declared Certification Manifest contains a null entry.")
                    Continue For
                End If

                Dim systemKey As String = Normalize(entry.SystemKey)
                If systemKey.Length = 0 Then
                    findings.Add("Declared Certification entry '" & Normalize(entry.DisplayName) & "' has no system key.")
                ElseIf ContainsKey(result, systemKey) Then
                    findings.Add("Declared Certification system key '" & systemKey & "' is registered more than once.")
                Else
                    result.Add(systemKey)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' A linear scan that normalizes each candidate on every call. A blank or null key never
        ''' matches, even against a blank candidate.
        ''' </summary>
        Private Shared Function ContainsKey(keys As IEnumerable(Of String), key As String) As Boolean
            Dim normalized As String = Normalize(key)
            If normalized.Length = 0 OrElse keys Is Nothing Then Return False

            For Each candidate As String In keys
                If String.Equals(Normalize(candidate), normalized, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Turns null into an empty string, then trims, so callers can test Length = 0 for both
        ''' missing and blank values.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
