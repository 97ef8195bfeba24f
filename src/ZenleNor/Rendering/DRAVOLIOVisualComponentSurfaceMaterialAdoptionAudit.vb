' Builds the component surface material adoption report from probes of the surface treatment
' catalog, the public surface material gateway and the material runtime switch.
' BuildCurrentComponentSurfaceMaterialAdoption computes six route flags and hands them to
' DetermineStatus, which reports the first failed check in a fixed priority order. It then packs
' the flags, the status and four fixed lists of component names into the report. None of the
' probes reads those name lists. The explicit-override probe opens a material scope and disposes
' it before returning.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOVisualComponentSurfaceMaterialAdoptionAudit

        Private Sub New()
        End Sub

        Friend Shared Function BuildCurrentComponentSurfaceMaterialAdoption() As DRAVOLIOVisualComponentSurfaceMaterialAdoptionReport
            Dim gateway As DRAVOLIOPublicSurfaceMaterialGatewayManifest = DRAVOLIOPublicSurfaceMaterialGatewayManifest.CreateCurrent()
            Dim cardPrimitiveRuntimeRoute As Boolean = DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface)
            ' False when the gateway is Nothing. Otherwise each of the six consumer kinds must
            ' have at least one gateway entry, and a count of zero for any single kind, for
            ' example TooltipSurface, makes the whole route False.
            Dim defaultSurfaceConsumerRuntimeRoute As Boolean = gateway IsNot Nothing AndAlso
                                                                gateway.CountForConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface) > 0 AndAlso
                                                                gateway.CountForConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface) > 0 AndAlso
                                                                gateway.CountForConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface) > 0 AndAlso
                                                                gateway.CountForConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface) > 0 AndAlso
                                                                gateway.CountForConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface) > 0 AndAlso
                                                                gateway.CountForConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface) > 0
            ' All three container kinds must be runtime surface visual consumers for this flag to
            ' be True.
            Dim directContainerRuntimeRoute As Boolean = DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface) AndAlso
                                                         DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface) AndAlso
                                                         DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface)
            ' Needs at least three frame runtime proof consumers in the catalog. A count of two
            ' yields False and blocks the report at the frame body step.
            Dim frameBodyMaterialRoute As Boolean = DRAVOLIOSurfaceTreatmentConsumerCatalog.FrameRuntimeProofConsumerCount >= 3
            Dim noExplicitOnlySurfaceGate As Boolean = ProbeExplicitMaterialOverrideProtection()
            Dim interactiveInternalsOutOfScope As Boolean = DRAVOLIOSurfaceTreatmentConsumerCatalog.InteractiveControlsAreOutOfScope
            ' The flags are passed in the parameter order DetermineStatus declares. Swapping two
            ' Boolean arguments would still compile under Option Strict, so keep the order when
            ' adding checks.
            Dim status As DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus = DetermineStatus(
                cardPrimitiveRuntimeRoute,
                defaultSurfaceConsumerRuntimeRoute,
                directContainerRuntimeRoute,
                frameBodyMaterialRoute,
                noExplicitOnlySurfaceGate,
                interactiveInternalsOutOfScope)

            Return New DRAVOLIOVisualComponentSurfaceMaterialAdoptionReport(
                "ZenleNor Component Surface Material Adoption",
                status,
                cardPrimitiveRuntimeRoute,
                defaultSurfaceConsumerRuntimeRoute,
                directContainerRuntimeRoute,
                frameBodyMaterialRoute,
                noExplicitOnlySurfaceGate,
                interactiveInternalsOutOfScope,
                PrimitiveConsumers(),
                DefaultSurfaceConsumers(),
                DirectContainerConsumers(),
                FrameBackedConsumers())
        End Function

        ''' <summary>
        ''' Checks run in a fixed order and only the first failure is reported. The
        ''' explicit-override probe has no status of its own and is reported as a default surface
        ''' consumer block. Example: with card route True, default route True, probe False and
        ''' direct container route False, the result is BlockedByDefaultSurfaceConsumerRoute, and
        ''' the container failure stays hidden until the probe passes. Closed needs all six flags
        ''' True.
        ''' </summary>
        Private Shared Function DetermineStatus(hasCardPrimitiveRuntimeRoute As Boolean,
                                                hasDefaultSurfaceConsumerRuntimeRoute As Boolean,
                                                hasDirectContainerRuntimeRoute As Boolean,
                                                hasFrameBodyMaterialRoute As Boolean,
                                                hasNoExplicitOnlySurfaceGate As Boolean,
                                                interactiveInternalsRemainOutOfMaterialScope As Boolean) As DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus
            If Not hasCardPrimitiveRuntimeRoute Then
                Return DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus.BlockedByCardPrimitiveRoute
            End If

            If Not hasDefaultSurfaceConsumerRuntimeRoute OrElse Not hasNoExplicitOnlySurfaceGate Then
                Return DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus.BlockedByDefaultSurfaceConsumerRoute
            End If

            If Not hasDirectContainerRuntimeRoute Then
                Return DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus.BlockedByDirectContainerRoute
            End If

            If Not hasFrameBodyMaterialRoute Then
                Return DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus.BlockedByFrameBodyMaterialRoute
            End If

            If Not interactiveInternalsRemainOutOfMaterialScope Then
                Return DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus.BlockedByInteractiveScopeLeak
            End If

            Return DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus.Closed
        End Function

        ''' <summary>
        ''' Opens a crystal-ice material scope, then resolves the root slot of a card surface,
        ''' giving the resolver the soft-mist key and the flag True. It returns True only when the
        ''' resolver keeps soft-mist, compared case-insensitively, instead of the scoped key. The
        ''' Return sits inside Using, so the scope is disposed on the way out, including when the
        ''' resolver throws.
        ''' </summary>
        Private Shared Function ProbeExplicitMaterialOverrideProtection() As Boolean
            Using DRAVOLIOSurfaceMaterialRuntimeSwitch.BeginMaterialScope("surface.material.crystal-ice")
                Return String.Equals(
                    DRAVOLIOSurfaceMaterialRuntimeSwitch.ResolveRuntimeMaterialKey(
                        DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                        "surface.material.soft-mist",
                        True,
                        DRAVOLIOSurfaceSlot.Root),
                    "surface.material.soft-mist",
                    StringComparison.OrdinalIgnoreCase)
            End Using
        End Function

        ''' <summary>
        ''' Exactly 27 names, the report's minimum. DRAVOLIOCard also appears in
        ''' DefaultSurfaceConsumers; duplicates are only collapsed within one list.
        ''' </summary>
        Private Shared Function PrimitiveConsumers() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From
            {
                "DRAVOLIOAppLayout", "DRAVOLIOSplitView", "DRAVOLIOAgendaView", "DRAVOLIOAppliedFiltersBar",
                "DRAVOLIOChartLegend", "DRAVOLIODashboardGrid", "DRAVOLIOFilterBuilder", "DRAVOLIOKanbanBoard",
                "DRAVOLIOMasterDetailView", "DRAVOLIOMetricCard", "DRAVOLIOPivotTable", "DRAVOLIOTreeGrid",
                "DRAVOLIOCallout", "DRAVOLIOEmptyState", "DRAVOLIOFormValidationSummary", "DRAVOLIOLoadingSkeleton",
                "DRAVOLIONotificationPanel", "DRAVOLIORating", "DRAVOLIOStatusBanner", "DRAVOLIOCalendarView",
                "DRAVOLIOImageViewer", "DRAVOLIOContentCarousel", "DRAVOLIOFileDropZone", "DRAVOLIONavigationRail",
                "DRAVOLIOWizard", "DRAVOLIOTransferList", "DRAVOLIOCard"
            })
        End Function

        ''' <summary>
        ''' Seven names, including DRAVOLIOBackground; the gateway check above probes six consumer
        ''' kinds and never reads this list.
        ''' </summary>
        Private Shared Function DefaultSurfaceConsumers() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From
            {
                "DRAVOLIOBackground", "DRAVOLIOCard", "DRAVOLIOGroupBox", "DRAVOLIOToast", "DRAVOLIOTooltip", "DRAVOLIOTopBar", "DRAVOLIOToolbar"
            })
        End Function

        ''' <summary>
        ''' Five component names carried into the report; the direct container flag comes from three
        ''' catalog consumer kinds, not from these names.
        ''' </summary>
        Private Shared Function DirectContainerConsumers() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From
            {
                "DRAVOLIOExpander", "DRAVOLIOMenuBar", "DRAVOLIOCommandPalette", "DRAVOLIODataForm", "DRAVOLIOPropertyGrid"
            })
        End Function

        ''' <summary>
        ''' Six names, while the frame body flag only asks the catalog for at least three proof
        ''' consumers; this list is not counted.
        ''' </summary>
        Private Shared Function FrameBackedConsumers() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From
            {
                "DRAVOLIOListBox", "DRAVOLIOListView", "DRAVOLIOTreeRenderer", "DRAVOLIODropDownListFloatContent",
                "DropDownMenuRenderer", "DRAVOLIOToastRenderer"
            })
        End Function

    End Class
End Namespace
