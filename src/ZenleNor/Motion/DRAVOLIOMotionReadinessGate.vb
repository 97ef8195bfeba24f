' Runs a readiness check over the motion system and returns a report whose findings list is empty
' when all checks passed. Evaluate first checks required token ids against the token catalog. It
' then samples a HoverEnter timeline for an in-between frame and builds a HoverEnter plan under
' reduced motion to confirm that the plan does not animate. Finally it folds in the integration
' gate's findings under their original codes. The reduced-motion probe temporarily changes the
' shared DRAVOLIOMotionSystem.ReducedMotionMode and restores it before continuing.
Imports ZenleNor

Namespace ZenleNor.Motion
    ''' <summary>
    ''' Validates the token vocabulary and integration inventory before broad framework rollout.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionReadinessGate

        Private Sub New()
        End Sub

        Friend Shared Function Evaluate() As DRAVOLIOMotionReadinessReport
            Dim findings As New List(Of DRAVOLIOMotionReadinessFinding)()
            Dim tokens = DRAVOLIOMotionTokenCatalog.GetTokens()
            RequireToken(tokens, DRAVOLIOMotionTokenId.HoverEnter, DRAVOLIOMotionPurpose.HoverFeedback, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.PressDown, DRAVOLIOMotionPurpose.PressFeedback, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.FloatOpen, DRAVOLIOMotionPurpose.FloatTransition, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.FloatClose, DRAVOLIOMotionPurpose.FloatTransition, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.SelectionMove, DRAVOLIOMotionPurpose.SelectionMovement, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.FocusIn, DRAVOLIOMotionPurpose.FocusTransition, findings)

            ' A 0-to-1 HoverEnter timeline advanced by 60 must land strictly between 0 and 1. A
            ' progress of exactly 0, where nothing moved, or exactly 1, where it already finished,
            ' adds InvalidTimelineProgress.
            Dim midFrame = DRAVOLIOMotionSystem.CreateTimeline(DRAVOLIOMotionTokenId.HoverEnter, 0F, 1F).Advance(60)
            If midFrame.LinearProgress <= 0F OrElse midFrame.LinearProgress >= 1F Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.InvalidTimelineProgress", "Timeline did not produce an in-flight frame for a partial tick."))
            End If

            ' The global mode is saved here and put back in Finally, so an exception from
            ' CreateTransitionPlan still restores it. Any code that reads the mode while this
            ' block runs sees DisableNonEssentialMotion.
            Dim originalReducedMotion = DRAVOLIOMotionSystem.ReducedMotionMode
            Dim reducedPlan As DRAVOLIOMotionTransitionPlan = Nothing
            Try
                DRAVOLIOMotionSystem.ReducedMotionMode = DRAVOLIOMotionReducedMotionMode.DisableNonEssentialMotion
                reducedPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.HoverEnter, 0F, 1F)
            Finally
                DRAVOLIOMotionSystem.ReducedMotionMode = originalReducedMotion
            End Try

            ' A plan that came back as Nothing is reported the same way as one that still
            ' animates.
            If reducedPlan Is Nothing OrElse reducedPlan.ShouldAnimate Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.ReducedMotionNotApplied", "Non-essential hover motion must collapse when reduced motion disables non-essential motion."))
            End If

            Dim integration = DRAVOLIOMotionIntegrationGate.EvaluateCurrentConsumers()
            For Each finding In integration.Findings
                findings.Add(New DRAVOLIOMotionReadinessFinding(finding.Code, finding.Message))
            Next
            ' TokenCount is the catalog size, including any Nothing entries, and ConsumerCount is
            ' taken from the integration report.
            Return New DRAVOLIOMotionReadinessReport(tokens.Count, integration.ConsumerCount, findings)
        End Function

        ''' <summary>
        ''' Uses the first token with this id, so later duplicates are ignored. A missing token
        ''' yields one finding and stops there. Otherwise purpose and duration are checked
        ''' separately, so a token with the wrong purpose and a zero duration yields two findings.
        ''' The None id is exempt from the duration check.
        ''' </summary>
        Private Shared Sub RequireToken(tokens As IReadOnlyCollection(Of DRAVOLIOMotionToken), id As DRAVOLIOMotionTokenId, purpose As DRAVOLIOMotionPurpose, findings As List(Of DRAVOLIOMotionReadinessFinding))
            Dim token = tokens.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso candidate.Id = id)
            If token Is Nothing Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.MissingToken", "Missing motion token " & id.ToString()))
                Return
            End If

            If token.Purpose <> purpose Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.TokenPurposeMismatch", id.ToString() & " does not have purpose " & purpose.ToString()))
            End If

            If id <> DRAVOLIOMotionTokenId.None AndAlso token.DurationMs <= 0 Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.InvalidDuration", id.ToString() & " has no duration."))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Has the same shape as the integration finding, so integration results copy across by code
    ''' and message.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionReadinessFinding
        Friend Sub New(code As String, message As String)
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
        End Sub

        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String
    End Class

    Friend NotInheritable Class DRAVOLIOMotionReadinessReport
        Friend Sub New(tokenCount As Integer,
                       consumerCount As Integer,
                       findings As IReadOnlyList(Of DRAVOLIOMotionReadinessFinding))
            Me.TokenCount = tokenCount
            Me.ConsumerCount = consumerCount
            Me.Findings = If(findings, New List(Of DRAVOLIOMotionReadinessFinding)())
        End Sub

        Friend ReadOnly Property TokenCount As Integer
        Friend ReadOnly Property ConsumerCount As Integer
        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOMotionReadinessFinding)
        ''' <summary>
        ''' True when none of the checks in Evaluate recorded a finding, including the copied
        ''' integration findings.
        ''' </summary>
        Friend ReadOnly Property ReadyForCommercialFoundation As Boolean
            Get
                Return Not Findings.Any()
            End Get
        End Property
    End Class
End Namespace
