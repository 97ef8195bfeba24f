' Derives one adoption status for consumer-to-slot routing and packages it with the counts and
' flags behind it. Build counts how many of eleven fixed consumer kinds the slot catalog accepts
' and gives a default slot. It then runs one resolver probe for the top-bar consumer and folds
' both results and the caller's bypass count into a report. Each later check in Build overwrites
' the status, so the last failing check in order decides it. Every call re-reads the catalog and
' resolver and writes no state.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering
    ' ============================================================================
    ' DRAVOLIOSurfaceMaterialAdoptionAudit
    ' ----------------------------------------------------------------------------
    ' Audit-Schicht für Material-/Slot-Adoption.
    '
    ' Ziel:
    ' - Konsumenten-Slot-Zuordnungen aus einem klaren Zustand ableiten.
    ' - Sicherstellen, dass die Konsumenten wirklich über Slot-Materialien
    '   aufgelöst werden.
    '
    ' Die Audit-Schicht liest nur den Slot-Routing-Stand aus.
    ' ============================================================================
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialAdoptionAudit
        Private Sub New()
        End Sub

        Friend Shared Function Build(componentExplicitRuntimeBypassCount As Integer) As DRAVOLIOSurfaceMaterialAdoptionReport
            ' Must match the eleven kinds listed in CountKnownConsumerMappings; if that list grows
            ' and this number does not, one unmapped kind would still pass the comparison.
            Dim expectedCount As Integer = 11
            Dim mappedCount = CountKnownConsumerMappings()
            Dim hasCatalog = mappedCount >= expectedCount
            Dim hasGateway = HasExplicitSlotGatewayProbe()
            Dim status As DRAVOLIOSurfaceMaterialAdoptionStatus = DRAVOLIOSurfaceMaterialAdoptionStatus.SlotAdoptionReady

            ' Precedence runs catalog, gateway, mapping gap, then bypass. hasCatalog and the
            ' mapping-gap test use the same comparison, so with 10 of 11 mapped the result ends as
            ' BlockedByConsumerSlotMappingGap (or the bypass status), not
            ' MissingConsumerSlotCatalog.
            If Not hasCatalog Then
                status = DRAVOLIOSurfaceMaterialAdoptionStatus.MissingConsumerSlotCatalog
            End If

            If Not hasGateway Then
                status = DRAVOLIOSurfaceMaterialAdoptionStatus.BlockedByMissingSlotRuntimeGateway
            End If

            If mappedCount < expectedCount Then
                status = DRAVOLIOSurfaceMaterialAdoptionStatus.BlockedByConsumerSlotMappingGap
            End If

            ' Any positive count wins over every other failure; a caller passing 0 can never
            ' receive this status.
            If componentExplicitRuntimeBypassCount > 0 Then
                status = DRAVOLIOSurfaceMaterialAdoptionStatus.BlockedByComponentExplicitRuntimeBypass
            End If

            Return New DRAVOLIOSurfaceMaterialAdoptionReport(
                "Surface Material Adoption",
                status,
                mappedCount,
                expectedCount,
                hasCatalog,
                hasGateway,
                componentExplicitRuntimeBypassCount)
        End Function

        Private Shared Function CountKnownConsumerMappings() As Integer
            Dim count As Integer = 0
            Dim consumers() As DRAVOLIOSurfaceTreatmentConsumerKind = {
                DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.FloatingOverlaySurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
            }

            For Each consumer In consumers
                ' A kind counts only when the catalog accepts it as a broad surface consumer and
                ' also returns a slot other than Unknown for it; if either check fails, it is left
                ' out.
                If DRAVOLIOSurfaceMaterialConsumerSlotCatalog.IsKnownBroadSurfaceConsumer(consumer) AndAlso
                   DRAVOLIOSurfaceMaterialConsumerSlotCatalog.ResolveDefaultSlot(consumer, DRAVOLIOSurfaceSlot.Unknown) <> DRAVOLIOSurfaceSlot.Unknown Then
                    count += 1
                End If
            Next

            Return count
        End Function

        Private Shared Function HasExplicitSlotGatewayProbe() As Boolean
            ' Probes the resolver once with free text for the top-bar consumer, passing the
            ' catalog's own default slot for that consumer.
            Dim route = DRAVOLIOSurfaceMaterialSlotResolver.ResolveMaterialKey(
                DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface,
                "frosted glass",
                DRAVOLIOSurfaceMaterialConsumerSlotCatalog.ResolveDefaultSlot(DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface, DRAVOLIOSurfaceSlot.Unknown),
                DRAVOLIOSurfaceRole.ApplicationChrome,
                DRAVOLIOSurfaceFrameStrength.Level4)

            ' Passes only when a route comes back, its key equals the canonical frosted-glass key
            ' ignoring case, and it resolved to the Header slot.
            Return route IsNot Nothing AndAlso
                   String.Equals(route.MaterialKey, "surface.material.frosted-glass", StringComparison.OrdinalIgnoreCase) AndAlso
                   route.Slot = DRAVOLIOSurfaceSlot.Header
        End Function
    End Class
End Namespace
