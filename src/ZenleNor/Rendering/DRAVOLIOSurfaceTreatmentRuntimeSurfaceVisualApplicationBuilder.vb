' Checks each runtime surface-visual consumer for readiness. It does this by resolving a fixed
' explicit material key and confirming the result against an expected canonical key and the
' material registry. The builder makes one probed entry per catalog consumer, classifies its
' status in priority order, and hands the list to the report. The report computes every aggregate
' once in its constructor from that list. Readiness needs every entry to be ready and every
' catalog consumer to be present.
Namespace ZenleNor.Rendering
    ''' <summary>
    ''' All values are computed once in the constructor and exposed as read-only properties, so they
    ''' reflect the entries at construction time.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationReport
        Friend Sub New(name As String,
                       entries As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry())
            Me.Name = Normalize(name, "Surface Treatment Runtime Surface Visual Application")
            ' Entries must be assigned before the loop and the readiness check, because
            ' ContainsAllRuntimeSurfaceVisualConsumers reads them through Contains.
            Me.Entries = If(entries, New DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry() {})
            ' Includes Nothing slots, which the loop below treats as failing every check.
            Me.EntryCount = Me.Entries.Length

            Dim ready As Integer = 0
            ' These two start False for an empty list, while excludesInteractive starts True. An
            ' empty report still isn't ready, because PreservesDefaultVisuals is False.
            Dim preserves As Boolean = EntryCount > 0
            Dim usesOfficial As Boolean = EntryCount > 0
            Dim excludesInteractive As Boolean = True

            For Each entry As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry In Me.Entries
                ' A single Nothing entry clears all three aggregate flags, though it doesn't
                ' change the ready count.
                If entry Is Nothing Then
                    preserves = False
                    usesOfficial = False
                    excludesInteractive = False
                Else
                    If entry.IsReady Then
                        ready += 1
                    End If
                    preserves = preserves AndAlso entry.PreservesDefaultVisualWithAuto
                    usesOfficial = usesOfficial AndAlso entry.UsesOfficialResolver AndAlso entry.UsesOfficialMaterialRegistry
                    excludesInteractive = excludesInteractive AndAlso entry.ExcludesInteractiveControls
                End If
            Next

            Me.ReadySurfaceCount = ready
            Me.PreservesDefaultVisuals = preserves
            Me.UsesOfficialResolverAndRegistry = usesOfficial
            Me.ExcludesInteractiveControls = excludesInteractive
            ' The count has to match the catalog, and each catalog consumer has to be present. For
            ' example, three ready entries where one kind appears twice and another is missing
            ' pass the count checks but fail the presence check.
            Me.ReadyForSurfaceVisualMaterialSelection =
                EntryCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumerCount AndAlso
                ReadySurfaceCount = EntryCount AndAlso
                PreservesDefaultVisuals AndAlso
                UsesOfficialResolverAndRegistry AndAlso
                ExcludesInteractiveControls AndAlso
                ContainsAllRuntimeSurfaceVisualConsumers()
        End Sub

        Friend ReadOnly Property Name As String

        Friend ReadOnly Property Entries As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry()

        Friend ReadOnly Property EntryCount As Integer

        Friend ReadOnly Property ReadySurfaceCount As Integer

        Friend ReadOnly Property PreservesDefaultVisuals As Boolean

        Friend ReadOnly Property UsesOfficialResolverAndRegistry As Boolean

        Friend ReadOnly Property ExcludesInteractiveControls As Boolean

        Friend ReadOnly Property ReadyForSurfaceVisualMaterialSelection As Boolean

        ''' <summary>
        ''' Linear scan ignoring Nothing slots; true on the first entry with the given kind.
        ''' </summary>
        Friend Function Contains(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry In Entries
                If entry IsNot Nothing AndAlso entry.ConsumerKind = consumerKind Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' True when each kind the catalog lists has at least one entry; for an empty catalog list
        ''' it returns True.
        ''' </summary>
        Private Function ContainsAllRuntimeSurfaceVisualConsumers() As Boolean
            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumers()
                If Not Contains(consumerKind) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim trimmed As String = If(value, String.Empty).Trim()
            If trimmed.Length = 0 Then
                Return fallback
            End If

            Return trimmed
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationBuilder
        Private Sub New()
        End Sub

        ''' <summary>
        ''' One probed entry per catalog runtime surface-visual consumer, in catalog order, with the
        ''' gateway flag taken from the catalog.
        ''' </summary>
        Friend Shared Function BuildRuntimeSurfaceVisualApplicationReadiness() As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationReport
            Dim entries As New List(Of DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry)()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumers()
                Add(entries,
                    consumerKind,
                    DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumerKind),
                    DRAVOLIOSurfaceTreatmentConsumerCatalog.IsPublicSurfaceGateway(consumerKind))
            Next

            Return New DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationReport(
                "Surface Treatment Runtime Surface Visual Application Readiness",
                entries.ToArray())
        End Function

        Private Shared Sub Add(entries As List(Of DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry),
                               consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                               consumerName As String,
                               isPublicSurfaceGateway As Boolean)
            ' A Nothing list is ignored silently and no entry is added.
            If entries Is Nothing Then
                Return
            End If

            ' The probe passes a short key and expects the resolver to return the full registry
            ' key; Level3 and True are fixed probe arguments.
            Const probeMaterialKey As String = "crystal"
            Const expectedMaterialKey As String = "surface.material.crystal-ice"

            Dim resolvedKey As String = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeMaterialKey(
                consumerKind,
                probeMaterialKey,
                DRAVOLIOSurfaceFrameStrength.Level3,
                True)
            Dim expectedResolver As Boolean = String.Equals(resolvedKey, expectedMaterialKey, StringComparison.OrdinalIgnoreCase)
            ' The registry is checked on the resolved key independently of the expected-key match;
            ' both must pass for the consumer to be ready.
            Dim usesRegistry As Boolean = DRAVOLIOSurfaceMaterialRegistry.Contains(resolvedKey)
            Dim surfaceVisualConsumer As Boolean = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.IsSurfaceVisualConsumer(consumerKind)
            Dim interactiveExcluded As Boolean = DRAVOLIOSurfaceTreatmentConsumerCatalog.ExcludesInteractiveControlConsumer(consumerKind)

            Dim status As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus
            ' Priority order: interactive scope, then unsupported consumer, then resolver. For
            ' example, a consumer that is both interactive and unsupported reports
            ' BlockedByInteractiveControlScope.
            If Not interactiveExcluded Then
                status = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus.BlockedByInteractiveControlScope
            ElseIf Not surfaceVisualConsumer Then
                status = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus.BlockedByUnsupportedConsumer
            ElseIf Not expectedResolver OrElse Not usesRegistry Then
                status = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus.BlockedByIncompleteResolver
            Else
                status = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus.ReadyForSurfaceVisualMaterialSelection
            End If

            ' The "auto" request and the first True are recorded for every entry and aren't
            ' derived from the probe; only the resolver, registry and interactive results vary.
            entries.Add(New DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry(
                consumerKind,
                consumerName,
                status,
                "auto",
                probeMaterialKey,
                resolvedKey,
                True,
                expectedResolver,
                usesRegistry,
                isPublicSurfaceGateway,
                interactiveExcluded,
                "Auto preserves the existing visual path. Explicit material keys resolve through Surface Treatment resolver and the official material registry."))
        End Sub
    End Class
End Namespace
