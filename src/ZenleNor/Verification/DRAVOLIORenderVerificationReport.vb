' Summarizes a verification setup as target and scenario counts plus a list of findings. It is
' ready only when no finding has Error severity and both counts are above zero.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIORenderVerificationReport
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIORenderVerificationFinding)
        Private _TargetCount As Integer
        Private _ScenarioCount As Integer

        Friend Sub New(targetCount As Integer, scenarioCount As Integer, findings As IEnumerable(Of DRAVOLIORenderVerificationFinding))
            Me._TargetCount = targetCount
            Me._ScenarioCount = scenarioCount

            If findings Is Nothing Then
                Me._findings = Array.Empty(Of DRAVOLIORenderVerificationFinding)()
                Return
            End If

            ' Nothing entries are dropped and the rest copied into an array, so later changes to
            ' the source sequence do not affect the report.
            Me._findings = findings.Where(Function(finding) finding IsNot Nothing).ToArray()
        End Sub

        Friend ReadOnly Property TargetCount() As Integer
            Get
                Return Me._TargetCount
            End Get
        End Property

        Friend ReadOnly Property ScenarioCount() As Integer
            Get
                Return Me._ScenarioCount
            End Get
        End Property

        Friend ReadOnly Property Findings() As IReadOnlyList(Of DRAVOLIORenderVerificationFinding)
            Get
                Return Me._findings
            End Get
        End Property

        Friend ReadOnly Property ErrorCount() As Integer
            Get
                ' Recounted from the findings on every access.
                Return Enumerable.Count(Me._findings, Function(finding) finding.Severity = DRAVOLIORenderVerificationFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property IsReady() As Boolean
            Get
                ' Example: 3 targets, 5 scenarios and only non-Error findings is ready; 0 targets
                ' is not ready even with no findings at all.
                Return Me.ErrorCount = 0 AndAlso
                       Me.TargetCount > 0 AndAlso
                       Me.ScenarioCount > 0
            End Get
        End Property
    End Class
End Namespace
