' Builds and evaluates a read-only release-readiness record for the SDK: counts, boolean facts and
' name lists that together decide whether a release may ship. CreateCurrent passes fixed facts to
' CreateFromFacts, which derives a status with ResolveStatus and a matching summary with
' ResolveSummary, attaches four fixed name lists, and then calls the constructor. The constructor
' trims text and rebuilds each list through NormalizeList, so every stored list has no blanks and
' no repeats. Readers then query HasCompleteSdkReleaseChain, IsReady and HasReleaseBlocker, which
' check the stored facts again apart from the stored status.
Namespace ZenleNor.Certification

    ''' <summary>
    ''' SDK 发布就绪与公共契约冻结清单。
    ''' 
    ''' 它不搬运任何实现逻辑，只把 Gate、证据、公共契约、打包、消费者边界和
    ''' ownership 收敛成可校验、可报告的发布审查对象。
    ''' </summary>
    Friend NotInheritable Class ZenleNorSdkReleaseReadinessManifest
        ''' <summary>
        ''' Backing lists for the four list properties. Each is a read-only wrapper over a new list
        ''' that NormalizeList builds in the constructor, so later changes to the caller's source
        ''' sequence are not seen here.
        ''' </summary>
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)
        Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)
        Private ReadOnly _publicNamespaceCategories As IReadOnlyList(Of String)

        ''' <summary>
        ''' Stores the status exactly as given and does not recompute it from the flags, so a direct
        ''' caller can build a manifest whose Status disagrees with its facts.
        ''' HasCompleteSdkReleaseChain, IsReady and HasReleaseBlocker check those facts again.
        ''' Counts are not range-checked here. Text inputs go through NormalizeText, so a Nothing
        ''' name, id or summary becomes an empty string rather than Nothing.
        ''' </summary>
        Friend Sub New(status As ZenleNorSdkReleaseReadinessStatus,
                       releaseName As String,
                       releaseId As String,
                       canonicalPublicTypeCount As Integer,
                       canonicalPublicMemberCount As Integer,
                       expectedSdkHarnessCount As Integer,
                       hasCanonicalPublicApiFreeze As Boolean,
                       hasCanonicalPublicMemberFreeze As Boolean,
                       hasPublicNamespaceManifestClassification As Boolean,
                       hasFriendFirstImplementationBoundary As Boolean,
                       hasPackagingContract As Boolean,
                       hasConsumerBoundaryDocumentation As Boolean,
                       hasCertificationCenterEvidence As Boolean,
                       hasCommercialGateRegistration As Boolean,
                       hasNoPublicTelemetryApi As Boolean,
                       hasNoDemoOwnedPlatformLogic As Boolean,
                       hasMonitoredCompatibilityDebt As Boolean,
                       requiredGateNames As IEnumerable(Of String),
                       evidenceReportNames As IEnumerable(Of String),
                       ownershipContracts As IEnumerable(Of String),
                       publicNamespaceCategories As IEnumerable(Of String),
                       summary As String)
            Me.Status = status
            Me.ReleaseName = NormalizeText(releaseName)
            Me.ReleaseId = NormalizeText(releaseId)
            Me.CanonicalPublicTypeCount = canonicalPublicTypeCount
            Me.CanonicalPublicMemberCount = canonicalPublicMemberCount
            Me.ExpectedSdkHarnessCount = expectedSdkHarnessCount
            Me.HasCanonicalPublicApiFreeze = hasCanonicalPublicApiFreeze
            Me.HasCanonicalPublicMemberFreeze = hasCanonicalPublicMemberFreeze
            Me.HasPublicNamespaceManifestClassification = hasPublicNamespaceManifestClassification
            Me.HasFriendFirstImplementationBoundary = hasFriendFirstImplementationBoundary
            Me.HasPackagingContract = hasPackagingContract
            Me.HasConsumerBoundaryDocumentation = hasConsumerBoundaryDocumentation
            Me.HasCertificationCenterEvidence = hasCertificationCenterEvidence
            Me.HasCommercialGateRegistration = hasCommercialGateRegistration
            Me.HasNoPublicTelemetryApi = hasNoPublicTelemetryApi
            Me.HasNoDemoOwnedPlatformLogic = hasNoDemoOwnedPlatformLogic
            Me.HasMonitoredCompatibilityDebt = hasMonitoredCompatibilityDebt
            ' Each list is copied through NormalizeList, even when it is already a read-only list
            ' from the Create* factories. Blank entries and repeats are dropped here, which
            ' directly lowers the Count values that HasCompleteSdkReleaseChain compares against 6.
            Me._requiredGateNames = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
            Me._evidenceReportNames = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
            Me._ownershipContracts = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(ownershipContracts))
            Me._publicNamespaceCategories = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(publicNamespaceCategories))
            Me.Summary = NormalizeText(summary)
        End Sub

        ''' <summary>
        ''' Auto-properties that are assigned only in the constructor and have no setters, so a
        ''' manifest never changes after it is created.
        ''' </summary>
        Friend ReadOnly Property Status As ZenleNorSdkReleaseReadinessStatus
        Friend ReadOnly Property ReleaseName As String
        Friend ReadOnly Property ReleaseId As String
        Friend ReadOnly Property CanonicalPublicTypeCount As Integer
        Friend ReadOnly Property CanonicalPublicMemberCount As Integer
        Friend ReadOnly Property ExpectedSdkHarnessCount As Integer
        Friend ReadOnly Property HasCanonicalPublicApiFreeze As Boolean
        Friend ReadOnly Property HasCanonicalPublicMemberFreeze As Boolean
        Friend ReadOnly Property HasPublicNamespaceManifestClassification As Boolean
        Friend ReadOnly Property HasFriendFirstImplementationBoundary As Boolean
        Friend ReadOnly Property HasPackagingContract As Boolean
        Friend ReadOnly Property HasConsumerBoundaryDocumentation As Boolean
        Friend ReadOnly Property HasCertificationCenterEvidence As Boolean
        Friend ReadOnly Property HasCommercialGateRegistration As Boolean
        Friend ReadOnly Property HasNoPublicTelemetryApi As Boolean
        Friend ReadOnly Property HasNoDemoOwnedPlatformLogic As Boolean
        Friend ReadOnly Property HasMonitoredCompatibilityDebt As Boolean
        Friend ReadOnly Property Summary As String

        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
            Get
                ' Returns the stored wrapper itself, so repeated reads give the same instance.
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

        Friend ReadOnly Property PublicNamespaceCategories As IReadOnlyList(Of String)
            Get
                Return _publicNamespaceCategories
            End Get
        End Property

        ''' <summary>
        ''' True only when both names are non-blank after trimming, the three counts equal their
        ''' exact expected values, every list holds at least six distinct non-blank entries, and all
        ''' ten positive facts are True. HasMonitoredCompatibilityDebt is not part of this check, so
        ''' debt alone never breaks the chain.
        ''' </summary>
        Friend ReadOnly Property HasCompleteSdkReleaseChain As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(ReleaseName) AndAlso
                       Not String.IsNullOrWhiteSpace(ReleaseId) AndAlso
                       CanonicalPublicTypeCount = 283 AndAlso
                       CanonicalPublicMemberCount = 3332 AndAlso
                       ExpectedSdkHarnessCount = 88 AndAlso
                       RequiredGateNames.Count >= 6 AndAlso
                       EvidenceReportNames.Count >= 6 AndAlso
                       OwnershipContracts.Count >= 6 AndAlso
                       PublicNamespaceCategories.Count >= 6 AndAlso
                       HasCanonicalPublicApiFreeze AndAlso
                       HasCanonicalPublicMemberFreeze AndAlso
                       HasPublicNamespaceManifestClassification AndAlso
                       HasFriendFirstImplementationBoundary AndAlso
                       HasPackagingContract AndAlso
                       HasConsumerBoundaryDocumentation AndAlso
                       HasCertificationCenterEvidence AndAlso
                       HasCommercialGateRegistration AndAlso
                       HasNoPublicTelemetryApi AndAlso
                       HasNoDemoOwnedPlatformLogic
            End Get
        End Property

        ''' <summary>
        ''' Requires both a complete chain and a shipping status. Because the debt flag is outside
        ''' the chain, a manifest resolved to ReadyWithMonitoring is still ready. A manifest built
        ''' directly with Status Ready but CanonicalPublicTypeCount 282 is not ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return HasCompleteSdkReleaseChain AndAlso
                       (Status = ZenleNorSdkReleaseReadinessStatus.Ready OrElse
                        Status = ZenleNorSdkReleaseReadinessStatus.ReadyWithMonitoring)
            End Get
        End Property

        ''' <summary>
        ''' Not simply the negation of IsReady: it flags the four blocking statuses or any
        ''' incomplete chain. A complete chain with status Ready or ReadyWithMonitoring gives False.
        ''' An incomplete chain gives True whatever the stored status is, because the final Not
        ''' check overrides a Ready status.
        ''' </summary>
        Friend ReadOnly Property HasReleaseBlocker As Boolean
            Get
                Return Status = ZenleNorSdkReleaseReadinessStatus.BlockedByPublicContractDrift OrElse
                       Status = ZenleNorSdkReleaseReadinessStatus.BlockedByPackagingContract OrElse
                       Status = ZenleNorSdkReleaseReadinessStatus.BlockedByConsumerBoundary OrElse
                       Status = ZenleNorSdkReleaseReadinessStatus.IncompleteGovernance OrElse
                       Not HasCompleteSdkReleaseChain
            End Get
        End Property

        ''' <summary>
        ''' Traced through ResolveStatus, these facts pass all four blocking checks and the debt
        ''' flag is False, so the result has status Ready and the Ready summary. The chain is also
        ''' complete because the counts match the exact values HasCompleteSdkReleaseChain expects.
        ''' Changing the type or member count here alone gives BlockedByPublicContractDrift, and
        ''' changing the harness count gives IncompleteGovernance.
        ''' </summary>
        Friend Shared Function CreateCurrent() As ZenleNorSdkReleaseReadinessManifest
            Return CreateFromFacts(
                "ZenleNor SDK Release Readiness & API Contract Freeze",
                canonicalPublicTypeCount:=283,
                canonicalPublicMemberCount:=3332,
                expectedSdkHarnessCount:=88,
                hasCanonicalPublicApiFreeze:=True,
                hasCanonicalPublicMemberFreeze:=True,
                hasPublicNamespaceManifestClassification:=True,
                hasFriendFirstImplementationBoundary:=True,
                hasPackagingContract:=True,
                hasConsumerBoundaryDocumentation:=True,
                hasCertificationCenterEvidence:=True,
                hasCommercialGateRegistration:=True,
                hasNoPublicTelemetryApi:=True,
                hasNoDemoOwnedPlatformLogic:=True,
                hasMonitoredCompatibilityDebt:=False)
        End Function

        ''' <summary>
        ''' Builds a manifest from a set of facts. Status and summary are derived here rather than
        ''' supplied, so they stay consistent with the flags. The release id and the four name lists
        ''' are fixed whatever the arguments are; only the name, the counts and the flags vary.
        ''' </summary>
        Friend Shared Function CreateFromFacts(releaseName As String,
                                               canonicalPublicTypeCount As Integer,
                                               canonicalPublicMemberCount As Integer,
                                               expectedSdkHarnessCount As Integer,
                                               hasCanonicalPublicApiFreeze As Boolean,
                                               hasCanonicalPublicMemberFreeze As Boolean,
                                               hasPublicNamespaceManifestClassification As Boolean,
                                               hasFriendFirstImplementationBoundary As Boolean,
                                               hasPackagingContract As Boolean,
                                               hasConsumerBoundaryDocumentation As Boolean,
                                               hasCertificationCenterEvidence As Boolean,
                                               hasCommercialGateRegistration As Boolean,
                                               hasNoPublicTelemetryApi As Boolean,
                                               hasNoDemoOwnedPlatformLogic As Boolean,
                                               hasMonitoredCompatibilityDebt As Boolean) As ZenleNorSdkReleaseReadinessManifest
            ' Status depends only on the counts and flags, so the release name never affects which
            ' status is chosen.
            Dim resolvedStatus = ResolveStatus(canonicalPublicTypeCount,
                                               canonicalPublicMemberCount,
                                               expectedSdkHarnessCount,
                                               hasCanonicalPublicApiFreeze,
                                               hasCanonicalPublicMemberFreeze,
                                               hasPublicNamespaceManifestClassification,
                                               hasFriendFirstImplementationBoundary,
                                               hasPackagingContract,
                                               hasConsumerBoundaryDocumentation,
                                               hasCertificationCenterEvidence,
                                               hasCommercialGateRegistration,
                                               hasNoPublicTelemetryApi,
                                               hasNoDemoOwnedPlatformLogic,
                                               hasMonitoredCompatibilityDebt)
            ' A blank or Nothing name falls back to the default title. Any other name is trimmed
            ' here, and the constructor trims it again with no further effect.
            Dim resolvedReleaseName = If(String.IsNullOrWhiteSpace(releaseName),
                                         "ZenleNor SDK Release Readiness & API Contract Freeze",
                                         releaseName.Trim())

            ' The release id is a constant, so every manifest from this factory carries the same
            ' id and always passes the non-blank id check.
            Return New ZenleNorSdkReleaseReadinessManifest(
                resolvedStatus,
                resolvedReleaseName,
                "DRAVOLIO-SDK-RELEASE-READINESS-PUBLIC-CONTRACT-FREEZE-2026-06-19",
                canonicalPublicTypeCount,
                canonicalPublicMemberCount,
                expectedSdkHarnessCount,
                hasCanonicalPublicApiFreeze,
                hasCanonicalPublicMemberFreeze,
                hasPublicNamespaceManifestClassification,
                hasFriendFirstImplementationBoundary,
                hasPackagingContract,
                hasConsumerBoundaryDocumentation,
                hasCertificationCenterEvidence,
                hasCommercialGateRegistration,
                hasNoPublicTelemetryApi,
                hasNoDemoOwnedPlatformLogic,
                hasMonitoredCompatibilityDebt,
                CreateRequiredGateNames(),
                CreateEvidenceReportNames(),
                CreateOwnershipContracts(),
                CreatePublicNamespaceCategories(),
                ResolveSummary(resolvedStatus))
        End Function

        ''' <summary>
        ''' Checks run in a fixed order and the first failing group wins, so the order decides which
        ''' status a manifest with several problems gets. The governance basics come first: a
        ''' non-positive count, a harness count other than 88, or missing certification or
        ''' commercial evidence gives IncompleteGovernance. For example, a type count of 0 returns
        ''' IncompleteGovernance here, not BlockedByPublicContractDrift, even though 0 also differs
        ''' from 283.
        ''' </summary>
        Private Shared Function ResolveStatus(canonicalPublicTypeCount As Integer,
                                              canonicalPublicMemberCount As Integer,
                                              expectedSdkHarnessCount As Integer,
                                              hasCanonicalPublicApiFreeze As Boolean,
                                              hasCanonicalPublicMemberFreeze As Boolean,
                                              hasPublicNamespaceManifestClassification As Boolean,
                                              hasFriendFirstImplementationBoundary As Boolean,
                                              hasPackagingContract As Boolean,
                                              hasConsumerBoundaryDocumentation As Boolean,
                                              hasCertificationCenterEvidence As Boolean,
                                              hasCommercialGateRegistration As Boolean,
                                              hasNoPublicTelemetryApi As Boolean,
                                              hasNoDemoOwnedPlatformLogic As Boolean,
                                              hasMonitoredCompatibilityDebt As Boolean) As ZenleNorSdkReleaseReadinessStatus
            If canonicalPublicTypeCount <= 0 OrElse
               canonicalPublicMemberCount <= 0 OrElse
               expectedSdkHarnessCount <> 88 OrElse
               Not hasCertificationCenterEvidence OrElse
               Not hasCommercialGateRegistration Then
                Return ZenleNorSdkReleaseReadinessStatus.IncompleteGovernance
            End If

            ' This check is reached only with positive counts and a harness count of exactly 88.
            ' Any positive count other than the exact expected pair, such as 284 types, is
            ' reported as contract drift. A missing freeze, classification, boundary or telemetry
            ' fact is reported the same way.
            If canonicalPublicTypeCount <> 283 OrElse
               canonicalPublicMemberCount <> 3332 OrElse
               Not hasCanonicalPublicApiFreeze OrElse
               Not hasCanonicalPublicMemberFreeze OrElse
               Not hasPublicNamespaceManifestClassification OrElse
               Not hasFriendFirstImplementationBoundary OrElse
               Not hasNoPublicTelemetryApi Then
                Return ZenleNorSdkReleaseReadinessStatus.BlockedByPublicContractDrift
            End If

            ' When the packaging and consumer-boundary facts are both False, this check fires
            ' first, so the consumer problem does not show in the status.
            If Not hasPackagingContract Then
                Return ZenleNorSdkReleaseReadinessStatus.BlockedByPackagingContract
            End If

            If Not hasConsumerBoundaryDocumentation OrElse
               Not hasNoDemoOwnedPlatformLogic Then
                Return ZenleNorSdkReleaseReadinessStatus.BlockedByConsumerBoundary
            End If

            ' Debt is checked last, so it only turns an otherwise clean result into
            ' ReadyWithMonitoring and never hides a blocker.
            If hasMonitoredCompatibilityDebt Then
                Return ZenleNorSdkReleaseReadinessStatus.ReadyWithMonitoring
            End If

            Return ZenleNorSdkReleaseReadinessStatus.Ready
        End Function

        ''' <summary>
        ''' Maps each status to a fixed sentence. CreateFromFacts passes the status it just
        ''' resolved, so the summary always matches the status of manifests built there.
        ''' </summary>
        Private Shared Function ResolveSummary(status As ZenleNorSdkReleaseReadinessStatus) As String
            Select Case status
                Case ZenleNorSdkReleaseReadinessStatus.Ready
                    Return "ZenleNor SDK release readiness is closed: public type/member contracts are frozen, package metadata is stable, and consumer entry points stay behind official DRAVOLIO gateways."
                Case ZenleNorSdkReleaseReadinessStatus.ReadyWithMonitoring
                    Return "ZenleNor SDK release readiness is closed with monitored compatibility debt recorded for a future public-surface pass."
                Case ZenleNorSdkReleaseReadinessStatus.BlockedByPublicContractDrift
                    Return "SDK release readiness is blocked by public API/member drift or an implementation contract exposed outside the Friend-first boundary."
                Case ZenleNorSdkReleaseReadinessStatus.BlockedByPackagingContract
                    Return "SDK release readiness is blocked by package metadata or distribution contract evidence."
                Case ZenleNorSdkReleaseReadinessStatus.BlockedByConsumerBoundary
                    Return "SDK release readiness is blocked by consumer-boundary or demo-ownership evidence."
                ' Catches IncompleteGovernance and any status value not listed above, so every
                ' status receives a summary.
                Case Else
                    Return "SDK release readiness is incomplete because the certification or commercial-gate chain is not fully registered."
            End Select
        End Function

        ''' <summary>
        ''' One quality stage per evidence report below, plus the SDK harness. The constructor passes
        ''' this list through NormalizeList, so a repeated name would count only once toward
        ''' RequiredGateNames.Count.
        ''' </summary>
        Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
            Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
                "tools/quality/Run-ZenleNorQuality.ps1 :: PublicApiCanonicalSurface",
                "tools/quality/Run-ZenleNorQuality.ps1 :: PublicMemberCanonicalSurface",
                "tools/quality/Run-ZenleNorQuality.ps1 :: PublicApiManifest",
                "tools/quality/Run-ZenleNorQuality.ps1 :: PublicApiFinalLockdown",
                "tools/quality/Run-ZenleNorQuality.ps1 :: ReleaseChecklist",
                "tools/quality/Run-ZenleNorQuality.ps1 :: PlatformCertificationCenterCommercialEvidenceSurface",
                "tools/quality/Run-ZenleNorQuality.ps1 :: CertificationCenterSurfaceReadinessFinalAudit",
                "tools/quality/Run-ZenleNorQuality.ps1 :: SdkReleaseReadinessPublicContractFreeze",
                "eng/tests/Run-ZenleNorSdkHarness.ps1"
            })
        End Function

        ''' <summary>
        ''' Holds eight distinct entries, so Count stays 8 after normalization, two above the
        ''' minimum the chain check needs.
        ''' </summary>
        Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
            Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIO_PUBLIC_API_CANONICAL_SURFACE.md",
                "DRAVOLIO_PUBLIC_MEMBER_CANONICAL_SURFACE.md",
                "DRAVOLIO_PUBLIC_API_MANIFEST.md",
                "DRAVOLIO_PUBLIC_API_FINAL_LOCKDOWN_2026_06_20.md",
                "ReleaseChecklist.md",
                "DRAVOLIO_PLATFORM_CERTIFICATION_CENTER_COMMERCIAL_EVIDENCE_SURFACE_2026_06_19.md",
                "DRAVOLIO_CERTIFICATION_CENTER_SURFACE_READINESS_FINAL_AUDIT_2026_06_19.md",
                "DRAVOLIO_SDK_RELEASE_READINESS_PUBLIC_CONTRACT_FREEZE_2026_06_19.md"
            })
        End Function

        ''' <summary>
        ''' Mixes type and member names with document and package file names across nine distinct
        ''' entries. Four of the document names also appear in the evidence list, which is allowed
        ''' because duplicates are removed only within a single list.
        ''' </summary>
        Private Shared Function CreateOwnershipContracts() As IReadOnlyList(Of String)
            Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
                "ZenleNorSdkReleaseReadinessManifest",
                "ZenleNorCertificationManifest",
                "ZenleNorCertificationCenterPage",
                "ZenleNorCertification.AttachCenter",
                "DRAVOLIO_PUBLIC_API_CANONICAL_SURFACE.md",
                "DRAVOLIO_PUBLIC_MEMBER_CANONICAL_SURFACE.md",
                "DRAVOLIO_PUBLIC_API_MANIFEST.md",
                "DRAVOLIO_PUBLIC_API_FINAL_LOCKDOWN_2026_06_20.md",
                "ZenleNor.nuspec"
            })
        End Function

        ''' <summary>
        ''' Holds exactly six entries, the minimum HasCompleteSdkReleaseChain accepts, so this list
        ''' has no slack.
        ''' </summary>
        Private Shared Function CreatePublicNamespaceCategories() As IReadOnlyList(Of String)
            Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
                "StableConsumer",
                "AdvancedConsumer",
                "ThemeSelection",
                "DesignInspection",
                "ProductProof",
                "HostIntegration"
            })
        End Function

        ''' <summary>
        ''' Returns a new list even for Nothing input, so the caller never receives Nothing. Entries
        ''' are trimmed, empty results are skipped, and repeats are dropped while the first
        ''' occurrence keeps its position. List.Contains uses default string equality, so case
        ''' matters and "Gate" and "gate" both stay. Example: {" a ", "a", "", Nothing, "B"} becomes
        ''' {"a", "B"}.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim normalized As New List(Of String)
            If values Is Nothing Then Return normalized

            For Each value In values
                Dim text = NormalizeText(value)
                If text.Length > 0 AndAlso Not normalized.Contains(text) Then normalized.Add(text)
            Next

            Return normalized
        End Function

        ''' <summary>
        ''' Treats Nothing as empty before trimming, so callers can test the result with Length or
        ''' IsNullOrWhiteSpace without a null check.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

    End Class

End Namespace
