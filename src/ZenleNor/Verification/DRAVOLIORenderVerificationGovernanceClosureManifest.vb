' Builds and holds an immutable closure record for render verification from the four counts of an
' inventory snapshot. CreateFromInventorySnapshot picks a status with ResolveStatus, a matching
' summary, and fixed lists of gate names, report names and ownership contracts, then hands
' everything to the constructor. The constructor trims text, clamps counts and removes duplicates
' from the lists. The derived properties build on each other: scene coverage feeds the
' evidence-chain check, and that check together with the status decides IsClosed and its inverse
' HasClosureBlocker.
Namespace ZenleNor.Verification

    ''' <summary>
    ''' Formal closure manifest for the Render Verification governance chain.
    ''' The manifest does not execute technical gates. It binds the catalog, registry,
    ''' capture host, approval policy, inventory, dashboard, and evidence reports into
    ''' one auditable closure contract.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationGovernanceClosureManifest

        ''' <summary>
        ''' The constructor copies each list and wraps it read-only, so later changes to the
        ''' caller's sequences do not reach the manifest.
        ''' </summary>
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)
        Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)

        ''' <summary>
        ''' Counts below zero are stored as zero, and text is trimmed, with null becoming empty. The
        ''' status is stored as given and is not checked against the counts.
        ''' </summary>
        Friend Sub New(status As DRAVOLIORenderVerificationGovernanceClosureStatus,
                       closureName As String,
                       manifestId As String,
                       targetCount As Integer,
                       scenarioCount As Integer,
                       componentKeyCount As Integer,
                       registeredSceneCount As Integer,
                       requiredGateNames As IEnumerable(Of String),
                       evidenceReportNames As IEnumerable(Of String),
                       ownershipContracts As IEnumerable(Of String),
                       summary As String)
            Me.Status = status
            Me.ClosureName = NormalizeText(closureName)
            Me.ManifestId = NormalizeText(manifestId)
            Me.TargetCount = Math.Max(0, targetCount)
            Me.ScenarioCount = Math.Max(0, scenarioCount)
            Me.ComponentKeyCount = Math.Max(0, componentKeyCount)
            Me.RegisteredSceneCount = Math.Max(0, registeredSceneCount)
            ' Each list passes through NormalizeList, so duplicate or blank names lower the counts
            ' that HasCompleteEvidenceGovernanceChain compares with its minimums.
            _requiredGateNames = New List(Of String)(NormalizeList(requiredGateNames)).AsReadOnly()
            _evidenceReportNames = New List(Of String)(NormalizeList(evidenceReportNames)).AsReadOnly()
            _ownershipContracts = New List(Of String)(NormalizeList(ownershipContracts)).AsReadOnly()
            Me.Summary = NormalizeText(summary)
        End Sub

        Friend ReadOnly Property Status As DRAVOLIORenderVerificationGovernanceClosureStatus
        Friend ReadOnly Property ClosureName As String
        Friend ReadOnly Property ManifestId As String
        Friend ReadOnly Property TargetCount As Integer
        Friend ReadOnly Property ScenarioCount As Integer
        Friend ReadOnly Property ComponentKeyCount As Integer
        Friend ReadOnly Property RegisteredSceneCount As Integer
        Friend ReadOnly Property Summary As String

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

        Friend ReadOnly Property HasSceneRegistryCoverage As Boolean
            Get
                ' With 5 targets, 3 scenarios, 12 component keys and 11 registered scenes, the
                ' result is False because one key has no scene; with 12 or more scenes it is True.
                ' A zero in any of the first three counts gives False.
                Return TargetCount > 0 AndAlso
                       ScenarioCount > 0 AndAlso
                       ComponentKeyCount > 0 AndAlso
                       RegisteredSceneCount >= ComponentKeyCount
            End Get
        End Property

        Friend ReadOnly Property HasCompleteEvidenceGovernanceChain As Boolean
            Get
                ' The minimums are two gates, ten reports and eight contracts. The factory
                ' supplies three, thirteen and fourteen, plus a nonblank name and identifier, so
                ' for a factory-built manifest this reduces to HasSceneRegistryCoverage.
                Return Not String.IsNullOrWhiteSpace(ClosureName) AndAlso
                       Not String.IsNullOrWhiteSpace(ManifestId) AndAlso
                       RequiredGateNames.Count >= 2 AndAlso
                       EvidenceReportNames.Count >= 10 AndAlso
                       OwnershipContracts.Count >= 8 AndAlso
                       HasSceneRegistryCoverage
            End Get
        End Property

        Friend ReadOnly Property IsClosed As Boolean
            Get
                ' Both the recorded status and the recomputed chain are required, so a manifest
                ' constructed directly with Closed status but too few entries is not closed.
                Return Status = DRAVOLIORenderVerificationGovernanceClosureStatus.Closed AndAlso
                       HasCompleteEvidenceGovernanceChain
            End Get
        End Property

        Friend ReadOnly Property HasClosureBlocker As Boolean
            Get
                ' By De Morgan's law this is always the exact negation of IsClosed.
                Return Status <> DRAVOLIORenderVerificationGovernanceClosureStatus.Closed OrElse
                       Not HasCompleteEvidenceGovernanceChain
            End Get
        End Property

        Friend Shared Function CreateFromInventorySnapshot(snapshot As DRAVOLIORenderVerificationInventorySnapshot,
                                                           closureName As String) As DRAVOLIORenderVerificationGovernanceClosureManifest
            ' A null snapshot throws rather than producing a manifest with zero counts.
            If snapshot Is Nothing Then
                Throw New ArgumentNullException(NameOf(snapshot))
            End If

            Dim closureStatus = ResolveStatus(snapshot)
            ' A blank closure name falls back to a default title; any other name is trimmed.
            Dim stableClosureName = If(String.IsNullOrWhiteSpace(closureName),
                                       "ZenleNor Render Verification Final Closure",
                                       closureName.Trim())
            ' The identifier is a constant, so every manifest from this factory carries the same
            ' ID whatever the snapshot holds.
            Dim stableManifestId = "DRAVOLIO-RENDER-VERIFICATION-FINAL-CLOSURE-2026-06-18"

            Return New DRAVOLIORenderVerificationGovernanceClosureManifest(
                closureStatus,
                stableClosureName,
                stableManifestId,
                snapshot.TargetCount,
                snapshot.ScenarioCount,
                snapshot.ComponentKeyCount,
                snapshot.RegisteredSceneCount,
                CreateRequiredGateNames(),
                CreateEvidenceReportNames(),
                CreateOwnershipContracts(),
                ResolveSummary(closureStatus, snapshot))
        End Function

        Private Shared Function ResolveStatus(snapshot As DRAVOLIORenderVerificationInventorySnapshot) As DRAVOLIORenderVerificationGovernanceClosureStatus
            ' Missing facts are checked before scene coverage, so a snapshot with zero component
            ' keys is IncompleteGovernance even though its registered count cannot fall short.
            If snapshot.TargetCount <= 0 OrElse
               snapshot.ScenarioCount <= 0 OrElse
               snapshot.ComponentKeyCount <= 0 Then
                Return DRAVOLIORenderVerificationGovernanceClosureStatus.IncompleteGovernance
            End If

            ' With 4 targets, 6 scenarios, 10 keys and 9 registered scenes, the result is
            ' BlockedBySceneRegistry; with 10 or more scenes it is Closed. These tests match
            ' HasSceneRegistryCoverage, so Closed here implies coverage there.
            If snapshot.RegisteredSceneCount < snapshot.ComponentKeyCount Then
                Return DRAVOLIORenderVerificationGovernanceClosureStatus.BlockedBySceneRegistry
            End If

            Return DRAVOLIORenderVerificationGovernanceClosureStatus.Closed
        End Function

        Private Shared Function ResolveSummary(status As DRAVOLIORenderVerificationGovernanceClosureStatus,
                                               snapshot As DRAVOLIORenderVerificationInventorySnapshot) As String
            ' Each status maps to one fixed sentence. Case Else covers IncompleteGovernance and
            ' any other value of the enumeration.
            Select Case status
                Case DRAVOLIORenderVerificationGovernanceClosureStatus.Closed
                    Return "Render Verification is closed: the catalog, registry, deterministic capture host, approval policy, surface material proof catch-up, dashboard gateway, and evidence reports form one owned chain."
                Case DRAVOLIORenderVerificationGovernanceClosureStatus.BlockedBySceneRegistry
                    Return "Render Verification is blocked because one or more catalog component keys do not have registered deterministic capture scenes."
                Case DRAVOLIORenderVerificationGovernanceClosureStatus.BlockedByEvidencePolicy
                    Return "Render Verification is blocked because the evidence or approval policy chain is not commercially acceptable."
                Case Else
                    Return "Render Verification is incomplete because required catalog or evidence-governance facts are missing."
            End Select
        End Function

        ''' <summary>
        ''' The list is returned read-only, and the constructor copies it again through
        ''' NormalizeList.
        ''' </summary>
        Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
            Return New List(Of String) From {
                "tools/quality/Run-ZenleNorQuality.ps1 :: RenderVerificationCoverageGraph",
                "tools/quality/Run-ZenleNorQuality.ps1 :: RenderVerificationReadinessGate",
                "tools/quality/Run-ZenleNorQuality.ps1 :: SurfaceMaterialRenderProofGate"
            }.AsReadOnly()
        End Function

        ''' <summary>
        ''' These are thirteen distinct names, above the minimum of ten that the evidence-chain
        ''' check requires.
        ''' </summary>
        Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
            Return New List(Of String) From {
                "DRAVOLIO_RENDER_VERIFICATION_SYSTEM_PHASE1.md",
                "DRAVOLIO_RENDER_VERIFICATION_APPROVAL_POLICY_HARDENING_PASS1.md",
                "DRAVOLIO_RENDER_VERIFICATION_RUNTIME_PERFORMANCE_COMPLETION_FIX2.md",
                "DRAVOLIO_RENDER_VERIFICATION_UNIFIED_TARGET_CATALOG_PASS2.md",
                "DRAVOLIO_RENDER_VERIFICATION_GATE_HARDENING_PASS3.md",
                "DRAVOLIO_RENDER_VERIFICATION_DETERMINISTIC_CAPTURE_HOST_PASS4.md",
                "DRAVOLIO_RENDER_VERIFICATION_COVERAGE_MATRIX_EXPANSION_PASS5.md",
                "DRAVOLIO_RENDER_VERIFICATION_REAL_RUNTIME_TESTS_PASS6.md",
                "DRAVOLIO_RENDER_VERIFICATION_LOCKDOWN_PASS7.md",
                "DRAVOLIO_RENDER_VERIFICATION_SYSTEM_PROOF_INVENTORY_SNAPSHOT.md",
                "DRAVOLIO_RENDER_VERIFICATION_COMMERCIAL_DASHBOARD_GATEWAY.md",
                "DRAVOLIO_RENDER_VERIFICATION_SURFACE_MATERIAL_PROOF_CATCHUP_2026_06_20.md",
                "DRAVOLIO_RENDER_VERIFICATION_FINAL_CLOSURE_EVIDENCE_GOVERNANCE_2026_06_18.md"
            }.AsReadOnly()
        End Function

        ''' <summary>
        ''' These are fourteen distinct names, above the minimum of eight that the evidence-chain
        ''' check requires.
        ''' </summary>
        Private Shared Function CreateOwnershipContracts() As IReadOnlyList(Of String)
            Return New List(Of String) From {
                "DRAVOLIORenderVerificationTargetCatalog",
                "DRAVOLIORenderVerificationCaptureSceneRegistry",
                "DRAVOLIORenderVerificationCaptureHost",
                "DRAVOLIORenderVerificationThemeResolver",
                "DRAVOLIORenderVerificationGate",
                "DRAVOLIORenderVerificationRunner",
                "DRAVOLIORenderBaselineStore",
                "DRAVOLIORenderImageComparer",
                "DRAVOLIORenderDifferenceImageWriter",
                "DRAVOLIORenderVerification.CreateSnapshot",
                "DRAVOLIORenderVerification.AttachDashboard",
                "DRAVOLIORenderVerificationInventorySnapshotBuilder",
                "DRAVOLIORenderVerificationSurfaceMaterialProofAudit",
                "DRAVOLIORenderVerificationSurfaceMaterialProofReport"
            }.AsReadOnly()
        End Function

        ''' <summary>
        ''' The constructor uses this for every text field, and NormalizeList uses it for each item.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim items As New List(Of String)()
            ' A null sequence gives an empty list, which then fails the evidence-chain minimums.
            If values Is Nothing Then Return items

            For Each item In values
                Dim text = NormalizeText(item)
                ' Comparison uses default case-sensitive string equality, so "Gate" and "gate"
                ' both survive, and items keep the order in which they first appear. For example,
                ' {" A", "A", "", "a"} becomes {"A", "a"}.
                If text.Length > 0 AndAlso Not items.Contains(text) Then items.Add(text)
            Next
            Return items
        End Function

    End Class

End Namespace
