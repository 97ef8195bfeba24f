' Builds and summarizes a plan of which surface-treatment consumers can later prove a material and
' frame pairing at runtime. The builder requests a runtime alignment report and a frame pairing
' report. For each frame-runtime-proof consumer in the catalog it makes one entry per pairing,
' resolves that entry through the treatment resolver and gives it a status. Entries normalize
' their inputs when constructed and expose derived flags. The report folds those flags into
' counts, all-entries checks and one combined readiness gate, and each builder call requests both
' upstream reports again and returns a new report.
Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Holds one consumer-and-pairing plan. Every property is set once in the constructor, and text
    ''' and strength inputs are normalized there so report code can compare keys without null
    ''' checks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry
        Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        Friend ReadOnly Property ConsumerName As String
        Friend ReadOnly Property MaterialKey As String
        Friend ReadOnly Property PlannedFrameKey As String
        Friend ReadOnly Property PlannedFrameStrength As DRAVOLIOSurfaceFrameStrength
        Friend ReadOnly Property ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode
        Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus
        Friend ReadOnly Property IsCompatibilityAlias As Boolean
        Friend ReadOnly Property PreservesMaterialIdentity As Boolean
        Friend ReadOnly Property HasCurrentVisualCapture As Boolean
        Friend ReadOnly Property HasRuntimeSurfaceVisualRoute As Boolean
        Friend ReadOnly Property HasMaterialFramePairing As Boolean
        Friend ReadOnly Property UsesOfficialSurfaceFrame As Boolean
        Friend ReadOnly Property KeepsSingleFrameStrengthModel As Boolean
        Friend ReadOnly Property DefersRuntimeFrameRepaint As Boolean
        Friend ReadOnly Property RequiresRenderVerificationBeforeRuntimeFrameUse As Boolean
        Friend ReadOnly Property Notes As String

        Friend Sub New(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                       ByVal consumerName As String,
                       ByVal materialKey As String,
                       ByVal plannedFrameKey As String,
                       ByVal plannedFrameStrength As DRAVOLIOSurfaceFrameStrength,
                       ByVal themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
                       ByVal status As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus,
                       ByVal isCompatibilityAlias As Boolean,
                       ByVal preservesMaterialIdentity As Boolean,
                       ByVal hasCurrentVisualCapture As Boolean,
                       ByVal hasRuntimeSurfaceVisualRoute As Boolean,
                       ByVal hasMaterialFramePairing As Boolean,
                       ByVal usesOfficialSurfaceFrame As Boolean,
                       ByVal keepsSingleFrameStrengthModel As Boolean,
                       ByVal defersRuntimeFrameRepaint As Boolean,
                       ByVal requiresRenderVerificationBeforeRuntimeFrameUse As Boolean,
                       ByVal notes As String)
            Me.ConsumerKind = consumerKind
            ' A blank or whitespace-only consumer name falls back to the enum member's name from
            ' consumerKind.ToString().
            Me.ConsumerName = Normalize(consumerName, consumerKind.ToString())
            ' These fallback keys are the same literals the builder uses when a pairing is
            ' missing, and UsesMaterialSpecificFrame compares against the same "platform.default"
            ' text, so the strings must change together.
            Me.MaterialKey = Normalize(materialKey, "surface.material.platform-default")
            Me.PlannedFrameKey = Normalize(plannedFrameKey, "platform.default")
            ' Any strength value outside the defined enum members, such as an arbitrary integer
            ' cast to the enum, is replaced by Level3.
            Me.PlannedFrameStrength = NormalizeStrength(plannedFrameStrength)
            ' A zero-valued theme mode is treated as unset and becomes ThemeBound; every other
            ' value is kept as given, whether or not it is a defined member.
            Me.ThemeInfluenceMode = If(CInt(themeInfluenceMode) = 0, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound, themeInfluenceMode)
            Me.Status = status
            Me.IsCompatibilityAlias = isCompatibilityAlias
            Me.PreservesMaterialIdentity = preservesMaterialIdentity
            Me.HasCurrentVisualCapture = hasCurrentVisualCapture
            Me.HasRuntimeSurfaceVisualRoute = hasRuntimeSurfaceVisualRoute
            Me.HasMaterialFramePairing = hasMaterialFramePairing
            Me.UsesOfficialSurfaceFrame = usesOfficialSurfaceFrame
            Me.KeepsSingleFrameStrengthModel = keepsSingleFrameStrengthModel
            Me.DefersRuntimeFrameRepaint = defersRuntimeFrameRepaint
            Me.RequiresRenderVerificationBeforeRuntimeFrameUse = requiresRenderVerificationBeforeRuntimeFrameUse
            ' Notes fall back to an empty string, so Notes is never Nothing.
            Me.Notes = Normalize(notes, String.Empty)
        End Sub

        ''' <summary>
        ''' True only when the status is the planned one, all six positive evidence flags are set
        ''' and render verification is not required. A planned status alone is not enough, and most
        ''' report counts filter on this property.
        ''' </summary>
        Friend ReadOnly Property IsLowRiskProofPlanned As Boolean
            Get
                Return Status = DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.PlannedLowRiskFrameRuntimeProof AndAlso
                       HasCurrentVisualCapture AndAlso
                       HasRuntimeSurfaceVisualRoute AndAlso
                       HasMaterialFramePairing AndAlso
                       UsesOfficialSurfaceFrame AndAlso
                       KeepsSingleFrameStrengthModel AndAlso
                       DefersRuntimeFrameRepaint AndAlso
                       Not RequiresRenderVerificationBeforeRuntimeFrameUse
            End Get
        End Property

        ''' <summary>
        ''' Returns False for every entry, so InteractiveControlBlockedCount is zero for any report
        ''' built from these entries.
        ''' </summary>
        Friend ReadOnly Property IsInteractiveControlBlocked As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Material-specific means a low-risk, non-alias plan whose frame key is not the platform
        ''' default. The comparison ignores case, so "Platform.Default" also counts as the default.
        ''' </summary>
        Friend ReadOnly Property UsesMaterialSpecificFrame As Boolean
            Get
                Return IsLowRiskProofPlanned AndAlso
                       Not IsCompatibilityAlias AndAlso
                       Not String.Equals(PlannedFrameKey, "platform.default", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Nothing and whitespace-only input both give the fallback, and anything else is trimmed;
        ''' for example "  abc " becomes "abc".
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
            Dim resolved As String = (If(value, String.Empty)).Trim()
            Return If(resolved.Length = 0, fallback, resolved)
        End Function

        ''' <summary>
        ''' Enum.IsDefined accepts only exact declared values, so any other number maps to Level3.
        ''' </summary>
        Private Shared Function NormalizeStrength(ByVal value As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceFrameStrength
            Return If([Enum].IsDefined(GetType(DRAVOLIOSurfaceFrameStrength), value), value, DRAVOLIOSurfaceFrameStrength.Level3)
        End Function
    End Class

    ''' <summary>
    ''' Wraps the built entries together with the two upstream readiness flags. Every aggregate
    ''' property rescans the array on each access and skips Nothing elements, so nothing is cached.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport
        Private ReadOnly _entries As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry()

        Friend Sub New(ByVal name As String,
                       ByVal entries As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry(),
                       ByVal framePairingReady As Boolean,
                       ByVal runtimeAlignmentReady As Boolean)
            Me.Name = Normalize(name, "Surface Treatment Frame Pairing Runtime Proof Planning")
            ' A Nothing array is stored as an empty array so that the loops and Length below need
            ' no null check. An empty report has EntryCount 0 and fails every all-entries
            ' property.
            _entries = If(entries, New DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry() {})
            Me.FramePairingReady = framePairingReady
            Me.RuntimeAlignmentReady = runtimeAlignmentReady
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property FramePairingReady As Boolean
        Friend ReadOnly Property RuntimeAlignmentReady As Boolean

        ''' <summary>
        ''' Returns a shallow copy of the array. Callers can replace or reorder elements without
        ''' affecting the report, but the entry objects themselves are shared.
        ''' </summary>
        Friend ReadOnly Property Entries As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry()
            Get
                Return CType(_entries.Clone(), DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry())
            End Get
        End Property

        ''' <summary>
        ''' Length includes Nothing elements, which every other aggregate skips.
        ''' </summary>
        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Length
            End Get
        End Property

        ''' <summary>
        ''' Counts entries that pass IsLowRiskProofPlanned; the readiness gate compares this count
        ''' against the catalog's expected plan count.
        ''' </summary>
        Friend ReadOnly Property LowRiskFrameRuntimeProofPlanCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                    If entry IsNot Nothing AndAlso entry.IsLowRiskProofPlanned Then
                        count += 1
                    End If
                Next
                Return count
            End Get
        End Property

        Friend ReadOnly Property InteractiveControlBlockedCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                    If entry IsNot Nothing AndAlso entry.IsInteractiveControlBlocked Then
                        count += 1
                    End If
                Next
                Return count
            End Get
        End Property

        ''' <summary>
        ''' Counts distinct material keys among low-risk entries, ignoring case. For example,
        ''' low-risk keys "a", "A" and "b" give 2. The dictionary serves only as a set, and its
        ''' Boolean values carry no meaning.
        ''' </summary>
        Friend ReadOnly Property MaterialProfileCoverageCount As Integer
            Get
                Dim materials As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
                For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                    If entry IsNot Nothing AndAlso entry.IsLowRiskProofPlanned Then
                        materials(entry.MaterialKey) = True
                    End If
                Next
                Return materials.Count
            End Get
        End Property

        ''' <summary>
        ''' UsesMaterialSpecificFrame already requires low risk, so no separate low-risk test is
        ''' needed here.
        ''' </summary>
        Friend ReadOnly Property MaterialSpecificFrameRuntimeProofPlanCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                    If entry IsNot Nothing AndAlso entry.UsesMaterialSpecificFrame Then
                        count += 1
                    End If
                Next
                Return count
            End Get
        End Property

        ''' <summary>
        ''' Only low-risk entries count, so a blocked alias entry does not affect this total.
        ''' </summary>
        Friend ReadOnly Property CompatibilityAliasProofPlanCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                    If entry IsNot Nothing AndAlso entry.IsLowRiskProofPlanned AndAlso entry.IsCompatibilityAlias Then
                        count += 1
                    End If
                Next
                Return count
            End Get
        End Property

        ''' <summary>
        ''' As with the alias count, identity preservation is counted only on low-risk entries.
        ''' </summary>
        Friend ReadOnly Property IdentityPreservingProofPlanCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                    If entry IsNot Nothing AndAlso entry.IsLowRiskProofPlanned AndAlso entry.PreservesMaterialIdentity Then
                        count += 1
                    End If
                Next
                Return count
            End Get
        End Property

        ''' <summary>
        ''' Every consumer returned by the catalog needs at least one low-risk entry. The final
        ''' check makes a zero consumer count return False instead of a vacuous True.
        ''' </summary>
        Friend ReadOnly Property HasLowRiskConsumerCoverage As Boolean
            Get
                For Each consumer As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.FrameRuntimeProofConsumers()
                    If Not ContainsLowRiskPlanFor(consumer) Then
                        Return False
                    End If
                Next
                Return DRAVOLIOSurfaceTreatmentConsumerCatalog.FrameRuntimeProofConsumerCount > 0
            End Get
        End Property

        Friend ReadOnly Property ExcludesInteractiveControls As Boolean
            Get
                Return InteractiveControlBlockedCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Nothing elements are skipped, but the emptiness guard uses EntryCount, which is the
        ''' array length and includes them.
        ''' </summary>
        Friend ReadOnly Property UsesOfficialSurfaceFrameOnly As Boolean
            Get
                For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                    If entry IsNot Nothing AndAlso Not entry.UsesOfficialSurfaceFrame Then
                        Return False
                    End If
                Next
                Return EntryCount > 0
            End Get
        End Property

        ''' <summary>
        ''' Besides the per-entry flag, this also requires EntryCount above zero and the Level1 to
        ''' Level6 check.
        ''' </summary>
        Friend ReadOnly Property KeepsSingleFrameStrengthModel As Boolean
            Get
                For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                    If entry IsNot Nothing AndAlso Not entry.KeepsSingleFrameStrengthModel Then
                        Return False
                    End If
                Next
                Return EntryCount > 0 AndAlso HasLevel1ThroughLevel6Evidence()
            End Get
        End Property

        ''' <summary>
        ''' Uses the same pattern as UsesOfficialSurfaceFrameOnly: any non-Nothing entry without the
        ''' flag fails, and an empty array fails.
        ''' </summary>
        Friend ReadOnly Property DefersRuntimeFrameRepaintForAllPlans As Boolean
            Get
                For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                    If entry IsNot Nothing AndAlso Not entry.DefersRuntimeFrameRepaint Then
                        Return False
                    End If
                Next
                Return EntryCount > 0
            End Get
        End Property

        ''' <summary>
        ''' Both the entry count and the low-risk count must equal the catalog's expected count for
        ''' the number of registered profiles, so every entry has to be low risk. For example, with
        ''' an expected count of 3 and three entries of which one is blocked, the low-risk count is
        ''' 2 and the gate is False. The gate also needs exactly eight distinct materials, at least
        ''' fifteen material-specific plans, no alias plans, the upstream flags and none of the
        ''' three blocked statuses.
        ''' </summary>
        Friend ReadOnly Property ReadyForFutureFrameRuntimeProofPlanning As Boolean
            Get
                Return FramePairingReady AndAlso
                       RuntimeAlignmentReady AndAlso
                       EntryCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.ExpectedFrameRuntimeProofPlanCount(DRAVOLIOSurfaceTreatmentMaterialProfileCatalog.RegisteredProfiles().Length) AndAlso
                       LowRiskFrameRuntimeProofPlanCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.ExpectedFrameRuntimeProofPlanCount(DRAVOLIOSurfaceTreatmentMaterialProfileCatalog.RegisteredProfiles().Length) AndAlso
                       InteractiveControlBlockedCount = 0 AndAlso
                       MaterialProfileCoverageCount = 8 AndAlso
                       MaterialSpecificFrameRuntimeProofPlanCount >= 15 AndAlso
                       CompatibilityAliasProofPlanCount = 0 AndAlso
                       HasLowRiskConsumerCoverage AndAlso
                       ExcludesInteractiveControls AndAlso
                       UsesOfficialSurfaceFrameOnly AndAlso
                       KeepsSingleFrameStrengthModel AndAlso
                       DefersRuntimeFrameRepaintForAllPlans AndAlso
                       Not ContainsStatus(DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.BlockedByFramePairingEvidence) AndAlso
                       Not ContainsStatus(DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.BlockedByRuntimeAlignmentEvidence) AndAlso
                       Not ContainsStatus(DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.BlockedByFrameOverrideMismatch)
            End Get
        End Property

        ''' <summary>
        ''' Linear scan that skips Nothing elements and returns True on the first entry with a
        ''' matching status.
        ''' </summary>
        Friend Function ContainsStatus(ByVal status As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                If entry IsNot Nothing AndAlso entry.Status = status Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Matches only low-risk entries. Keys are compared ignoring case against the stored,
        ''' already trimmed keys, so an untrimmed argument such as " x" will not match "x".
        ''' </summary>
        Friend Function ContainsPlan(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                     ByVal materialKey As String,
                                     ByVal frameKey As String) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                If entry IsNot Nothing AndAlso
                   entry.IsLowRiskProofPlanned AndAlso
                   entry.ConsumerKind = consumerKind AndAlso
                   String.Equals(entry.MaterialKey, materialKey, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(entry.PlannedFrameKey, frameKey, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Entries for the consumer that are not low risk are ignored. A True result needs at least
        ''' one qualifying entry, not all of them.
        ''' </summary>
        Friend Function ContainsLowRiskPlanFor(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry In _entries
                If entry IsNot Nothing AndAlso
                   entry.ConsumerKind = consumerKind AndAlso
                   entry.IsLowRiskProofPlanned Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Checks that each of the six strength levels from Level1 to Level6 is a defined enum
        ''' value and that the list holds six items. It reads no entry data.
        ''' </summary>
        Private Function HasLevel1ThroughLevel6Evidence() As Boolean
            Dim requiredStrengths() As DRAVOLIOSurfaceFrameStrength = {
                DRAVOLIOSurfaceFrameStrength.Level1,
                DRAVOLIOSurfaceFrameStrength.Level2,
                DRAVOLIOSurfaceFrameStrength.Level3,
                DRAVOLIOSurfaceFrameStrength.Level4,
                DRAVOLIOSurfaceFrameStrength.Level5,
                DRAVOLIOSurfaceFrameStrength.Level6
            }

            For Each strength As DRAVOLIOSurfaceFrameStrength In requiredStrengths
                If Not [Enum].IsDefined(GetType(DRAVOLIOSurfaceFrameStrength), strength) Then
                    Return False
                End If
            Next

            Return requiredStrengths.Length = 6
        End Function

        ''' <summary>
        ''' Same trimming and fallback rule as the entry's Normalize.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
            Dim resolved As String = (If(value, String.Empty)).Trim()
            Return If(resolved.Length = 0, fallback, resolved)
        End Function
    End Class

    ''' <summary>
    ''' Holds only shared members; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningBuilder
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Both upstream reports are built before the loop and reused for every consumer. The
        ''' resulting entries are grouped by consumer in catalog order and then by pairing order.
        ''' For example, 2 consumers and 5 non-Nothing pairings give 10 entries.
        ''' </summary>
        Friend Shared Function BuildFrameRuntimeProofPlanning() As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport
            Dim runtimeAlignment As DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport = DRAVOLIOSurfaceTreatmentRuntimeAlignmentBuilder.BuildLowRiskRuntimeAlignment()
            Dim framePairing As DRAVOLIOSurfaceTreatmentFramePairingReport = DRAVOLIOSurfaceTreatmentFramePairingPlanner.BuildLowRiskMaterialFramePairingPlan()
            Dim entries As New List(Of DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry)()

            For Each consumer As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.FrameRuntimeProofConsumers()
                AddLowRiskConsumerPlans(entries,
                                        runtimeAlignment,
                                        framePairing,
                                        consumer,
                                        DRAVOLIOSurfaceTreatmentConsumerCatalog.DefaultLowRiskRuntimeFrameStrength(consumer))
            Next

            ' A Nothing upstream report is recorded as not ready rather than raising an error.
            Return New DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport(
                "Surface Treatment Frame Pairing Runtime Proof Planning",
                entries.ToArray(),
                framePairing IsNot Nothing AndAlso framePairing.ReadyForLowRiskFramePairingProof,
                runtimeAlignment IsNot Nothing AndAlso runtimeAlignment.ReadyForLowRiskFramePairingPlanning)
        End Function

        ''' <summary>
        ''' Adds one entry per non-Nothing pairing for a single consumer. Runtime and pairing
        ''' readiness are computed once here and shared by all of that consumer's entries.
        ''' </summary>
        Private Shared Sub AddLowRiskConsumerPlans(ByVal entries As List(Of DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry),
                                                   ByVal runtimeAlignment As DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport,
                                                   ByVal framePairing As DRAVOLIOSurfaceTreatmentFramePairingReport,
                                                   ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                   ByVal frameStrength As DRAVOLIOSurfaceFrameStrength)
            If entries Is Nothing Then
                Return
            End If

            ' Takes the first alignment entry for the consumer. If there is none, runtimeReady is
            ' False, and every entry for the consumer becomes blocked unless pairing evidence
            ' blocks it first.
            Dim runtimeEntry As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry = FindRuntimeEntry(runtimeAlignment, consumerKind)
            ' Runtime readiness needs both report-level readiness and the consumer's own IsAligned
            ' flag.
            Dim runtimeReady As Boolean = runtimeAlignment IsNot Nothing AndAlso
                                          runtimeAlignment.ReadyForLowRiskFramePairingPlanning AndAlso
                                          runtimeEntry IsNot Nothing AndAlso
                                          runtimeEntry.IsAligned
            Dim framePairingReady As Boolean = framePairing IsNot Nothing AndAlso
                                               framePairing.ReadyForLowRiskFramePairingProof
            ' A Nothing pairing report yields an empty array, so no entries are added for this
            ' consumer. The entry count then falls short of the expected count.
            Dim framePairings() As DRAVOLIOSurfaceTreatmentFramePairingEntry = If(framePairing Is Nothing, New DRAVOLIOSurfaceTreatmentFramePairingEntry() {}, framePairing.Entries)

            For Each pairing As DRAVOLIOSurfaceTreatmentFramePairingEntry In framePairings
                ' Nothing pairings are dropped silently rather than recorded as blocked entries.
                If pairing Is Nothing Then
                    Continue For
                End If

                entries.Add(BuildLowRiskEntry(consumerKind,
                                              frameStrength,
                                              pairing,
                                              runtimeReady,
                                              framePairingReady))
            Next
        End Sub

        ''' <summary>
        ''' Resolves one pairing for one consumer and turns the result into an entry. When pairing
        ''' is Nothing, the platform-default keys stand in for the material and frame.
        ''' </summary>
        Private Shared Function BuildLowRiskEntry(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                  ByVal frameStrength As DRAVOLIOSurfaceFrameStrength,
                                                  ByVal pairing As DRAVOLIOSurfaceTreatmentFramePairingEntry,
                                                  ByVal runtimeReady As Boolean,
                                                  ByVal framePairingReady As Boolean) As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry
            ' The resolver receives the same material and frame keys that are stored on the entry,
            ' together with the consumer's default low-risk strength.
            Dim resolution As DRAVOLIOSurfaceTreatmentResolution = DRAVOLIOSurfaceTreatmentResolver.ResolveMaterialAndFrameOverride(
                consumerKind,
                If(pairing Is Nothing, "surface.material.platform-default", pairing.MaterialKey),
                If(pairing Is Nothing, "platform.default", pairing.RecommendedFrameKey),
                frameStrength)
            ' Becomes the entry's UsesOfficialSurfaceFrame flag and depends only on whether the
            ' frame key is known.
            Dim hasPlainFramePairing As Boolean = pairing IsNot Nothing AndAlso DRAVOLIOSurfaceFrameIds.IsKnownFrameKey(pairing.RecommendedFrameKey)
            ' Needs both a planned pairing and a known frame key. For example, a planned pairing
            ' with an unknown frame key gives False, and the status becomes
            ' BlockedByFramePairingEvidence.
            Dim hasPairing As Boolean = If(pairing Is Nothing OrElse Not pairing.IsPlannedPairing, False, hasPlainFramePairing)
            Dim status As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus = DetermineLowRiskStatus(runtimeReady, framePairingReady, hasPairing, resolution)
            ' The same value fills both the visual-capture flag and the runtime-route flag.
            Dim ready As Boolean = status = DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.PlannedLowRiskFrameRuntimeProof

            ' Repaint deferral is always passed as True and render verification as False. A
            ' planned status already implies hasPairing and hasPlainFramePairing, so for these
            ' entries IsLowRiskProofPlanned reduces to a planned status together with the
            ' pairing's KeepsSingleFrameStrengthModel.
            Return New DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningEntry(
                consumerKind,
                ResolveConsumerName(consumerKind),
                If(pairing Is Nothing, "surface.material.platform-default", pairing.MaterialKey),
                If(pairing Is Nothing, "platform.default", pairing.RecommendedFrameKey),
                frameStrength,
                If(pairing Is Nothing, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound, pairing.ThemeInfluenceMode),
                status,
                pairing IsNot Nothing AndAlso pairing.IsCompatibilityAlias,
                pairing IsNot Nothing AndAlso pairing.PreservesMaterialIdentity,
                ready,
                ready,
                hasPairing,
                hasPlainFramePairing,
                pairing IsNot Nothing AndAlso pairing.KeepsSingleFrameStrengthModel,
                True,
                False,
                BuildLowRiskNotes(consumerKind, pairing, status, resolution))
        End Function

        ''' <summary>
        ''' Checks run in a fixed order: pairing evidence, then runtime readiness, then a missing
        ''' resolution, then a frame override mismatch, then runtime consumption. An entry lacking
        ''' both pairing and runtime readiness therefore reports BlockedByFramePairingEvidence.
        ''' </summary>
        Private Shared Function DetermineLowRiskStatus(ByVal runtimeReady As Boolean,
                                                       ByVal framePairingReady As Boolean,
                                                       ByVal hasPairing As Boolean,
                                                       ByVal resolution As DRAVOLIOSurfaceTreatmentResolution) As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus
            If Not framePairingReady OrElse Not hasPairing Then
                Return DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.BlockedByFramePairingEvidence
            End If
            If Not runtimeReady Then
                Return DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.BlockedByRuntimeAlignmentEvidence
            End If
            ' IncompleteEvidence is not one of the statuses the report's gate checks, but such an
            ' entry still fails the gate through the low-risk count.
            If resolution Is Nothing Then
                Return DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.IncompleteEvidence
            End If
            If resolution.CompatibilityStatus = DRAVOLIOSurfaceTreatmentCompatibilityStatus.BlockedByFrameOverrideMismatch Then
                Return DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.BlockedByFrameOverrideMismatch
            End If
            ' A resolution that is not ready for runtime consumption is reported with the same
            ' status as missing alignment evidence.
            If Not resolution.IsReadyForCurrentRuntimeConsumption Then
                Return DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.BlockedByRuntimeAlignmentEvidence
            End If
            Return DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.PlannedLowRiskFrameRuntimeProof
        End Function

        ''' <summary>
        ''' Returns the first matching entry, or Nothing when either the report or a match is
        ''' missing.
        ''' </summary>
        Private Shared Function FindRuntimeEntry(ByVal runtimeAlignment As DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport,
                                                 ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry
            If runtimeAlignment Is Nothing Then
                Return Nothing
            End If

            For Each entry As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry In runtimeAlignment.Entries
                If entry IsNot Nothing AndAlso entry.ConsumerKind = consumerKind Then
                    Return entry
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Every non-planned status shares one generic note. Planned entries get a sentence naming
        ''' the consumer, material key, frame key and the resolver's compatibility status.
        ''' </summary>
        Private Shared Function BuildLowRiskNotes(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                  ByVal pairing As DRAVOLIOSurfaceTreatmentFramePairingEntry,
                                                  ByVal status As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus,
                                                  ByVal resolution As DRAVOLIOSurfaceTreatmentResolution) As String
            If status <> DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.PlannedLowRiskFrameRuntimeProof Then
                Return "Frame runtime proof planning is blocked until prior Surface Treatment evidence is complete."
            End If

            Dim materialKey As String = If(pairing Is Nothing, "surface.material.platform-default", pairing.MaterialKey)
            Dim frameKey As String = If(pairing Is Nothing, "platform.default", pairing.RecommendedFrameKey)
            ' Unknown is used when no resolution exists, so the text never has to call ToString on
            ' Nothing.
            Dim compatibility As String = If(resolution Is Nothing,
                                             DRAVOLIOSurfaceTreatmentCompatibilityStatus.Unknown.ToString(),
                                             resolution.CompatibilityStatus.ToString())
            Return ResolveConsumerName(consumerKind) &
                   " can later prove material '" & materialKey &
                   "' with frame '" & frameKey &
                   "' through the existing treatment resolver; runtime frame repaint remains deferred. Compatibility: " &
                   compatibility &
                   "."
        End Function

        ''' <summary>
        ''' Display names come from the catalog, so the entry's ConsumerName and its notes use the
        ''' same text.
        ''' </summary>
        Private Shared Function ResolveConsumerName(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As String
            Return DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumerKind)
        End Function
    End Class

End Namespace
