' Runs a scenario action between two performance snapshots and turns the measured pressure into a
' Pass, Warning or Fail result against a budget. Run looks up the budget for the scenario kind and
' delegates to RunWithBudget. RunWithBudget takes a snapshot, invokes the action, takes another
' snapshot, and passes the pair to Evaluate through a scenario snapshot. Evaluate can also be
' called directly with a prepared snapshot. Failure checks run before warning checks, and the
' first exceeded limit decides the message.
Imports System

Namespace ZenleNor.Performance

Friend NotInheritable Class DRAVOLIOPerformanceScenarioHarness
    Private Sub New()
    End Sub

    Friend Shared Function Run(kind As DRAVOLIOPerformanceScenarioKind, scenarioName As String, scenarioAction As Action) As DRAVOLIOPerformanceScenarioResult
        ' If the budget matrix returns Nothing for this kind, RunWithBudget throws
        ' ArgumentNullException for budget.
        Return RunWithBudget(kind, scenarioName, DRAVOLIOPerformanceScenarioBudgetMatrix.GetBudget(kind), scenarioAction)
    End Function

    Friend Shared Function RunWithBudget(kind As DRAVOLIOPerformanceScenarioKind,
                                         scenarioName As String,
                                         budget As DRAVOLIOPerformanceScenarioBudget,
                                         scenarioAction As Action) As DRAVOLIOPerformanceScenarioResult
        If budget Is Nothing Then Throw New ArgumentNullException(NameOf(budget))
        If scenarioAction Is Nothing Then Throw New ArgumentNullException(NameOf(scenarioAction))

        ' The snapshots are taken directly around the action with nothing in between, so work done
        ' by the action falls between them. An exception thrown by the action propagates, and no
        ' result is produced.
        Dim beforeScenario As DRAVOLIOPerformanceSnapshot = DRAVOLIOPerformanceSystem.CreateSnapshot()
        scenarioAction.Invoke()
        Dim afterScenario As DRAVOLIOPerformanceSnapshot = DRAVOLIOPerformanceSystem.CreateSnapshot()

        ' The scenario snapshot is built from the before and after snapshots and supplies the
        ' counters that the budget checks compare.
        Dim scenarioSnapshot As New DRAVOLIOPerformanceScenarioSnapshot(kind, scenarioName, beforeScenario, afterScenario)
        Return Evaluate(kind, scenarioName, budget, scenarioSnapshot)
    End Function

    Friend Shared Function Evaluate(kind As DRAVOLIOPerformanceScenarioKind,
                                    scenarioName As String,
                                    budget As DRAVOLIOPerformanceScenarioBudget,
                                    snapshot As DRAVOLIOPerformanceScenarioSnapshot) As DRAVOLIOPerformanceScenarioResult
        If budget Is Nothing Then Throw New ArgumentNullException(NameOf(budget))
        If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))

        ' Failure is checked first, so a scenario over both a maximum and a warning limit is
        ' reported as Fail, with the failure message only.
        Dim failureReason As String = ResolveFailureReason(budget, snapshot)
        If failureReason.Length > 0 Then
            Return New DRAVOLIOPerformanceScenarioResult(kind, scenarioName, budget, snapshot, DRAVOLIOPerformanceScenarioVerdict.Fail, failureReason)
        End If

        ' Reached only when no maximum was exceeded. Any warning limit crossed gives a Warning
        ' result.
        Dim warningReason As String = ResolveWarningReason(budget, snapshot)
        If warningReason.Length > 0 Then
            Return New DRAVOLIOPerformanceScenarioResult(kind, scenarioName, budget, snapshot, DRAVOLIOPerformanceScenarioVerdict.Warning, warningReason)
        End If

        Return New DRAVOLIOPerformanceScenarioResult(kind, scenarioName, budget, snapshot, DRAVOLIOPerformanceScenarioVerdict.Pass, "Scenario pressure stayed inside the budget matrix.")
    End Function

    Private Shared Function ResolveFailureReason(budget As DRAVOLIOPerformanceScenarioBudget, snapshot As DRAVOLIOPerformanceScenarioSnapshot) As String
        ' The comparisons are strict, so a count equal to the limit passes. The first limit
        ' exceeded, in this order, supplies the message. Example: maximum invalidations 10 and a
        ' count of 10 is not a failure, but 11 is.
        If snapshot.InvalidationRequests > budget.MaximumInvalidationRequests Then Return "Invalidation pressure exceeded the maximum scenario budget."
        If snapshot.ConsumerPressureEvents > budget.MaximumConsumerPressureEvents Then Return "Consumer pressure exceeded the maximum scenario budget."
        If snapshot.CacheMisses > budget.MaximumCacheMisses Then Return "Cache-miss pressure exceeded the maximum scenario budget."
        If snapshot.SchedulerDispatcherPosts > budget.MaximumSchedulerPosts Then Return "Scheduler post pressure exceeded the maximum scenario budget."
        If snapshot.SlowFrames > budget.MaximumSlowFrames Then Return "Slow-frame pressure exceeded the maximum scenario budget."
        If snapshot.SlowRenderStages > budget.MaximumSlowRenderStages Then Return "Slow render-stage pressure exceeded the maximum scenario budget."
        If snapshot.MotionClockSlowAdvances > budget.MaximumMotionSlowAdvances Then Return "Slow Motion frame-clock pressure exceeded the maximum scenario budget."
        If snapshot.AsyncLoadFailures > budget.MaximumAsyncFailures Then Return "Async load failures exceeded the maximum scenario budget."
        Return String.Empty
    End Function

    Private Shared Function ResolveWarningReason(budget As DRAVOLIOPerformanceScenarioBudget, snapshot As DRAVOLIOPerformanceScenarioSnapshot) As String
        ' Only four counters have warning limits. Slow frames, slow render stages, motion-clock
        ' advances and async failures can fail but never warn. Example: warning invalidations 5,
        ' maximum 10 and a count of 7 give a Warning.
        If snapshot.InvalidationRequests > budget.WarningInvalidationRequests Then Return "Invalidation pressure crossed the scenario warning budget."
        If snapshot.ConsumerPressureEvents > budget.WarningConsumerPressureEvents Then Return "Consumer pressure crossed the scenario warning budget."
        If snapshot.CacheMisses > budget.WarningCacheMisses Then Return "Cache-miss pressure crossed the scenario warning budget."
        If snapshot.SchedulerDispatcherPosts > budget.WarningSchedulerPosts Then Return "Scheduler post pressure crossed the scenario warning budget."
        Return String.Empty
    End Function
End Class

End Namespace
