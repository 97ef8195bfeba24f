' Wraps a baseline report into a release certification manifest by first deriving a commercial
' readiness decision from it and then building the manifest from that decision under a fixed
' title.
Imports ZenleNor.Performance

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofReleaseCertificationEvidence
        Private Sub New()
        End Sub

        Friend Shared Function CreateFromBaselineReport(
                report As DRAVOLIOPerformanceRuntimeProofBaselineReport) As DRAVOLIOPerformanceReleaseCertificationManifest
            If report Is Nothing Then
                Throw New ArgumentNullException(NameOf(report))
            End If

            Return DRAVOLIOPerformanceReleaseCertificationManifest.CreateFromDecision(
                DRAVOLIOPerformanceRuntimeProofCommercialReadinessEvidence.CreateFromBaselineReport(report),
                "ZenleNor Performance Release Certification")
        End Function
    End Class
End Namespace
