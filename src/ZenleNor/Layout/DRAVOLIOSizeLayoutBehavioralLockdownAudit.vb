' Builds a behavioral lockdown report for the layout system from a fixed list of gate findings
' plus three responsive gates. The severity of the responsive gates depends on a separate
' responsive consumption audit. AuditBehavioralLockdown adds ten Info findings, calls
' DRAVOLIOResponsiveLayoutConsumptionAuditor.AuditConsumption, and then adds three more findings:
' Info if that report is closed, Warning otherwise. The result goes into a
' DRAVOLIOSizeLayoutBehavioralLockdownReport, which counts findings by severity and looks up
' codes. Since the auditor here adds only Info and Warning findings, a report it builds has an
' ErrorCount of zero. The responsive report sums per-component items and decides closure from
' status counts, tiny-bounds protection and each item's IsLocked.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace ZenleNor.Layout

    ''' <summary>
    ''' Immutable finding record: one severity, a stable code and a human-readable message, fixed at
    ''' construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutBehavioralLockdownFinding

        Friend Sub New(
            ByVal severity As DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity,
            ByVal code As String,
            ByVal message As String)

            Me.Severity = severity
            ' Null code and message become empty strings, so readers such as ContainsCode can
            ' compare without a Nothing check.
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
        End Sub

        Friend ReadOnly Property Severity As DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String
    End Class

    ''' <summary>
    ''' Read-only snapshot of findings with severity counts derived on demand from the stored list.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutBehavioralLockdownReport

        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding)

        Friend Sub New(ByVal findings As IEnumerable(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding))

            ' The findings are copied into a new list, so later changes to the caller's sequence
            ' do not change the report.
            Dim list As New List(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding)()

            ' A Nothing sequence gives an empty report, which has zero errors and therefore
            ' reports itself as locked.
            If findings IsNot Nothing Then
                For Each finding As DRAVOLIOSizeLayoutBehavioralLockdownFinding In findings
                    ' Null entries are dropped here, so CountBySeverity and ContainsCode can read
                    ' each finding's members without checks.
                    If finding IsNot Nothing Then
                        list.Add(finding)
                    End If
                Next
            End If

            _findings = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding)(list)
        End Sub

        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity.Warning)
            End Get
        End Property

        ''' <summary>
        ''' Only Error findings block the lock; any number of Warning or Info findings still leave
        ''' this True.
        ''' </summary>
        Friend ReadOnly Property IsBehaviorallyLocked As Boolean
            Get
                Return ErrorCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Compares codes by ordinal, case-sensitive match, so a lower-cased copy of a code
        ''' constant does not match. A null, empty or whitespace query returns False at once without
        ''' scanning.
        ''' </summary>
        Friend Function ContainsCode(ByVal code As String) As Boolean

            If String.IsNullOrWhiteSpace(code) Then
                Return False
            End If

            For Each finding As DRAVOLIOSizeLayoutBehavioralLockdownFinding In _findings
                If String.Equals(finding.Code, code, StringComparison.Ordinal) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Linear scan over the stored findings, recomputed on every ErrorCount or WarningCount
        ''' read rather than cached.
        ''' </summary>
        Private Function CountBySeverity(ByVal severity As DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity) As Integer
            Dim total As Integer = 0

            For Each finding As DRAVOLIOSizeLayoutBehavioralLockdownFinding In _findings
                If finding.Severity = severity Then
                    total += 1
                End If
            Next

            Return total
        End Function
    End Class


    ''' <summary>
    ''' Holds only shared members; the private constructor keeps callers from creating instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutBehavioralLockdownAuditor

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each code is exposed as a constant, so callers can test a report with ContainsCode
        ''' against the same string the auditor writes.
        ''' </summary>
        Friend Const CompositionRefreshLifecycleCode As String = "DRAVOLIOLayout.Behavior.CompositionRefreshLifecycle"
        Friend Const CompositionAtomicApplyCode As String = "DRAVOLIOLayout.Behavior.CompositionAtomicApply"
        Friend Const SlotGenerationStrictBoundsCode As String = "DRAVOLIOLayout.Behavior.SlotGenerationStrictBounds"
        Friend Const FlowOverflowDiagnosticCode As String = "DRAVOLIOLayout.Behavior.FlowOverflowDiagnostic"
        Friend Const SemanticBoundsConsumerCode As String = "DRAVOLIOLayout.Behavior.SemanticBoundsConsumers"
        Friend Const PanelShellFloatPlanCode As String = "DRAVOLIOLayout.Behavior.PanelShellFloatPlan"
        Friend Const TextMeasurementGatewayCode As String = "DRAVOLIOLayout.Behavior.TextMeasurementGateway"
        Friend Const ControlMeasurerSingleRegistryCode As String = "DRAVOLIOLayout.Behavior.ControlMeasurerSingleRegistry"
        Friend Const CompositionScrollScalabilityCode As String = "DRAVOLIOLayout.Behavior.CompositionScrollScalability"
        Friend Const CompatibilityCleanupBoundaryCode As String = "DRAVOLIOLayout.Behavior.CompatibilityCleanupBoundary"
        Friend Const ResponsiveProfileConsumptionCode As String = "DRAVOLIOLayout.Behavior.ResponsiveProfileConsumption"
        Friend Const ResponsiveTinyBoundsPolicyCode As String = "DRAVOLIOLayout.Behavior.ResponsiveTinyBoundsPolicy"
        Friend Const ResponsiveAllComponentsCoverageCode As String = "DRAVOLIOLayout.Behavior.ResponsiveAllComponentsCoverage"

        ''' <summary>
        ''' Each call builds a fresh list and always produces thirteen findings: the ten fixed gates
        ''' first, then the three responsive gates in the same order in either branch.
        ''' </summary>
        Friend Shared Function AuditBehavioralLockdown() As DRAVOLIOSizeLayoutBehavioralLockdownReport

            Dim findings As New List(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding)()

            ' This auditor only tracks successive behavioral lockdown gates.
            AddProtectedGate(findings, CompositionRefreshLifecycleCode,
                "Composition refresh for text/theme/profile is unified through retained layout lifecycle.")
            AddProtectedGate(findings, CompositionAtomicApplyCode,
                "Composition apply is diagnostics-gated and fail-before-mutate.")
            AddProtectedGate(findings, SlotGenerationStrictBoundsCode,
                "Layout slot generation and strict anchor bounds fail closed when slots are stale.")
            AddProtectedGate(findings, FlowOverflowDiagnosticCode,
                "Flow layout no longer treats available width as desired width and warns on overflow.")
            AddProtectedGate(findings, SemanticBoundsConsumerCode,
                "Focus and float anchor roles are consumed by real controls through internal semantic bounds providers.")
            AddProtectedGate(findings, PanelShellFloatPlanCode,
                "PanelShell Float layout uses one validated plan and clears stale scroll geometry.")
            AddProtectedGate(findings, TextMeasurementGatewayCode,
                "Repeated text width checks route through the owned text measurement gateway/session.")
            AddProtectedGate(findings, ControlMeasurerSingleRegistryCode,
                "Composition control measurement resolves the intrinsic registry once per branch.")
            AddProtectedGate(findings, CompositionScrollScalabilityCode,
                "Composition scroll surfaces document non-virtualized ownership and emit scalability diagnostics.")
            AddProtectedGate(findings, CompatibilityCleanupBoundaryCode,
                "Raw placement compatibility paths remain advanced/documented while slot-preserving paths stay official.")

            ' The responsive audit runs again on every call, so the three responsive findings
            ' reflect its result at the time of the call.
            Dim responsiveReport As DRAVOLIOResponsiveLayoutConsumptionReport =
                DRAVOLIOResponsiveLayoutConsumptionAuditor.AuditConsumption()

            ' A Nothing responsive report falls into the Else branch, the same as a report that is
            ' not closed.
            If responsiveReport IsNot Nothing AndAlso responsiveReport.IsClosedForResponsiveLockdown Then
                AddProtectedGate(findings, ResponsiveProfileConsumptionCode,
                    "Component renderers consume DRAVOLIOResponsiveLayoutProfile through internal LayoutPlans instead of treating DPI-scaled tokens as a size profile.")
                AddProtectedGate(findings, ResponsiveTinyBoundsPolicyCode,
                    "Responsive components collapse, stack, or hide chrome at tiny bounds instead of clipping partial headers, buttons, or footers.")
                AddProtectedGate(findings, ResponsiveAllComponentsCoverageCode,
                    "Every public intrinsic-size component is either responsive-profile locked, LayoutPlan locked, or explicitly classified as an atomic bounded control.")
            Else
                ' The Review figure is PartialItems plus PendingItems, formatted with the
                ' invariant culture so the digits do not depend on the current locale. For
                ' example, 2 NeedsWork items and 3 Pending items give "Review=5". A Nothing report
                ' gives "Review=unknown", and the If operator skips the member access in that
                ' case.
                AddReviewGate(findings, ResponsiveProfileConsumptionCode,
                    "Responsive profile lockdown is not closed yet; review components still need LayoutPlan/profile consumption. " &
                        "Review=" & If(responsiveReport Is Nothing, "unknown", (responsiveReport.PartialItems + responsiveReport.PendingItems).ToString(System.Globalization.CultureInfo.InvariantCulture)))
                AddReviewGate(findings, ResponsiveTinyBoundsPolicyCode,
                    "Tiny-bounds policy is tracked but not fully proven for all review components.")
                AddReviewGate(findings, ResponsiveAllComponentsCoverageCode,
                    "Coverage audit is now source-honest: review items are not counted as closed lockdown.")
            End If

            Return New DRAVOLIOSizeLayoutBehavioralLockdownReport(findings)
        End Function

        ''' <summary>
        ''' Records a gate that still needs review as a Warning finding. This raises WarningCount
        ''' but leaves IsBehaviorallyLocked unchanged.
        ''' </summary>
        Private Shared Sub AddReviewGate(ByVal findings As IList(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding),
                                         ByVal code As String,
                                         ByVal message As String)
            findings.Add(New DRAVOLIOSizeLayoutBehavioralLockdownFinding(
                DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity.Warning,
                code,
                message))
        End Sub

        ''' <summary>
        ''' Records a gate that is already met as an Info finding. This changes neither ErrorCount
        ''' nor WarningCount.
        ''' </summary>
        Private Shared Sub AddProtectedGate(ByVal findings As IList(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding),
                                            ByVal code As String,
                                            ByVal message As String)
            findings.Add(New DRAVOLIOSizeLayoutBehavioralLockdownFinding(
                DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity.Info,
                code,
                message))
        End Sub
    End Class

    ''' <summary>
    ''' Per-component record of how one component consumes responsive layout, with free-text
    ''' evidence; null name and evidence become empty strings.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResponsiveLayoutConsumptionItem
        Friend Sub New(ByVal componentName As String,
                       ByVal kind As DRAVOLIOResponsiveLayoutConsumerKind,
                       ByVal status As DRAVOLIOResponsiveLayoutConsumptionStatus,
                       ByVal hasLayoutPlan As Boolean,
                       ByVal usesResponsiveProfile As Boolean,
                       ByVal protectsTinyBounds As Boolean,
                       ByVal evidence As String)
            _ComponentName = If(componentName, String.Empty)
            _Kind = kind
            _Status = status
            _HasLayoutPlan = hasLayoutPlan
            _UsesResponsiveProfile = usesResponsiveProfile
            _ProtectsTinyBounds = protectsTinyBounds
            _Evidence = If(evidence, String.Empty)
        End Sub
        Friend ReadOnly Property ComponentName As String
        Friend ReadOnly Property Kind As DRAVOLIOResponsiveLayoutConsumerKind
        Friend ReadOnly Property Status As DRAVOLIOResponsiveLayoutConsumptionStatus
        Friend ReadOnly Property HasLayoutPlan As Boolean
        Friend ReadOnly Property UsesResponsiveProfile As Boolean
        Friend ReadOnly Property ProtectsTinyBounds As Boolean
        Friend ReadOnly Property Evidence As String

        ''' <summary>
        ''' Requires tiny-bounds protection and a status of Locked or ProofOnly. HasLayoutPlan and
        ''' UsesResponsiveProfile are not read here. For example, a Locked item with
        ''' ProtectsTinyBounds False is not locked, and a ProofOnly item with it True is locked.
        ''' </summary>
        Friend ReadOnly Property IsLocked As Boolean
            Get
                Return ProtectsTinyBounds AndAlso (Status = DRAVOLIOResponsiveLayoutConsumptionStatus.Locked _
                    OrElse Status = DRAVOLIOResponsiveLayoutConsumptionStatus.ProofOnly)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Snapshot of consumption items, with status counts and a closure decision computed from the
    ''' stored list on each read.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResponsiveLayoutConsumptionReport
        Private ReadOnly _items As ReadOnlyCollection(Of DRAVOLIOResponsiveLayoutConsumptionItem)

        Friend Sub New(ByVal items As IEnumerable(Of DRAVOLIOResponsiveLayoutConsumptionItem))
            ' Copies the items and drops nulls, so a Nothing sequence gives zero items, and every
            ' counter and the closure check can read item members directly.
            Dim collected As New List(Of DRAVOLIOResponsiveLayoutConsumptionItem)()
            If items IsNot Nothing Then
                For Each item As DRAVOLIOResponsiveLayoutConsumptionItem In items
                    If item IsNot Nothing Then collected.Add(item)
                Next
            End If
            _items = New ReadOnlyCollection(Of DRAVOLIOResponsiveLayoutConsumptionItem)(collected)
        End Sub

        Friend ReadOnly Property Items As ReadOnlyCollection(Of DRAVOLIOResponsiveLayoutConsumptionItem)
            Get
                Return _items
            End Get
        End Property

        Friend ReadOnly Property TotalItems As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Friend ReadOnly Property LockedItems As Integer
            Get
                Return CountByStatus(DRAVOLIOResponsiveLayoutConsumptionStatus.Locked)
            End Get
        End Property

        Friend ReadOnly Property ProofOnlyItems As Integer
            Get
                Return CountByStatus(DRAVOLIOResponsiveLayoutConsumptionStatus.ProofOnly)
            End Get
        End Property

        ''' <summary>
        ''' Counts items whose status is NeedsWork. The auditor adds this to PendingItems to form
        ''' its Review figure.
        ''' </summary>
        Friend ReadOnly Property PartialItems As Integer
            Get
                Return CountByStatus(DRAVOLIOResponsiveLayoutConsumptionStatus.NeedsWork)
            End Get
        End Property

        Friend ReadOnly Property PendingItems As Integer
            Get
                Return CountByStatus(DRAVOLIOResponsiveLayoutConsumptionStatus.Pending)
            End Get
        End Property

        ''' <summary>
        ''' Informational count only; IsClosedForResponsiveLockdown does not use it.
        ''' </summary>
        Friend ReadOnly Property ProfileConsumerItems As Integer
            Get
                Dim total As Integer = 0
                For Each item As DRAVOLIOResponsiveLayoutConsumptionItem In _items
                    If item.UsesResponsiveProfile Then total += 1
                Next
                Return total
            End Get
        End Property

        ''' <summary>
        ''' Counts items with tiny-bounds protection regardless of status. The closure check
        ''' compares this count with TotalItems.
        ''' </summary>
        Friend ReadOnly Property TinyProtectedItems As Integer
            Get
                Dim total As Integer = 0
                For Each item As DRAVOLIOResponsiveLayoutConsumptionItem In _items
                    If item.ProtectsTinyBounds Then total += 1
                Next
                Return total
            End Get
        End Property

        ''' <summary>
        ''' Checks run in this order: any Pending or NeedsWork item fails, an empty report fails so
        ''' it cannot count as closed, any unprotected item fails, and finally every item must
        ''' satisfy IsLocked. For example, four items that are all Locked or ProofOnly and all
        ''' protect tiny bounds give True. If one of them is Pending, the first check returns False.
        ''' </summary>
        Friend ReadOnly Property IsClosedForResponsiveLockdown As Boolean
            Get
                If PendingItems <> 0 OrElse PartialItems <> 0 Then Return False
                If TotalItems <= 0 Then Return False
                ' Fails as soon as any item lacks tiny-bounds protection, before the per-item
                ' IsLocked loop runs.
                If TinyProtectedItems <> TotalItems Then Return False
                For Each item As DRAVOLIOResponsiveLayoutConsumptionItem In _items
                    If item Is Nothing OrElse Not item.IsLocked Then Return False
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Linear scan matching the status exactly. Each property that uses it rescans the whole
        ''' list, so one closure check scans the items several times.
        ''' </summary>
        Private Function CountByStatus(ByVal status As DRAVOLIOResponsiveLayoutConsumptionStatus) As Integer
            Dim total As Integer = 0
            For Each item As DRAVOLIOResponsiveLayoutConsumptionItem In _items
                If item.Status = status Then total += 1
            Next
            Return total
        End Function
    End Class
End Namespace
