' Gathers counts from the render-verification target catalog and from the theme studio,
' localization and motion subsystems into a read-only inventory snapshot. It also audits every
' runtime surface visual consumer for render-verification and public-gateway proof. The inventory
' builder tallies targets, scenarios and distinct component keys, turns each subsystem's readiness
' into a "Ready" or "Review" label, and emits the same numbers twice: as summary metrics and as
' one-value facts. The audit walks the consumer catalog, derives a scenario id for each consumer,
' looks it up in the flattened target catalog, resolves a material, and records one proof entry
' per consumer. The audit works out the status before it builds the report, and the report then
' recomputes coverage totals and completion flags from the entries it holds.
Option Strict On
Option Explicit On

Imports System.Globalization

Namespace ZenleNor.Verification

    ''' <summary>
    ''' Builds a read-only inventory snapshot for Render Verification concern surfaces.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationInventorySnapshotBuilder

        ''' <summary>
        ''' The constructor is private, so the class is reached only through its shared Build
        ''' function.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call queries the target catalog and each subsystem afresh, so the snapshot reflects
        ''' their state at the moment of the call. This method keeps no state between calls.
        ''' </summary>
        Friend Shared Function Build() As DRAVOLIORenderVerificationInventorySnapshot
            Dim targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget) = DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets()
            ' These counts stay at zero when the catalog returns Nothing, so a snapshot is still
            ' produced, with zero render counts.
            Dim targetCount As Integer = 0
            Dim scenarioCount As Integer = 0
            ' Ordinal ignore-case comparison, together with the Trim at the Add, makes keys such
            ' as "Card" and " card " count as one component.
            Dim uniqueComponents As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            If targets IsNot Nothing Then
                targetCount = targets.Count

                For Each target As DRAVOLIORenderVerificationTarget In targets
                    ' Null targets and targets with no scenario list are skipped. They are still
                    ' included in targetCount, which was taken from targets.Count before the loop.
                    If target Is Nothing OrElse target.Scenarios Is Nothing Then
                        Continue For
                    End If

                    ' The whole list count is added before null scenarios and blank keys are
                    ' filtered out. A target with 3 scenarios, one of them with a blank
                    ' ComponentKey, therefore adds 3 to scenarioCount but at most 2 distinct
                    ' components.
                    scenarioCount += target.Scenarios.Count

                    For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                        ' A scenario with a blank or whitespace-only component key counts as a
                        ' scenario but contributes no component.
                        If scenario Is Nothing OrElse String.IsNullOrWhiteSpace(scenario.ComponentKey) Then
                            Continue For
                        End If

                        uniqueComponents.Add(scenario.ComponentKey.Trim())
                    Next
                Next
            End If

            Dim themeSnapshot As ZenleNor.ThemeStudio.JalriRexStudioSnapshot = ZenleNor.ThemeStudio.JalriRexStudio.CreateSnapshot()
            Dim themeReadiness As ZenleNor.ThemeStudio.JalriRexStudioReadinessReport = ZenleNor.ThemeStudio.JalriRexStudio.EvaluateReadiness()
            Dim localizationSnapshot As ZenleNor.Localization.DRAVOLIOLocalizationSnapshot = ZenleNor.Localization.DRAVOLIOLocalization.CreateSnapshot()
            Dim localizationReadiness As ZenleNor.Localization.DRAVOLIOLocalizationReadinessReport = ZenleNor.Localization.DRAVOLIOLocalization.EvaluateReadiness()
            Dim motionReadiness As ZenleNor.Motion.DRAVOLIOMotionReadinessReport = ZenleNor.Motion.DRAVOLIOMotionSystem.EvaluateReadiness()
            Dim registeredSceneCount As Integer = DRAVOLIORenderVerificationShowcaseCapture.RegisteredSceneCount

            ' Each subsystem's boolean readiness maps to "Ready" or "Review". Motion uses its
            ' ReadyForCommercialFoundation flag, while theme and localization use
            ' ReadyForFoundation.
            Dim themeStatus As String = If(themeReadiness.ReadyForFoundation, "Ready", "Review")
            Dim localizationStatus As String = If(localizationReadiness.ReadyForFoundation, "Ready", "Review")
            Dim motionStatus As String = If(motionReadiness.ReadyForCommercialFoundation, "Ready", "Review")
            ' This compares counts only. For example, 12 registered scenes against 10 distinct
            ' components gives "Ready", and 9 against 10 gives "Review". With no components at
            ' all, 0 >= 0 also gives "Ready".
            Dim renderStatus As String = If(registeredSceneCount >= uniqueComponents.Count, "Ready", "Review")

            ' Metrics are added in a fixed order: theme, localization, motion, render
            ' verification, then approval policy. Each metric carries a summary text, a source
            ' label and a status.
            Dim metrics As New List(Of DRAVOLIORenderVerificationInventoryMetric)()
            metrics.Add(New DRAVOLIORenderVerificationInventoryMetric(
                "Theme Studio",
                "Themes=" & FormatNumber(themeSnapshot.ThemeCount) & ", Materials=" & FormatNumber(themeSnapshot.MaterialCount) & ", Roles=" & FormatNumber(themeSnapshot.RoleCount) & ", Styles=" & FormatNumber(themeSnapshot.VisualStyleCount) & ", Contrast=" & FormatNumber(themeSnapshot.ContrastCheckCount),
                "JalriRexStudio.CreateSnapshot",
                themeStatus))
            metrics.Add(New DRAVOLIORenderVerificationInventoryMetric(
                "Localization / RTL",
                "Cultures=" & FormatNumber(localizationSnapshot.CultureCount) & ", Strings=" & FormatNumber(localizationSnapshot.LocalizedStringCount) & ", Formats=" & FormatNumber(localizationSnapshot.FormatSampleCount) & ", Expansion=" & FormatNumber(localizationSnapshot.ExpansionSampleCount) & ", RTL=" & FormatBool(localizationSnapshot.HasRightToLeftCulture),
                "DRAVOLIOLocalization.CreateSnapshot",
                localizationStatus))
            metrics.Add(New DRAVOLIORenderVerificationInventoryMetric(
                "Motion System",
                "Tokens=" & FormatNumber(motionReadiness.TokenCount) & ", Consumers=" & FormatNumber(motionReadiness.ConsumerCount) & ", ReducedMotion=available",
                "DRAVOLIOMotionSystem.EvaluateReadiness",
                motionStatus))
            metrics.Add(New DRAVOLIORenderVerificationInventoryMetric(
                "Render Verification",
                "Targets=" & FormatNumber(targetCount) & ", Scenarios=" & FormatNumber(scenarioCount) & ", Components=" & FormatNumber(uniqueComponents.Count) & ", Scenes=" & FormatNumber(registeredSceneCount),
                "TargetCatalog + SceneRegistry",
                renderStatus))
            ' The approval-policy row is constant text with status "Locked" and does not depend on
            ' any value gathered above.
            metrics.Add(New DRAVOLIORenderVerificationInventoryMetric(
                "Approval Policy",
                "BaselineSeeded is review evidence; Passed requires an existing approved baseline",
                "Gateway + Runner + Gate",
                "Locked"))

            ' Facts repeat the metric numbers one value per row, each carrying its subsystem's
            ' status. Contrast and Expansion counts appear only in the metrics, and the last two
            ' rows are constants marked "Locked".
            Dim facts As New List(Of DRAVOLIORenderVerificationInventoryFact)() From {
                New DRAVOLIORenderVerificationInventoryFact("Theme Studio", "Themes", FormatNumber(themeSnapshot.ThemeCount), themeStatus),
                New DRAVOLIORenderVerificationInventoryFact("Theme Studio", "Materials", FormatNumber(themeSnapshot.MaterialCount), themeStatus),
                New DRAVOLIORenderVerificationInventoryFact("Theme Studio", "Roles", FormatNumber(themeSnapshot.RoleCount), themeStatus),
                New DRAVOLIORenderVerificationInventoryFact("Theme Studio", "Styles", FormatNumber(themeSnapshot.VisualStyleCount), themeStatus),
                New DRAVOLIORenderVerificationInventoryFact("Render Verification", "Targets", FormatNumber(targetCount), renderStatus),
                New DRAVOLIORenderVerificationInventoryFact("Render Verification", "Scenarios", FormatNumber(scenarioCount), renderStatus),
                New DRAVOLIORenderVerificationInventoryFact("Render Verification", "Components", FormatNumber(uniqueComponents.Count), renderStatus),
                New DRAVOLIORenderVerificationInventoryFact("Render Verification", "Scenes", FormatNumber(registeredSceneCount), renderStatus),
                New DRAVOLIORenderVerificationInventoryFact("Localization / RTL", "Cultures", FormatNumber(localizationSnapshot.CultureCount), localizationStatus),
                New DRAVOLIORenderVerificationInventoryFact("Localization / RTL", "Strings", FormatNumber(localizationSnapshot.LocalizedStringCount), localizationStatus),
                New DRAVOLIORenderVerificationInventoryFact("Localization / RTL", "Formats", FormatNumber(localizationSnapshot.FormatSampleCount), localizationStatus),
                New DRAVOLIORenderVerificationInventoryFact("Localization / RTL", "RTL", FormatBool(localizationSnapshot.HasRightToLeftCulture), localizationStatus),
                New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Tokens", FormatNumber(motionReadiness.TokenCount), motionStatus),
                New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Consumers", FormatNumber(motionReadiness.ConsumerCount), motionStatus),
                New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Baseline", "Locked", "Locked"),
                New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Host", "Deterministic", "Locked")}

            ' The four render counts are passed separately alongside the metric and fact lists.
            Return New DRAVOLIORenderVerificationInventorySnapshot(targetCount, scenarioCount, uniqueComponents.Count, registeredSceneCount, metrics, facts)
        End Function

        ''' <summary>
        ''' Formatting uses the invariant culture, so the text does not depend on the current thread
        ''' culture. For example, 1234 becomes "1234".
        ''' </summary>
        Private Shared Function FormatNumber(value As Integer) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Lowercase "yes" or "no" is used for the RTL value in both the metric summary and the
        ''' fact row.
        ''' </summary>
        Private Shared Function FormatBool(value As Boolean) As String
            Return If(value, "yes", "no")
        End Function

    End Class

    ''' <summary>
    ''' Describes the render-verification proof for one runtime surface visual consumer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationSurfaceMaterialProofEntry

        ''' <summary>
        ''' Every string is normalized, so Nothing becomes empty and surrounding whitespace is
        ''' trimmed. The proof properties below test Length &gt; 0, so a null or whitespace-only key
        ''' counts as missing rather than throwing. A negative member count is clamped to 0.
        ''' </summary>
        Friend Sub New(
            consumerKind As ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind,
            consumerDisplayName As String,
            scenarioId As String,
            componentKey As String,
            stateKey As String,
            materialKey As String,
            publicGatewayMemberCount As Integer,
            hasRuntimeSurfaceVisualConsumer As Boolean,
            hasPublicSurfaceGateway As Boolean,
            hasCatalogScenario As Boolean,
            hasRegisteredCaptureScene As Boolean,
            hasExplicitMaterialResolution As Boolean)

            Me.ConsumerKind = consumerKind
            Me.ConsumerDisplayName = Normalize(consumerDisplayName)
            Me.ScenarioId = Normalize(scenarioId)
            Me.ComponentKey = Normalize(componentKey)
            Me.StateKey = Normalize(stateKey)
            Me.MaterialKey = Normalize(materialKey)
            Me.PublicGatewayMemberCount = Math.Max(0, publicGatewayMemberCount)
            Me.HasRuntimeSurfaceVisualConsumer = hasRuntimeSurfaceVisualConsumer
            Me.HasPublicSurfaceGateway = hasPublicSurfaceGateway
            Me.HasCatalogScenario = hasCatalogScenario
            Me.HasRegisteredCaptureScene = hasRegisteredCaptureScene
            Me.HasExplicitMaterialResolution = hasExplicitMaterialResolution
        End Sub

        Friend ReadOnly Property ConsumerKind As ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind
        Friend ReadOnly Property ConsumerDisplayName As String
        Friend ReadOnly Property ScenarioId As String
        Friend ReadOnly Property ComponentKey As String
        Friend ReadOnly Property StateKey As String
        Friend ReadOnly Property MaterialKey As String
        Friend ReadOnly Property PublicGatewayMemberCount As Integer
        Friend ReadOnly Property HasRuntimeSurfaceVisualConsumer As Boolean
        Friend ReadOnly Property HasPublicSurfaceGateway As Boolean
        Friend ReadOnly Property HasCatalogScenario As Boolean
        Friend ReadOnly Property HasRegisteredCaptureScene As Boolean
        Friend ReadOnly Property HasExplicitMaterialResolution As Boolean

        ''' <summary>
        ''' True only when the clamped member count is at least one.
        ''' </summary>
        Friend ReadOnly Property HasPublicGatewayMembers As Boolean
            Get
                Return Me.PublicGatewayMemberCount > 0
            End Get
        End Property

        ''' <summary>
        ''' Needs all four flags plus four non-empty keys; the gateway flag and member count play no
        ''' part here. When the audit finds no scenario, it leaves ComponentKey empty, so that entry
        ''' fails here even though its StateKey falls back to a derived value.
        ''' </summary>
        Friend ReadOnly Property HasCurrentRenderVerificationProof As Boolean
            Get
                Return Me.HasRuntimeSurfaceVisualConsumer AndAlso
                       Me.HasCatalogScenario AndAlso
                       Me.HasRegisteredCaptureScene AndAlso
                       Me.HasExplicitMaterialResolution AndAlso
                       Me.ScenarioId.Length > 0 AndAlso
                       Me.ComponentKey.Length > 0 AndAlso
                       Me.StateKey.Length > 0 AndAlso
                       Me.MaterialKey.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' Builds on the render proof, so a consumer that has gateway members but no render proof
        ''' contributes no route-mapping proof. It also needs the gateway flag and at least one
        ''' member.
        ''' </summary>
        Friend ReadOnly Property HasPublicGatewayRouteMappingProof As Boolean
            Get
                Return Me.HasCurrentRenderVerificationProof AndAlso
                       Me.HasPublicSurfaceGateway AndAlso
                       Me.HasPublicGatewayMembers
            End Get
        End Property

        ''' <summary>
        ''' Maps Nothing to empty and trims, so later length checks see only real content.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

    End Class

    ''' <summary>
    ''' Aggregates the official runtime surface visual material proof coverage.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationSurfaceMaterialProofReport

        ''' <summary>
        ''' These fields hold read-only wrappers over lists built privately in the constructor, so
        ''' callers cannot add to or remove from them through the properties.
        ''' </summary>
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)

        Friend Sub New(
            status As DRAVOLIORenderVerificationSurfaceMaterialProofStatus,
            entries As IEnumerable(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry),
            requiredGateNames As IEnumerable(Of String),
            evidenceReportNames As IEnumerable(Of String),
            expectedRuntimeSurfaceVisualConsumerCount As Integer,
            expectedPublicGatewayMemberCount As Integer,
            notes As String)

            Me.Status = status
            ' NormalizeEntries drops null entries, so EntryCount counts only real entries, and the
            ' Nothing checks in later loops never match.
            Me._entries = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)(NormalizeEntries(entries))
            ' Names are trimmed, empty names are dropped, and duplicates are removed with
            ' case-sensitive equality. For example, {"A", " A ", "a", ""} becomes {"A", "a"}.
            Me._requiredGateNames = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
            Me._evidenceReportNames = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
            ' Expected counts are clamped to 0. A zero expected count makes the matching HasAll
            ' flag below False.
            Me.ExpectedRuntimeSurfaceVisualConsumerCount = Math.Max(0, expectedRuntimeSurfaceVisualConsumerCount)
            Me.ExpectedPublicGatewayMemberCount = Math.Max(0, expectedPublicGatewayMemberCount)
            Me.Notes = Normalize(notes)
        End Sub

        Friend ReadOnly Property Status As DRAVOLIORenderVerificationSurfaceMaterialProofStatus
        Friend ReadOnly Property ExpectedRuntimeSurfaceVisualConsumerCount As Integer
        Friend ReadOnly Property ExpectedPublicGatewayMemberCount As Integer
        Friend ReadOnly Property Notes As String

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)
            Get
                Return Me._entries
            End Get
        End Property

        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
            Get
                Return Me._requiredGateNames
            End Get
        End Property

        Friend ReadOnly Property EvidenceReportNames As IReadOnlyList(Of String)
            Get
                Return Me._evidenceReportNames
            End Get
        End Property

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return Me.Entries.Count
            End Get
        End Property

        ''' <summary>
        ''' This count is recomputed from the entries on every read rather than stored.
        ''' </summary>
        Friend ReadOnly Property CompleteProofCount As Integer
            Get
                Dim result As Integer = 0

                For Each entry As DRAVOLIORenderVerificationSurfaceMaterialProofEntry In Me.Entries
                    If entry IsNot Nothing AndAlso entry.HasCurrentRenderVerificationProof Then
                        result += 1
                    End If
                Next

                Return result
            End Get
        End Property

        ''' <summary>
        ''' Sums member counts rather than counting entries. For example, a route-mapped entry with
        ''' 3 gateway members adds 3 to the total.
        ''' </summary>
        Friend ReadOnly Property ProofedPublicGatewayMemberCount As Integer
            Get
                Dim result As Integer = 0

                For Each entry As DRAVOLIORenderVerificationSurfaceMaterialProofEntry In Me.Entries
                    If entry IsNot Nothing AndAlso entry.HasPublicGatewayRouteMappingProof Then
                        result += entry.PublicGatewayMemberCount
                    End If
                Next

                Return result
            End Get
        End Property

        ''' <summary>
        ''' Clamped so that surplus proofs never show as a negative shortfall. Expected 10 with 8
        ''' complete gives 2, and expected 10 with 12 complete gives 0.
        ''' </summary>
        Friend ReadOnly Property MissingRuntimeConsumerProofCount As Integer
            Get
                Return Math.Max(0, Me.ExpectedRuntimeSurfaceVisualConsumerCount - Me.CompleteProofCount)
            End Get
        End Property

        Friend ReadOnly Property MissingPublicGatewayProofCount As Integer
            Get
                Return Math.Max(0, Me.ExpectedPublicGatewayMemberCount - Me.ProofedPublicGatewayMemberCount)
            End Get
        End Property

        ''' <summary>
        ''' Requires the entry count and the complete-proof count to both equal the expected count
        ''' exactly. With 10 expected, 11 entries fail even if all 11 are proofed, and zero expected
        ''' always fails.
        ''' </summary>
        Friend ReadOnly Property HasAllRuntimeSurfaceVisualConsumersProofed As Boolean
            Get
                Return Me.ExpectedRuntimeSurfaceVisualConsumerCount > 0 AndAlso
                       Me.EntryCount = Me.ExpectedRuntimeSurfaceVisualConsumerCount AndAlso
                       Me.CompleteProofCount = Me.ExpectedRuntimeSurfaceVisualConsumerCount
            End Get
        End Property

        ''' <summary>
        ''' Exact equality, so a proofed total above the expected count also yields False.
        ''' </summary>
        Friend ReadOnly Property HasAllPublicGatewayMembersProofed As Boolean
            Get
                Return Me.ExpectedPublicGatewayMemberCount > 0 AndAlso
                       Me.ProofedPublicGatewayMemberCount = Me.ExpectedPublicGatewayMemberCount
            End Get
        End Property

        ''' <summary>
        ''' Returns the same value as HasAllPublicGatewayMembersProofed.
        ''' </summary>
        Friend ReadOnly Property HasAllPublicGatewayMembersRouteMapped As Boolean
            Get
                Return Me.HasAllPublicGatewayMembersProofed
            End Get
        End Property

        ''' <summary>
        ''' Needs at least two distinct non-empty gate names and two evidence names after
        ''' normalization, in addition to both coverage flags.
        ''' </summary>
        Friend ReadOnly Property HasCompleteEvidenceChain As Boolean
            Get
                Return Me.RequiredGateNames.Count >= 2 AndAlso
                       Me.EvidenceReportNames.Count >= 2 AndAlso
                       Me.HasAllRuntimeSurfaceVisualConsumersProofed AndAlso
                       Me.HasAllPublicGatewayMembersProofed
            End Get
        End Property

        ''' <summary>
        ''' The status passed in and the recomputed evidence chain must both agree. A Complete
        ''' status with an unmet chain still yields False.
        ''' </summary>
        Friend ReadOnly Property IsComplete As Boolean
            Get
                Return Me.Status = DRAVOLIORenderVerificationSurfaceMaterialProofStatus.Complete AndAlso
                       Me.HasCompleteEvidenceChain
            End Get
        End Property

        ''' <summary>
        ''' Returns True only for an entry of this kind that also has current render proof. An entry
        ''' of this kind without proof gives False, and the first proven match ends the search.
        ''' </summary>
        Friend Function ContainsConsumer(consumerKind As ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            For Each entry As DRAVOLIORenderVerificationSurfaceMaterialProofEntry In Me.Entries
                If entry IsNot Nothing AndAlso
                   entry.ConsumerKind = consumerKind AndAlso
                   entry.HasCurrentRenderVerificationProof Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Returns a fresh list, so the report does not hold on to the caller's collection. Nothing
        ''' yields an empty list.
        ''' </summary>
        Private Shared Function NormalizeEntries(
            entries As IEnumerable(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)) _
            As List(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)

            Dim result As New List(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)()
            If entries Is Nothing Then
                Return result
            End If

            For Each entry As DRAVOLIORenderVerificationSurfaceMaterialProofEntry In entries
                If entry IsNot Nothing Then
                    result.Add(entry)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' List.Contains uses default string equality, so only exact duplicates after trimming are
        ''' removed.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()
            If values Is Nothing Then
                Return result
            End If

            For Each value As String In values
                Dim normalized As String = Normalize(value)
                If normalized.Length > 0 AndAlso Not result.Contains(normalized) Then
                    result.Add(normalized)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Kept identical to the entry class's Normalize, so names and keys are cleaned the same
        ''' way.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

    End Class

    ''' <summary>
    ''' Builds the render verification surface material proof audit and closure report.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationSurfaceMaterialProofAudit

        ''' <summary>
        ''' The constructor is private, so the class is reached only through BuildCurrent.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Produces one entry per consumer, in the order RuntimeSurfaceVisualConsumers yields them.
        ''' Every consumer is resolved with the same material key, frame strength Level3 and a True
        ''' final argument.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIORenderVerificationSurfaceMaterialProofReport
            Dim manifest As ZenleNor.Rendering.DRAVOLIOPublicSurfaceMaterialGatewayManifest = ZenleNor.Rendering.DRAVOLIOPublicSurfaceMaterialGatewayManifest.CreateCurrent()
            Dim scenarios As IReadOnlyList(Of DRAVOLIORenderVerificationScenario) = FlattenScenarios(DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets())
            Dim entries As New List(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)()
            Dim status As DRAVOLIORenderVerificationSurfaceMaterialProofStatus

            For Each consumerKind As ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind In ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumers()
                ' The scenario id is derived from the consumer kind. For example,
                ' BackgroundSurface gives "showcase-surface-material-background-crystal", which is
                ' then matched case-insensitively against catalog scenario ids.
                Dim scenarioId As String = ResolveScenarioId(consumerKind)
                Dim scenario As DRAVOLIORenderVerificationScenario = FindScenarioById(scenarios, scenarioId)
                Dim componentKey As String = If(scenario Is Nothing, String.Empty, scenario.ComponentKey)
                ' When no scenario is found, the state key falls back to the derived key, so
                ' StateKey stays non-empty. ComponentKey is empty in that case, and the entry then
                ' fails the current-proof check.
                Dim stateKey As String = If(scenario Is Nothing, ResolveStateKey(consumerKind), scenario.StateKey)
                Dim publicGatewayMemberCount As Integer = manifest.CountForConsumer(consumerKind)
                ' The same material key is used for every consumer and is stored on each entry as
                ' its MaterialKey.
                Dim materialKey As String = "surface.material.crystal-ice"
                Dim resolution As ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentResolution = ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeResolution(consumerKind, materialKey, ZenleNor.Rendering.DRAVOLIOSurfaceFrameStrength.Level3, True)
                ' The material counts as resolved when a resolution exists, its resolved key is
                ' not blank, and it is compatible, ready for consumption, or resolved through a
                ' material fallback.
                Dim hasMaterialResolution As Boolean = resolution IsNot Nothing AndAlso
                                                       Not String.IsNullOrWhiteSpace(resolution.ResolvedMaterialKey) AndAlso
                                                       (resolution.IsCompatibleForCurrentRuntime OrElse
                                                        resolution.IsReadyForCurrentRuntimeConsumption OrElse
                                                        resolution.CompatibilityStatus = ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedWithMaterialFallback)

                ' The runtime-consumer and public-gateway flags come from the catalog rather than
                ' being fixed True. The registered-scene check runs only when a scenario was
                ' found, and it looks the scene up by component key, not by scenario id.
                entries.Add(New DRAVOLIORenderVerificationSurfaceMaterialProofEntry(
                    consumerKind,
                    ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumerKind),
                    scenarioId,
                    componentKey,
                    stateKey,
                    materialKey,
                    publicGatewayMemberCount,
                    ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(consumerKind),
                    ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerCatalog.IsPublicSurfaceGateway(consumerKind),
                    scenario IsNot Nothing,
                    scenario IsNot Nothing AndAlso DRAVOLIORenderVerificationShowcaseCapture.HasRegisteredScene(componentKey),
                    hasMaterialResolution))
            Next

            ' The status is computed from these entries before the report exists, and the report
            ' stores it alongside its own recomputed flags.
            status = ResolveStatus(entries, manifest)

            ' Expected counts come from the consumer catalog and the gateway manifest type, not
            ' from the entries list, so the report measures the entries against independent
            ' totals.
            Return New DRAVOLIORenderVerificationSurfaceMaterialProofReport(
                status,
                entries,
                CreateRequiredGateNames(),
                CreateEvidenceReportNames(),
                ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumerCount,
                ZenleNor.Rendering.DRAVOLIOPublicSurfaceMaterialGatewayManifest.ExpectedGatewayMemberCount,
                "Every runtime surface visual consumer maps to an official Render Verification scenario using the single Surface Visual runtime route; public gateway members are manifest-mapped to those consumer routes rather than represented as one scene per member.")
        End Function

        ''' <summary>
        ''' Checks run in a fixed order and the first failure wins. With 10 consumers all proofed
        ''' but gateway members summing to 40 against a manifest EntryCount of 42, the result is
        ''' BlockedByMissingPublicGatewayProof.
        ''' </summary>
        Private Shared Function ResolveStatus(
            entries As IReadOnlyList(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry),
            manifest As ZenleNor.Rendering.DRAVOLIOPublicSurfaceMaterialGatewayManifest) _
            As DRAVOLIORenderVerificationSurfaceMaterialProofStatus

            ' An empty entry list or a missing manifest returns IncompleteGovernance before any
            ' entry is examined.
            If entries Is Nothing OrElse entries.Count = 0 OrElse manifest Is Nothing Then
                Return DRAVOLIORenderVerificationSurfaceMaterialProofStatus.IncompleteGovernance
            End If

            Dim proofedConsumerCount As Integer = 0
            Dim proofedPublicGatewayMemberCount As Integer = 0

            For Each entry As DRAVOLIORenderVerificationSurfaceMaterialProofEntry In entries
                If entry Is Nothing Then
                    Continue For
                End If

                ' Returns at the first entry that lacks a scenario or a registered scene, before
                ' later entries are counted. A scene-registry gap therefore outranks every other
                ' shortfall.
                If Not entry.HasCatalogScenario OrElse
                   Not entry.HasRegisteredCaptureScene Then
                    Return DRAVOLIORenderVerificationSurfaceMaterialProofStatus.BlockedBySceneRegistry
                End If

                If entry.HasCurrentRenderVerificationProof Then
                    proofedConsumerCount += 1
                End If

                If entry.HasPublicGatewayRouteMappingProof Then
                    proofedPublicGatewayMemberCount += entry.PublicGatewayMemberCount
                End If
            Next

            ' Exact equality, so more proofed consumers than the catalog count also blocks.
            If proofedConsumerCount <> ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumerCount Then
                Return DRAVOLIORenderVerificationSurfaceMaterialProofStatus.BlockedByMissingRuntimeConsumerProof
            End If

            ' Compares against this manifest instance's EntryCount.
            If proofedPublicGatewayMemberCount <> manifest.EntryCount Then
                Return DRAVOLIORenderVerificationSurfaceMaterialProofStatus.BlockedByMissingPublicGatewayProof
            End If

            Return DRAVOLIORenderVerificationSurfaceMaterialProofStatus.Complete
        End Function

        ''' <summary>
        ''' Catalog order is preserved while null targets and null scenarios are skipped.
        ''' FindScenarioById depends on this order when ids repeat.
        ''' </summary>
        Private Shared Function FlattenScenarios(
            targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget)) _
            As IReadOnlyList(Of DRAVOLIORenderVerificationScenario)

            Dim scenarios As New List(Of DRAVOLIORenderVerificationScenario)()
            If targets Is Nothing Then
                Return scenarios
            End If

            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target Is Nothing OrElse target.Scenarios Is Nothing Then
                    Continue For
                End If

                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    If scenario IsNot Nothing Then
                        scenarios.Add(scenario)
                    End If
                Next
            Next

            Return scenarios
        End Function

        ''' <summary>
        ''' Returns the first scenario whose id matches case-insensitively. A null list or no match
        ''' yields Nothing.
        ''' </summary>
        Private Shared Function FindScenarioById(
            scenarios As IReadOnlyList(Of DRAVOLIORenderVerificationScenario),
            scenarioId As String) As DRAVOLIORenderVerificationScenario

            If scenarios Is Nothing Then
                Return Nothing
            End If

            For Each scenario As DRAVOLIORenderVerificationScenario In scenarios
                If scenario IsNot Nothing AndAlso String.Equals(scenario.Id, scenarioId, StringComparison.OrdinalIgnoreCase) Then
                    Return scenario
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Prefixes the consumer's state key, so the scenario id and state key for a consumer
        ''' always stay in step.
        ''' </summary>
        Private Shared Function ResolveScenarioId(consumerKind As ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind) As String
            Return "showcase-surface-material-" & ResolveStateKey(consumerKind)
        End Function

        ''' <summary>
        ''' A consumer kind not listed here gets "unknown-crystal". It then matches a scenario only
        ''' if the catalog holds "showcase-surface-material-unknown-crystal".
        ''' </summary>
        Private Shared Function ResolveStateKey(consumerKind As ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind) As String
            Select Case consumerKind
                Case ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface
                    Return "background-crystal"
                Case ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                    Return "application-chrome-crystal"
                Case ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface
                    Return "panel-shell-crystal"
                Case ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
                    Return "progress-crystal"
                Case ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface
                    Return "card-crystal"
                Case ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface
                    Return "toast-crystal"
                Case ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface
                    Return "tooltip-crystal"
                Case ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface
                    Return "topbar-crystal"
                Case ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface
                    Return "toolbar-crystal"
                Case ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                    Return "groupbox-crystal"
                Case Else
                    Return "unknown-crystal"
            End Select
        End Function

        ''' <summary>
        ''' Four fixed gate labels, above the minimum of two that HasCompleteEvidenceChain checks
        ''' after normalization.
        ''' </summary>
        Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
            Return {
                "tools/quality/Run-ZenleNorQuality.ps1 :: SurfaceMaterialProofCatchup",
                "tools/quality/Run-ZenleNorQuality.ps1 :: PublicSurfaceMaterialGatewayTruthClosure",
                "tools/quality/Run-ZenleNorQuality.ps1 :: SurfaceTreatmentRuntimeMaterialApplication",
                "tools/quality/Run-ZenleNorQuality.ps1 :: FinalClosureEvidenceGovernance"
            }
        End Function

        ''' <summary>
        ''' Four fixed evidence report names, likewise above the minimum of two that the report
        ''' requires.
        ''' </summary>
        Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
            Return {
                "DRAVOLIO_RENDER_VERIFICATION_SURFACE_MATERIAL_PROOF_CATCHUP_2026_06_20.md",
                "DRAVOLIO_PUBLIC_SURFACE_MATERIAL_GATEWAY_TRUTH_CLOSURE_2026_06_20.md",
                "DRAVOLIO_SURFACE_TREATMENT_RUNTIME_MATERIAL_APPLICATION_2026_06_20.md",
                "DRAVOLIO_RENDER_VERIFICATION_FINAL_CLOSURE_EVIDENCE_GOVERNANCE_2026_06_18.md"
            }
        End Function

    End Class

End Namespace
