Option Explicit On
Option Strict On
Option Infer Off

Namespace ZenleNor.Virtualization

    ''' <summary>
    ''' Manifest final de cierre gubernamental para la capa de virtualización.
    ''' Resume el cierre ya cubierto por pruebas de producto, benchmark, gobernanza y lockdown.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationGovernanceClosureManifest

        ''' <summary>
        ''' The three name lists are fixed at construction and hold distinct, trimmed, non-empty
        ''' entries in first-seen order.
        ''' </summary>
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)
        Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)
        ''' <summary>
        ''' Status is assigned only in the constructor, as are the other fields here, so a manifest
        ''' keeps the values it was built with. Status is not checked against the report.
        ''' </summary>
        Private _Status As DRAVOLIOVirtualizationGovernanceClosureStatus
        ''' <summary>
        ''' The report is held by reference. HasCompleteScaleGovernanceChain reads its
        ''' IsReadyForCommercialLockdown each time it is evaluated; the value is not captured at
        ''' construction.
        ''' </summary>
        Private _CommercialProofReport As DRAVOLIOVirtualizationCommercialProofReport
        Private _ClosureName As String
        Private _ClosureId As String
        Private _Summary As String

        ''' <summary>
        ''' Only the proof report is required. Null text becomes empty and null sequences become
        ''' empty lists. Status is stored as given and not checked against the report, so IsClosed
        ''' rechecks the chain itself.
        ''' </summary>
        Friend Sub New(ByVal status As DRAVOLIOVirtualizationGovernanceClosureStatus, _
                       ByVal commercialProofReport As DRAVOLIOVirtualizationCommercialProofReport, _
                       ByVal closureName As String, _
                       ByVal closureId As String, _
                       ByVal requiredGateNames As IEnumerable(Of String), _
                       ByVal evidenceReportNames As IEnumerable(Of String), _
                       ByVal ownershipContracts As IEnumerable(Of String), _
                       ByVal summary As String)

            ' HasCompleteScaleGovernanceChain dereferences the report with no null check, so
            ' rejecting null here keeps IsClosed and HasClosureBlocker from throwing
            ' NullReferenceException later.
            If commercialProofReport Is Nothing Then
                Throw New ArgumentNullException("commercialProofReport")
            End If

            ' Any enum value is accepted, including values outside the defined members. Such a
            ' value is never equal to Closed, so IsClosed returns False.
            _Status = status
            _CommercialProofReport = commercialProofReport
            ' For example, "  Final  " is stored as "Final". A null or all-space name becomes
            ' empty, and the chain check then fails on the name alone.
            _ClosureName = NormalizeText(closureName)
            _ClosureId = NormalizeText(closureId)
            ' NormalizeList builds a new list, so later changes to the caller's sequences do not
            ' reach the manifest.
            _requiredGateNames = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
            _evidenceReportNames = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
            _ownershipContracts = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(ownershipContracts))
            ' A null or blank summary is stored as an empty string. Nothing here reads the
            ' summary, so it does not affect closure.
            _Summary = NormalizeText(summary)
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOVirtualizationGovernanceClosureStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property CommercialProofReport As DRAVOLIOVirtualizationCommercialProofReport
            Get
                Return _CommercialProofReport
            End Get
        End Property

        Friend ReadOnly Property ClosureName As String
            Get
                Return _ClosureName
            End Get
        End Property

        Friend ReadOnly Property ClosureId As String
            Get
                Return _ClosureId
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                Return _Summary
            End Get
        End Property

        ''' <summary>
        ''' The ReadOnlyCollection wraps a list that only it references. Callers cannot add or
        ''' remove entries, and the contents never change after construction.
        ''' </summary>
        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
            Get
                Return _requiredGateNames
            End Get
        End Property

        Friend ReadOnly Property EvidenceReportNames As IReadOnlyList(Of String)
            Get
                Return _evidenceReportNames
            End Get
        End Property

        Friend ReadOnly Property OwnershipContracts As IReadOnlyList(Of String)
            Get
                Return _ownershipContracts
            End Get
        End Property

        ''' <summary>
        ''' Counts are of distinct names after normalization, so a repeated entry counts once.
        ''' Evidence needs at least 15 names and ownership at least 12; the factory lists hold 15
        ''' and 14.
        ''' </summary>
        Friend ReadOnly Property HasCompleteScaleGovernanceChain As Boolean
            Get
                ' AndAlso short-circuits, so the report is read only after all the local checks
                ' pass. For a factory-built manifest, the name is non-blank and the id is fixed.
                ' The counts are 3 ≥ 3, 15 ≥ 15 and 14 ≥ 12, so the report's readiness decides the
                ' result.
                Return Not String.IsNullOrWhiteSpace(ClosureName) AndAlso _
                       Not String.IsNullOrWhiteSpace(ClosureId) AndAlso _
                       RequiredGateNames.Count >= 3 AndAlso _
                       EvidenceReportNames.Count >= 15 AndAlso _
                       OwnershipContracts.Count >= 12 AndAlso _
                       CommercialProofReport.IsReadyForCommercialLockdown
            End Get
        End Property

        Friend ReadOnly Property IsClosed As Boolean
            Get
                ' Both conditions are needed. A manifest built directly with Closed status but
                ' short lists or an unready report is not closed.
                Return Status = DRAVOLIOVirtualizationGovernanceClosureStatus.Closed AndAlso _
                       HasCompleteScaleGovernanceChain
            End Get
        End Property

        Friend ReadOnly Property HasClosureBlocker As Boolean
            Get
                ' This is exactly the negation of IsClosed, so the two must be changed together.
                Return Status <> DRAVOLIOVirtualizationGovernanceClosureStatus.Closed OrElse _
                       Not HasCompleteScaleGovernanceChain
            End Get
        End Property

        ''' <summary>
        ''' Status and summary come from the same report, so the summary text always matches the
        ''' status.
        ''' </summary>
        Friend Shared Function CreateFromCommercialProofReport(ByVal commercialProofReport As DRAVOLIOVirtualizationCommercialProofReport, _
                                                               ByVal closureName As String) As DRAVOLIOVirtualizationGovernanceClosureManifest
            ' This check is repeated because ResolveStatus reads the report before the constructor
            ' runs. Without it, a null report would fail there with NullReferenceException instead
            ' of ArgumentNullException.
            If commercialProofReport Is Nothing Then
                Throw New ArgumentNullException("commercialProofReport")
            End If

            ' The status must be computed first because ResolveSummary picks its text from it.
            Dim status As DRAVOLIOVirtualizationGovernanceClosureStatus = ResolveStatus(commercialProofReport)
            ' A null or blank name falls back to the default; any other name is trimmed.
            Dim effectiveClosureName As String = If(String.IsNullOrWhiteSpace(closureName), "ZenleNor Virtualization Final Closure", closureName.Trim())
            ' The identifier is a constant, so every manifest from this factory shares the same
            ' ClosureId whatever name is given.
            Dim closureId As String = "DRAVOLIO-VIRTUALIZATION-FINAL-CLOSURE-2026-06-18"

            ' The lists passed here are already read-only, but the constructor copies them again
            ' through NormalizeList. Trace: when all sub-reports are present and every report flag
            ' is True, the status is Closed and the chain check passes, so IsClosed returns True.
            Return New DRAVOLIOVirtualizationGovernanceClosureManifest( _
                status, _
                commercialProofReport, _
                effectiveClosureName, _
                closureId, _
                CreateRequiredGateNames(), _
                CreateEvidenceReportNames(), _
                CreateOwnershipContracts(), _
                ResolveSummary(status, commercialProofReport))
        End Function

        ''' <summary>
        ''' The caller must pass a non-null report; every branch dereferences it without checking.
        ''' </summary>
        Private Shared Function ResolveStatus(ByVal commercialProofReport As DRAVOLIOVirtualizationCommercialProofReport) As DRAVOLIOVirtualizationGovernanceClosureStatus
            ' Checks run in order and the first failure decides. Missing sub-reports outrank
            ' consumer bypass, which outranks an unready proof report.
            If commercialProofReport.BenchmarkSummary Is Nothing OrElse _
               commercialProofReport.IntegrationReport Is Nothing OrElse _
               commercialProofReport.ProfessionalReadinessReport Is Nothing Then
                ' For example, a report with no IntegrationReport and ConsumerIntegrationReady
                ' False gets IncompleteGovernance, not BlockedByConsumerBypass.
                Return DRAVOLIOVirtualizationGovernanceClosureStatus.IncompleteGovernance
            End If

            ' Either flag being False is enough to block.
            If Not commercialProofReport.ConsumerIntegrationReady OrElse _
               Not commercialProofReport.AllBindingsRequireInvalidationAndBoundaryAudit Then
                Return DRAVOLIOVirtualizationGovernanceClosureStatus.BlockedByConsumerBypass
            End If

            ' Closed is only reachable when this flag is True. A factory manifest with Closed
            ' status therefore also passes the final condition of HasCompleteScaleGovernanceChain.
            If Not commercialProofReport.IsReadyForCommercialLockdown Then
                Return DRAVOLIOVirtualizationGovernanceClosureStatus.BlockedByCommercialProof
            End If

            ' Reaching this line means all three sub-reports are present and all three report
            ' flags are True.
            Return DRAVOLIOVirtualizationGovernanceClosureStatus.Closed
        End Function

        Private Shared Function ResolveSummary(ByVal status As DRAVOLIOVirtualizationGovernanceClosureStatus, _
                                               ByVal commercialProofReport As DRAVOLIOVirtualizationCommercialProofReport) As String
            ' Case Else covers IncompleteGovernance and any undefined status value.
            Select Case status
                ' Each branch returns fixed text, so two manifests with the same status carry
                ' identical summaries.
                Case DRAVOLIOVirtualizationGovernanceClosureStatus.Closed
                    Return "Virtualization is closed for commercial scale: benchmarks, shared consumers, invalidation, boundary audit, measurement cache, recycle pool, and scroll-to-index ownership are all governed."
                Case DRAVOLIOVirtualizationGovernanceClosureStatus.BlockedByConsumerBypass
                    Return "Virtualization closure is blocked because one or more heavy consumers bypass shared-controller, invalidation, or boundary-audit governance."
                Case DRAVOLIOVirtualizationGovernanceClosureStatus.BlockedByCommercialProof
                    Return "Virtualization closure is blocked because the commercial proof report is not ready for lockdown."
                Case Else
                    Return "Virtualization closure is incomplete because one or more required proof reports are missing."
            End Select
        End Function

        ''' <summary>
        ''' Three entries are exactly the minimum HasCompleteScaleGovernanceChain requires. Removing
        ''' one, or making two equal after trimming, leaves the chain incomplete.
        ''' </summary>
        Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)( _
                New List(Of String) From { _
                    "tools/quality/Run-ZenleNorQuality.ps1 :: VirtualizationBenchmarkSuite", _
                    "tools/quality/Run-ZenleNorQuality.ps1 :: VirtualizationIntegrationGate", _
                    "tools/quality/Run-ZenleNorQuality.ps1 :: VirtualizationProfessionalReadinessGate" _
                })
        End Function

        ''' <summary>
        ''' Fifteen entries are exactly the evidence minimum. Deleting one, or adding a duplicate in
        ''' place of one, makes IsClosed False even when the status is Closed.
        ''' </summary>
        Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)( _
                New List(Of String) From { _
                    "DRAVOLIO_VIRTUALIZED_ITEMS_SYSTEM_PHASE2.md", _
                    "DRAVOLIO_VIRTUALIZATION_SYSTEM.md", _
                    "DRAVOLIO_POST_PHASE2_FOUNDATION_COHESION_AUDIT.md", _
                    "DRAVOLIO_POST_PHASE2_VIRTUALIZATION_INTEGRITY_COHESION_AUDIT_2026_06_14.md", _
                    "DRAVOLIO_POST_PHASE2_VIRTUALIZATION_PRODUCTION_HARDENING_PASS_2026_06_14.md", _
                    "DRAVOLIO_POST_PHASE2_VIRTUALIZATION_CONSUMER_BOUNDARY_HARDENING_PASS_2026_06_14.md", _
                    "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_PROFESSIONAL_HARDENING_PASS.md", _
                    "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_CONSUMER_INTEGRATION_DIAGNOSTICS_LOCKDOWN_PASS1.md", _
                    "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_LINEAR_CONSUMERS_LOCKDOWN_PASS2.md", _
                    "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_LISTVIEW_CONSUMER_LOCKDOWN_PASS3.md", _
                    "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_TREEVIEW_CONSUMER_LOCKDOWN_PASS4.md", _
                    "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_TILEGRID_LARGEICON_LOCKDOWN_PASS5.md", _
                    "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_FILEEXPLORER_COMPOSED_CONSUMER_LOCKDOWN_PASS6.md", _
                    "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_FINAL_LOCKDOWN_COMMERCIAL_PROOF_PASS7.md", _
                    "DRAVOLIO_VIRTUALIZATION_FINAL_CLOSURE_COMMERCIAL_SCALE_GOVERNANCE_2026_06_18.md" _
                })
        End Function

        ''' <summary>
        ''' Fourteen entries are two above the ownership minimum of twelve. Two names could be
        ''' dropped, or two made duplicates, before that check fails.
        ''' </summary>
        Private Shared Function CreateOwnershipContracts() As IReadOnlyList(Of String)
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)( _
                New List(Of String) From { _
                    "DRAVOLIOVirtualizedItemsController", _
                    "DRAVOLIOVirtualizationMeasurementCache", _
                    "DRAVOLIOVirtualizationRecyclePool", _
                    "DRAVOLIOVirtualizationRealizationPlan", _
                    "DRAVOLIOVirtualizationScrollRequest", _
                    "DRAVOLIOVirtualizationAutoInvalidationCoordinator", _
                    "DRAVOLIOVirtualizationBenchmarkSuite", _
                    "DRAVOLIOVirtualizationBenchmarkSummary", _
                    "DRAVOLIOVirtualizationConsumerCatalog", _
                    "DRAVOLIOVirtualizationIntegrationGate", _
                    "DRAVOLIOLinearVirtualizationConsumerCoordinator", _
                    "DRAVOLIOTileGridVirtualizationConsumerCoordinator", _
                    "DRAVOLIOVirtualizationCommercialProofReport", _
                    "DRAVOLIOVirtualizationCommercialProofGate" _
                })
        End Function

        ''' <summary>
        ''' Trim removes whitespace at both ends. For example, "  x " becomes "x", and "   " or
        ''' Nothing becomes "".
        ''' </summary>
        Private Shared Function NormalizeText(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Null input yields an empty list. Duplicates are found after trimming with List.Contains,
        ''' which compares strings ordinally and case-sensitively.
        ''' </summary>
        Private Shared Function NormalizeList(ByVal values As IEnumerable(Of String)) As List(Of String)
            ' The result keeps the order in which each distinct value is first seen in the input.
            Dim result As New List(Of String)

            ' A null sequence gives an empty list, which fails any of the minimum-count checks.
            If values Is Nothing Then
                Return result
            End If

            For Each item As String In values
                Dim normalized As String = NormalizeText(item)
                ' Empty strings are dropped and only the first copy of each value is kept. For
                ' example, {" A", "A", "", "a"} becomes {"A", "a"}, because the comparison is
                ' case-sensitive. Contains scans the whole list for each item, so cost grows with
                ' the square of the input size.
                If normalized.Length > 0 AndAlso Not result.Contains(normalized) Then
                    result.Add(normalized)
                End If
            Next

            ' The caller wraps this list in a ReadOnlyCollection and keeps no other reference to
            ' it.
            Return result
        End Function

    End Class

End Namespace
