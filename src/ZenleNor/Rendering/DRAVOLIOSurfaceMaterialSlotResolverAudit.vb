' Audits two parts of surface rendering and returns read-only report objects. The capture builder
' walks the catalog's current-visual-capture consumers and looks each one up in the ownership
' inventory. It resolves each consumer's default treatment at the catalog's frame strength and at
' all six strength levels, then packs the result into one entry per consumer. The capture report
' folds those entries into counts and a single readiness flag. The routing audit reads every
' registered material-slot profile, checks profile ids, slots and material keys against canonical
' and element-agnostic rules, probes the slot resolver with two fixed requests, and condenses it
' all into a routing report whose IsReady gate combines status and counts.
Option Strict On
Option Explicit On
Imports SkiaSharp

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Read-only record of one consumer's captured default treatment. The constructor normalizes
    ''' every string and enum so readers never see blank keys or undefined values. A blank name
    ''' falls back to the consumer kind's enum name, and blank material and frame keys fall back to
    ''' fixed platform-default keys. Blank notes become an empty string.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry
        Friend Sub New(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                       ByVal consumerName As String,
                       ByVal status As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus,
                       ByVal defaultMaterialKey As String,
                       ByVal defaultFrameKey As String,
                       ByVal defaultFrameStrength As DRAVOLIOSurfaceFrameStrength,
                       ByVal themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
                       ByVal capturesCurrentDefault As Boolean,
                       ByVal capturesMaterialFramePairing As Boolean,
                       ByVal capturesAllFrameStrengthLevels As Boolean,
                       ByVal isLowRiskSurfaceVisualConsumer As Boolean,
                       ByVal blocksRuntimeRendererChange As Boolean,
                       ByVal blocksHighRiskMigration As Boolean,
                       ByVal allowsFutureOverrideThroughResolver As Boolean,
                       ByVal notes As String)
            Me._ConsumerKind = consumerKind
            Me._ConsumerName = Normalize(consumerName, consumerKind.ToString())
            Me._Status = status
            Me._DefaultMaterialKey = Normalize(defaultMaterialKey, "surface.material.platform-default")
            Me._DefaultFrameKey = Normalize(defaultFrameKey, "platform.default")
            ' An undefined strength, such as an integer cast to the enum with no matching member,
            ' is stored as Level3 instead of as given.
            Me._DefaultFrameStrength = NormalizeStrength(defaultFrameStrength)
            ' Enum value 0 is treated as unset and replaced by ThemeBound, so a caller passing
            ' Nothing or a default-initialized mode gets ThemeBound.
            Me._ThemeInfluenceMode = If(themeInfluenceMode = 0, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound, themeInfluenceMode)
            Me._CapturesCurrentDefault = capturesCurrentDefault
            Me._CapturesMaterialFramePairing = capturesMaterialFramePairing
            Me._CapturesAllFrameStrengthLevels = capturesAllFrameStrengthLevels
            Me._IsLowRiskSurfaceVisualConsumer = isLowRiskSurfaceVisualConsumer
            Me._BlocksRuntimeRendererChange = blocksRuntimeRendererChange
            Me._BlocksHighRiskMigration = blocksHighRiskMigration
            Me._AllowsFutureOverrideThroughResolver = allowsFutureOverrideThroughResolver
            Me._Notes = Normalize(notes, String.Empty)
        End Sub

        Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        Friend ReadOnly Property ConsumerName As String
        Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus
        Friend ReadOnly Property DefaultMaterialKey As String
        Friend ReadOnly Property DefaultFrameKey As String
        Friend ReadOnly Property DefaultFrameStrength As DRAVOLIOSurfaceFrameStrength
        Friend ReadOnly Property ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode
        Friend ReadOnly Property CapturesCurrentDefault As Boolean
        Friend ReadOnly Property CapturesMaterialFramePairing As Boolean
        Friend ReadOnly Property CapturesAllFrameStrengthLevels As Boolean
        Friend ReadOnly Property IsLowRiskSurfaceVisualConsumer As Boolean
        Friend ReadOnly Property BlocksRuntimeRendererChange As Boolean
        Friend ReadOnly Property BlocksHighRiskMigration As Boolean
        Friend ReadOnly Property AllowsFutureOverrideThroughResolver As Boolean
        Friend ReadOnly Property Notes As String

        ''' <summary>
        ''' Either captured status counts, while Deferred and any other status do not. The builder
        ''' below only ever yields the WithFrameStrengthCoverage variant or Deferred, but the plain
        ''' captured variant is accepted as well.
        ''' </summary>
        Friend ReadOnly Property IsCaptured As Boolean
            Get
                Return Me.Status = DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus.CapturedLowRiskSurfaceVisualDefault OrElse
                       Me.Status = DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus.CapturedLowRiskSurfaceVisualDefaultWithFrameStrengthCoverage
            End Get
        End Property

        ''' <summary>
        ''' Nothing is treated as empty and the value is trimmed, so both Nothing and "   " yield
        ''' the fallback, while " abc " yields "abc".
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
            Dim normalizedValue As String = If(value, String.Empty).Trim()
            If normalizedValue.Length = 0 Then
                Return fallback
            End If

            Return normalizedValue
        End Function

        ''' <summary>
        ''' Enum.IsDefined compares the exact numeric value against the declared members, so
        ''' flag-like combinations or out-of-range casts are rejected.
        ''' </summary>
        Private Shared Function NormalizeStrength(ByVal value As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceFrameStrength
            If [Enum].IsDefined(GetType(DRAVOLIOSurfaceFrameStrength), value) Then
                Return value
            End If

            Return DRAVOLIOSurfaceFrameStrength.Level3
        End Function
    End Class

    ''' <summary>
    ''' Read-only aggregate over capture entries. The counters skip null entries, while the
    ''' all-entries checks ExcludesInteractiveControls and HasNoRuntimeRendererChange treat a null
    ''' entry as a failure.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport
        Private ReadOnly _entries() As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry

        Friend Sub New(ByVal name As String, ByVal entries() As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry)
            Me._Name = Normalize(name, "Surface Treatment Current Visual Capture")
            ' The caller's array is stored without copying. Nothing becomes an empty array, so
            ' every loop below can run without a null check on the array itself.
            Me._entries = If(entries, New DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry() {})
        End Sub

        Friend ReadOnly Property Name As String

        Friend ReadOnly Property Entries() As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry()
            Get
                ' Returns a shallow copy so callers cannot replace or reorder the report's
                ' entries; the entry objects themselves are shared, and they expose only read-only
                ' properties.
                Return CType(Me._entries.Clone(), DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry())
            End Get
        End Property

        ''' <summary>
        ''' Includes null slots, unlike the counters below. A null entry therefore makes EntryCount
        ''' exceed LowRiskCapturedCount, which fails the readiness equality.
        ''' </summary>
        Friend ReadOnly Property EntryCount As Integer
            Get
                Return Me._entries.Length
            End Get
        End Property

        ''' <summary>
        ''' Counts entries that are both flagged low-risk and in a captured status; an entry flagged
        ''' low-risk but left Deferred is not counted.
        ''' </summary>
        Friend ReadOnly Property LowRiskCapturedCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry In Me._entries
                    If entry Is Nothing Then Continue For
                    If entry.IsLowRiskSurfaceVisualConsumer AndAlso entry.IsCaptured Then
                        count += 1
                    End If
                Next

                Return count
            End Get
        End Property

        ''' <summary>
        ''' Counts entries that block high-risk migration; the readiness gate requires this to be
        ''' zero.
        ''' </summary>
        Friend ReadOnly Property HighRiskBlockedCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry In Me._entries
                    If entry Is Nothing Then Continue For
                    If entry.BlocksHighRiskMigration Then
                        count += 1
                    End If
                Next

                Return count
            End Get
        End Property

        ''' <summary>
        ''' Counts entries claiming coverage of all six strength levels, regardless of their status
        ''' or low-risk flag, so a covering Deferred entry also adds to it.
        ''' </summary>
        Friend ReadOnly Property FrameStrengthCoverageCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry In Me._entries
                    If entry Is Nothing Then Continue For
                    If entry.CapturesAllFrameStrengthLevels Then
                        count += 1
                    End If
                Next

                Return count
            End Get
        End Property

        ''' <summary>
        ''' True only if every consumer the catalog lists for capture has at least one captured
        ''' entry here; extra entries for kinds the catalog does not list have no effect.
        ''' </summary>
        Friend ReadOnly Property HasLowRiskCurrentVisualCapture As Boolean
            Get
                Return Me.ContainsAllCapturedConsumers(DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentVisualCaptureConsumers())
            End Get
        End Property

        Friend ReadOnly Property HasFrameStrengthCoverage As Boolean
            Get
                ' Coverage must reach at least the number of low-risk captured entries, and at
                ' least one entry must be captured. Example: 3 captured and 3 covering gives 3 >=
                ' 3 and 3 > 0, so True. With 0 captured the result is False, even though 0 >= 0.
                Return Me.FrameStrengthCoverageCount >= Me.LowRiskCapturedCount AndAlso Me.LowRiskCapturedCount > 0
            End Get
        End Property

        Friend ReadOnly Property ExcludesInteractiveControls As Boolean
            Get
                ' An empty report passes this check vacuously and returns True, unlike
                ' HasNoRuntimeRendererChange below. The first null entry or non-excluded kind
                ' returns False.
                For Each entry As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry In Me._entries
                    If entry Is Nothing Then Return False
                    If Not DRAVOLIOSurfaceTreatmentConsumerCatalog.ExcludesInteractiveControlConsumer(entry.ConsumerKind) Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        Friend ReadOnly Property HasNoRuntimeRendererChange As Boolean
            Get
                ' An empty report is rejected here, so a report with no entries cannot claim that
                ' no renderer change happens.
                If Me._entries.Length = 0 Then Return False

                For Each entry As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry In Me._entries
                    If entry Is Nothing OrElse Not entry.BlocksRuntimeRendererChange Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        Friend ReadOnly Property ReadyForLowRiskRuntimeAlignmentPlanning As Boolean
            Get
                ' Chains every gate with short-circuit AndAlso: all catalog consumers captured,
                ' entry count and low-risk captured count both equal to the catalog count,
                ' frame-strength coverage, no high-risk blockers, only non-interactive kinds, and
                ' every entry blocking renderer change. The count equalities reject extra entries
                ' that HasLowRiskCurrentVisualCapture alone would accept. For example, a duplicate
                ' entry for a captured kind keeps that check True but makes EntryCount exceed the
                ' catalog count.
                Return Me.HasLowRiskCurrentVisualCapture AndAlso
                       Me.EntryCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentVisualCaptureConsumerCount AndAlso
                       Me.LowRiskCapturedCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentVisualCaptureConsumerCount AndAlso
                       Me.HasFrameStrengthCoverage AndAlso
                       Me.HighRiskBlockedCount = 0 AndAlso
                       Me.ExcludesInteractiveControls AndAlso
                       Me.HasNoRuntimeRendererChange
            End Get
        End Property

        ''' <summary>
        ''' Linear scans that return True on the first non-null match; how many entries match is not
        ''' reported.
        ''' </summary>
        Friend Function ContainsConsumerKind(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry In Me._entries
                If entry IsNot Nothing AndAlso entry.ConsumerKind = consumerKind Then
                    Return True
                End If
            Next

            Return False
        End Function

        Friend Function ContainsStatus(ByVal status As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry In Me._entries
                If entry IsNot Nothing AndAlso entry.Status = status Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Function ContainsAllCapturedConsumers(ByVal consumers() As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            ' Nothing or an empty list returns False instead of a vacuous True, so an empty
            ' catalog never reads as fully captured.
            If consumers Is Nothing OrElse consumers.Length = 0 Then Return False

            For Each consumer As DRAVOLIOSurfaceTreatmentConsumerKind In consumers
                If Not Me.ContainsCapturedConsumer(consumer) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' A kind counts as captured if any one of its entries is captured, even when another entry
        ''' of the same kind is Deferred.
        ''' </summary>
        Private Function ContainsCapturedConsumer(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry In Me._entries
                If entry IsNot Nothing AndAlso entry.ConsumerKind = consumerKind AndAlso entry.IsCaptured Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Same scan as ContainsCapturedConsumer, but it matches on BlocksHighRiskMigration instead
        ''' of capture status.
        ''' </summary>
        Private Function ContainsBlockedConsumer(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry In Me._entries
                If entry IsNot Nothing AndAlso entry.ConsumerKind = consumerKind AndAlso entry.BlocksHighRiskMigration Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
            Dim normalizedValue As String = If(value, String.Empty).Trim()
            If normalizedValue.Length = 0 Then
                Return fallback
            End If

            Return normalizedValue
        End Function
    End Class

    ''' <summary>
    ''' Static-only builder; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentCurrentVisualCaptureBuilder
        Private Sub New()
        End Sub

        Friend Shared Function BuildLowRiskCurrentVisualCapture() As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport
            ' The ownership inventory is built once and shared across all consumers. Each catalog
            ' consumer then becomes exactly one entry, in catalog order, with its frame strength
            ' from the catalog and its notes from BuildCurrentVisualCaptureNotes.
            Dim inventory As DRAVOLIOSurfaceTreatmentOwnershipReport = DRAVOLIOSurfaceTreatmentOwnershipInventoryBuilder.BuildCurrentSurfaceTreatmentInventory()
            Dim entries As New List(Of DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry)()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentVisualCaptureConsumers()
                entries.Add(BuildCapturedLowRiskEntry(inventory, consumerKind, DRAVOLIOSurfaceTreatmentConsumerCatalog.DefaultCurrentVisualCaptureFrameStrength(consumerKind), BuildCurrentVisualCaptureNotes(consumerKind)))
            Next

            Return New DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport("Surface Treatment Current Visual Capture - Low Risk Consumers", entries.ToArray())
        End Function

        Private Shared Function BuildCapturedLowRiskEntry(ByVal inventory As DRAVOLIOSurfaceTreatmentOwnershipReport,
                                                         ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                         ByVal frameStrength As DRAVOLIOSurfaceFrameStrength,
                                                         ByVal notes As String) As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry
            ' A missing inventory entry does not stop the build. The entry is still produced, but
            ' it cannot be captured, and its name falls back to the enum name.
            Dim inventoryEntry As DRAVOLIOSurfaceTreatmentInventoryEntry = FindEntry(inventory, consumerKind)
            ' Resolves at the catalog's default strength for this consumer. The resolved keys,
            ' strength and theme mode go onto the entry, whose constructor replaces them with
            ' fallbacks if they are blank or undefined.
            Dim resolution As DRAVOLIOSurfaceTreatmentResolution = DRAVOLIOSurfaceTreatmentResolver.ResolveDefault(consumerKind, frameStrength)
            ' Resolves all six strength levels separately and without reference to the inventory
            ' lookup, so a consumer can have coverage without being captured.
            Dim hasStrengthCoverage As Boolean = HasDefaultFrameStrengthCoverage(consumerKind)

            ' Capture needs all four facts: an inventory entry exists, and it consumes the visual
            ' surface. The resolver must also report that the default preserves the current
            ' visual, and that it preserves the default visual when no override is present.
            Dim currentDefaultCaptured As Boolean = inventoryEntry IsNot Nothing AndAlso
                                                    inventoryEntry.ConsumesVisualSurface AndAlso
                                                    resolution.CompatibilityStatus = DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedDefaultPreservesCurrentVisual AndAlso
                                                    resolution.PreservesDefaultVisualWhenNoOverride
            ' Only two outcomes are possible here: captured with coverage, or Deferred. A consumer
            ' whose default is captured but fails any strength level becomes Deferred, yet still
            ' carries CapturesCurrentDefault = True.
            Dim status As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus = If(currentDefaultCaptured AndAlso hasStrengthCoverage,
                                                                             DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus.CapturedLowRiskSurfaceVisualDefaultWithFrameStrengthCoverage,
                                                                             DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus.Deferred)
            ' Arguments are positional and follow the constructor's boolean parameters in order.
            ' The pairing flag also needs UsesRecommendedFrame, and the last flag also needs
            ' IsReadyForCurrentRuntimeConsumption. The three literals mark the entry low-risk,
            ' blocking runtime renderer change, and not blocking high-risk migration. As a result,
            ' a report from this builder has HighRiskBlockedCount 0 and, when non-empty,
            ' HasNoRuntimeRendererChange True.
            Return New DRAVOLIOSurfaceTreatmentCurrentVisualCaptureEntry(consumerKind,
                                                                   If(inventoryEntry Is Nothing, consumerKind.ToString(), inventoryEntry.ConsumerName),
                                                                   status,
                                                                   resolution.ResolvedMaterialKey,
                                                                   resolution.ResolvedFrameKey,
                                                                   resolution.ResolvedFrameStrength,
                                                                   resolution.ThemeInfluenceMode,
                                                                   currentDefaultCaptured,
                                                                   currentDefaultCaptured AndAlso resolution.UsesRecommendedFrame,
                                                                   hasStrengthCoverage,
                                                                   True,
                                                                   True,
                                                                   False,
                                                                   currentDefaultCaptured AndAlso resolution.IsReadyForCurrentRuntimeConsumption,
                                                                   notes)
        End Function

        ''' <summary>
        ''' Returns fixed text for the three kinds that have dedicated notes. Every other kind gets
        ''' the catalog display name followed by a not-enabled sentence.
        ''' </summary>
        Private Shared Function BuildCurrentVisualCaptureNotes(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As String
            Select Case consumerKind
                Case DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface
                    Return "PanelShell/Dialog default treatment is already VisualSurface-owned and is captured without repainting."
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                    Return "Application shell default treatment is captured as an existing VisualSurface consumer without renderer rewiring."
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
                    Return "Progress container material-key usage is recorded as low-risk default capture; frame pairing remains governance-only."
                Case Else
                    Return DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumerKind) & " is catalog-owned but not currently enabled for low-risk capture."
            End Select
        End Function

        ''' <summary>
        ''' Checks Level1 through Level6 in turn and returns False on the first failure. Each level
        ''' must resolve to a non-null result that keeps the requested strength and reports that the
        ''' current visual is preserved. Its frame key must also equal platform.default, compared
        ''' case-insensitively, which is the same key the entry constructor uses as its blank
        ''' fallback. Example: if Level5 resolves to another frame key, the loop stops there and
        ''' Level6 is never resolved.
        ''' </summary>
        Private Shared Function HasDefaultFrameStrengthCoverage(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Dim strengths() As DRAVOLIOSurfaceFrameStrength = {
                DRAVOLIOSurfaceFrameStrength.Level1,
                DRAVOLIOSurfaceFrameStrength.Level2,
                DRAVOLIOSurfaceFrameStrength.Level3,
                DRAVOLIOSurfaceFrameStrength.Level4,
                DRAVOLIOSurfaceFrameStrength.Level5,
                DRAVOLIOSurfaceFrameStrength.Level6
            }

            For Each strength As DRAVOLIOSurfaceFrameStrength In strengths
                Dim resolution As DRAVOLIOSurfaceTreatmentResolution = DRAVOLIOSurfaceTreatmentResolver.ResolveDefault(consumerKind, strength)
                If resolution Is Nothing Then Return False
                If resolution.ResolvedFrameStrength <> strength Then Return False
                If Not String.Equals(resolution.ResolvedFrameKey, "platform.default", StringComparison.OrdinalIgnoreCase) Then Return False
                If resolution.CompatibilityStatus <> DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedDefaultPreservesCurrentVisual Then Return False
            Next

            Return True
        End Function

        ''' <summary>
        ''' Returns the first inventory entry whose kind matches, skipping nulls. A Nothing report
        ''' or no match yields Nothing, which the caller treats as not captured.
        ''' </summary>
        Private Shared Function FindEntry(ByVal report As DRAVOLIOSurfaceTreatmentOwnershipReport, ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As DRAVOLIOSurfaceTreatmentInventoryEntry
            If report Is Nothing Then Return Nothing

            For Each entry As DRAVOLIOSurfaceTreatmentInventoryEntry In report.Entries
                If entry IsNot Nothing AndAlso entry.ConsumerKind = consumerKind Then
                    Return entry
                End If
            Next

            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Read-only summary of the routing audit. Negative counts are clamped to zero at construction,
    ''' and IsReady rechecks the stored counts instead of relying on Status alone.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialSlotRoutingReport
        Friend Sub New(ByVal name As String,
                       ByVal status As DRAVOLIOSurfaceMaterialSlotRoutingStatus,
                       ByVal profileCount As Integer,
                       ByVal assignmentCount As Integer,
                       ByVal canonicalAssignmentCount As Integer,
                       ByVal nativeProfileCount As Integer,
                       ByVal hasMaterialKeyRoute As Boolean,
                       ByVal hasProfileSlotRoute As Boolean,
                       ByVal hasDesignerProfileProjection As Boolean,
                       ByVal keepsProfilesElementAgnostic As Boolean)
            Me._Name = Normalize(name, "Surface Material Slot Routing")
            Me._Status = status
            Me._ProfileCount = If(profileCount < 0, 0, profileCount)
            Me._AssignmentCount = If(assignmentCount < 0, 0, assignmentCount)
            Me._CanonicalAssignmentCount = If(canonicalAssignmentCount < 0, 0, canonicalAssignmentCount)
            Me._NativeProfileCount = If(nativeProfileCount < 0, 0, nativeProfileCount)
            Me._HasMaterialKeyRoute = hasMaterialKeyRoute
            Me._HasProfileSlotRoute = hasProfileSlotRoute
            Me._HasDesignerProfileProjection = hasDesignerProfileProjection
            Me._KeepsProfilesElementAgnostic = keepsProfilesElementAgnostic
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Status As DRAVOLIOSurfaceMaterialSlotRoutingStatus
        Friend ReadOnly Property ProfileCount As Integer
        Friend ReadOnly Property AssignmentCount As Integer
        Friend ReadOnly Property CanonicalAssignmentCount As Integer
        Friend ReadOnly Property NativeProfileCount As Integer
        Friend ReadOnly Property HasMaterialKeyRoute As Boolean
        Friend ReadOnly Property HasProfileSlotRoute As Boolean
        Friend ReadOnly Property HasDesignerProfileProjection As Boolean
        Friend ReadOnly Property KeepsProfilesElementAgnostic As Boolean

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Status must be SlotRoutingReady, and the counts must agree as well. There must
                ' be at least five profiles and at least one assignment, every assignment must be
                ' canonical, and at least two profiles must have a native binding. Example: a
                ' ready status with 6 profiles, 12 assignments, 12 canonical and 1 native profile
                ' still returns False, because Build never checks the native minimum when it sets
                ' the status.
                Return Me.Status = DRAVOLIOSurfaceMaterialSlotRoutingStatus.SlotRoutingReady AndAlso
                       Me.ProfileCount >= 5 AndAlso
                       Me.AssignmentCount > 0 AndAlso
                       Me.AssignmentCount = Me.CanonicalAssignmentCount AndAlso
                       Me.NativeProfileCount >= 2 AndAlso
                       Me.HasMaterialKeyRoute AndAlso
                       Me.HasProfileSlotRoute AndAlso
                       Me.HasDesignerProfileProjection AndAlso
                       Me.KeepsProfilesElementAgnostic
            End Get
        End Property

        Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
            Dim normalizedValue As String = If(value, String.Empty).Trim()
            If normalizedValue.Length = 0 Then
                Return fallback
            End If

            Return normalizedValue
        End Function
    End Class

    ''' <summary>
    ''' Static-only audit that recomputes routing readiness from the profile and material registries
    ''' on every Build call.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialSlotRoutingAudit
        Private Sub New()
        End Sub

        Friend Shared Function Build() As DRAVOLIOSurfaceMaterialSlotRoutingReport
            ' A Nothing result counts as zero profiles and skips the scan entirely, which leaves
            ' the agnostic flag True.
            Dim profiles() As DRAVOLIOSurfaceMaterialSlotProfile = DRAVOLIOSurfaceMaterialSlotProfileRegistry.RegisteredProfiles()
            Dim profileCount As Integer = If(profiles Is Nothing, 0, profiles.Length)
            Dim assignmentCount As Integer = 0
            Dim canonicalAssignmentCount As Integer = 0
            Dim nativeProfileCount As Integer = 0
            ' Starts True and is only ever cleared. Any null profile, null assignment,
            ' non-canonical profile id, non-generic slot or element-specific name sets it False
            ' for the whole audit.
            Dim profilesAreElementAgnostic As Boolean = True

            If profiles IsNot Nothing Then
                For Each profile As DRAVOLIOSurfaceMaterialSlotProfile In profiles
                    If profile Is Nothing Then
                        profilesAreElementAgnostic = False
                        Continue For
                    End If

                    ' A profile id fails if, after trimming, it does not start with
                    ' surface.material-profile., or if it contains a blocked term anywhere.
                    If Not IsCanonicalProfileId(profile.Id) OrElse ContainsElementSpecificTerm(profile.Id) Then
                        profilesAreElementAgnostic = False
                    End If

                    ' A per-profile flag, so a profile with several identity-preserving
                    ' assignments still adds only one to nativeProfileCount.
                    Dim profileHasNativeSpectralBinding As Boolean = False
                    Dim assignments() As DRAVOLIOSurfaceMaterialSlotAssignment = profile.Assignments()
                    For Each assignment As DRAVOLIOSurfaceMaterialSlotAssignment In assignments
                        If assignment Is Nothing Then
                            profilesAreElementAgnostic = False
                            Continue For
                        End If

                        ' Counted before any validity check, so every non-null assignment is part
                        ' of the total that canonicalAssignmentCount must match.
                        assignmentCount += 1
                        If assignment.Slot = DRAVOLIOSurfaceSlot.Unknown OrElse Not DRAVOLIOSurfaceSlotCatalog.IsGenericSlotName(assignment.Slot) Then
                            profilesAreElementAgnostic = False
                        End If

                        ' Checked on the raw key before canonicalization. A blank key is flagged
                        ' too, because ContainsElementSpecificTerm treats empty text as
                        ' element-specific.
                        If ContainsElementSpecificTerm(assignment.MaterialKey) Then
                            profilesAreElementAgnostic = False
                        End If

                        ' An assignment counts as canonical only when the registry returns a
                        ' definition whose id equals the canonicalized key and carries the
                        ' surface.material. prefix. A definition with any other id leaves the
                        ' count unchanged.
                        Dim materialKey As String = DRAVOLIOSurfaceMaterialRegistry.Canonicalize(assignment.MaterialKey)
                        Dim definition As DRAVOLIOSurfaceMaterialDefinition = DRAVOLIOSurfaceMaterialRegistry.ResolveDefinition(materialKey)
                        If definition IsNot Nothing AndAlso
                           String.Equals(definition.Id, materialKey, StringComparison.OrdinalIgnoreCase) AndAlso
                           definition.Id.StartsWith("surface.material.", StringComparison.OrdinalIgnoreCase) Then
                            canonicalAssignmentCount += 1
                            ' Native binding is considered only for assignments that passed the
                            ' canonical check above.
                            If definition.PreservesMaterialIdentity Then
                                profileHasNativeSpectralBinding = True
                            End If
                        End If
                    Next

                    If profileHasNativeSpectralBinding Then nativeProfileCount += 1
                Next
            End If

            ' Fixed probe: a free-text key for a card header at Level3 must come back as the
            ' canonical crystal-ice native key. The one call therefore exercises both key
            ' canonicalization and slot routing.
            Dim materialKeyRoute As DRAVOLIOSurfaceMaterialSlotRoute = DRAVOLIOSurfaceMaterialSlotResolver.ResolveMaterialKey(DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, "crystal ice native", DRAVOLIOSurfaceSlot.Header, DRAVOLIOSurfaceRole.Card, DRAVOLIOSurfaceFrameStrength.Level3)
            Dim hasMaterialKeyRoute As Boolean = materialKeyRoute IsNot Nothing AndAlso
                                                 String.Equals(materialKeyRoute.MaterialKey, "surface.material.crystal-ice.native", StringComparison.OrdinalIgnoreCase)
            ' Second probe: the premium-glass profile's header slot for a card must route to the
            ' frosted-glass material key. A Nothing route or any other key fails it.
            Dim profileSlotRoute As DRAVOLIOSurfaceMaterialSlotRoute = DRAVOLIOSurfaceMaterialSlotResolver.ResolveProfileSlot(DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                                                                                                                    "surface.material-profile.premium-glass",
                                                                                                                    DRAVOLIOSurfaceSlot.Header,
                                                                                                                    DRAVOLIOSurfaceRole.Card)
            Dim hasProfileSlotRoute As Boolean = profileSlotRoute IsNot Nothing AndAlso
                                                 String.Equals(profileSlotRoute.MaterialKey, "surface.material.frosted-glass", StringComparison.OrdinalIgnoreCase)
            ' Derived only from the profile count, so it is False whenever profileCount is below
            ' five.
            Dim hasDesignerProfileProjection As Boolean = profileCount >= 5

            ' The checks run in order and each later match overwrites the status, giving this
            ' precedence: resolver failure, then element-specific naming, then non-canonical
            ' material, then missing profiles. Because hasDesignerProfileProjection is False below
            ' five profiles, four profiles end as BlockedByResolverFailure. MissingProfiles
            ' survives only with at least five profiles, zero assignments and every other check
            ' passing.
            Dim status As DRAVOLIOSurfaceMaterialSlotRoutingStatus = DRAVOLIOSurfaceMaterialSlotRoutingStatus.SlotRoutingReady
            If profileCount < 5 OrElse assignmentCount = 0 Then
                status = DRAVOLIOSurfaceMaterialSlotRoutingStatus.MissingProfiles
            End If
            If assignmentCount <> canonicalAssignmentCount Then
                status = DRAVOLIOSurfaceMaterialSlotRoutingStatus.BlockedByNonCanonicalMaterial
            End If
            If Not profilesAreElementAgnostic Then
                status = DRAVOLIOSurfaceMaterialSlotRoutingStatus.BlockedByElementSpecificProfileName
            End If
            If Not hasMaterialKeyRoute OrElse Not hasProfileSlotRoute OrElse Not hasDesignerProfileProjection Then
                status = DRAVOLIOSurfaceMaterialSlotRoutingStatus.BlockedByResolverFailure
            End If

            Return New DRAVOLIOSurfaceMaterialSlotRoutingReport("Surface Material Slot Routing",
                                                          status,
                                                          profileCount,
                                                          assignmentCount,
                                                          canonicalAssignmentCount,
                                                          nativeProfileCount,
                                                          hasMaterialKeyRoute,
                                                          hasProfileSlotRoute,
                                                          hasDesignerProfileProjection,
                                                          profilesAreElementAgnostic)
        End Function

        ''' <summary>
        ''' A case-insensitive prefix check after trimming; Nothing becomes an empty string and
        ''' fails.
        ''' </summary>
        Private Shared Function IsCanonicalProfileId(ByVal profileId As String) As Boolean
            Return (If(profileId, String.Empty).Trim().StartsWith("surface.material-profile.", StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Lowercases with the invariant culture, then matches each term as a plain substring, so a
        ''' term's position does not matter. For example, an id containing "sidemenu" matches
        ''' "menu". Empty or Nothing input also counts as element-specific, so blank ids and keys
        ''' clear the agnostic flag.
        ''' </summary>
        Private Shared Function ContainsElementSpecificTerm(ByVal value As String) As Boolean
            Dim text As String = If(value, String.Empty).Trim().ToLowerInvariant()
            If text.Length = 0 Then Return True

            Dim blockedTerms() As String = {
                "button",
                "grid",
                "avatar",
                "preview",
                "date",
                "time",
                "menu",
                "toast",
                "tooltip",
                "progressbar",
                "imageviewer"
            }

            For Each term As String In blockedTerms
                If text.IndexOf(term, StringComparison.Ordinal) >= 0 Then
                    Return True
                End If
            Next

            Return False
        End Function
    End Class
End Namespace
