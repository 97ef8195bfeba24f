' Checks that the designer layer exposes complete material, profile and slot catalogs and that the
' studio snapshot and readiness gate report matching facts. Evaluate reads all five sources once
' and walks the profiles to total their assignments and count the native ones. It then appends one
' status for each failed threshold. Failures accumulate instead of overriding one another. Ready
' is added only when the list stays empty, which lets the report's IsReady test for a single Ready
' entry.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq
Imports ZenleNor.ThemeStudio

Namespace ZenleNor.Rendering
    ' ============================================================================
    ' DRAVOLIOSurfaceMaterialDesignerIntegrationAudit
    ' ----------------------------------------------------------------------------
    ' Audit-Schicht für Theme Studio / Designer.
    '
    ' Ziel:
    ' - Materialien, Material-Profile und Slots sollen im Designer sichtbar
    '   und vollständig vorliegen.
    ' - Die Designer-Schicht darf material definitions, profiles und assignments
    '   vollständig lesen können.
    ' - Profile mit nativen Zuordnungen werden gezählt und müssen vorhanden sein.
    ' ============================================================================
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialDesignerIntegrationAudit
        Private Sub New()
        End Sub

        Friend Shared Function Evaluate() As DRAVOLIOSurfaceMaterialDesignerIntegrationReport
            Dim statuses As New List(Of DRAVOLIOSurfaceMaterialDesignerIntegrationStatus)()
            Dim materials = DRAVOLIOSurfaceDesigner.GetMaterials()
            Dim materialProfiles = DRAVOLIOSurfaceDesigner.GetMaterialProfiles()
            Dim slots = DRAVOLIOSurfaceDesigner.GetSlots()
            ' The snapshot and gate are read separately from the designer lists, so their profile
            ' and slot counts are checked against the same minimums on their own below.
            Dim snapshot = JalriRexStudioSnapshotBuilder.Build()
            Dim gateReport = JalriRexStudioReadinessGate.Evaluate()
            Dim assignmentCount As Integer = 0
            Dim nativeProfileCount As Integer = 0

            If materialProfiles IsNot Nothing Then
                For Each profile In materialProfiles
                    ' Null entries are skipped without adding a status, but they still count
                    ' toward materialProfiles.Count in the profile minimum below.
                    If profile Is Nothing Then
                        Continue For
                    End If

                    assignmentCount += profile.AssignmentCount

                    If profile.HasNativeAssignments Then
                        nativeProfileCount += 1
                    End If

                    ' This can add MissingAssignmentDetails once for each empty profile, and the
                    ' total check below can add it again, so the status list may hold duplicates.
                    If profile.AssignmentCount <= 0 Then
                        statuses.Add(DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.MissingAssignmentDetails)
                    End If
                Next
            End If

            ' Minimums are 8 materials, 5 profiles, 10 slots, 2 native profiles and 10
            ' assignments. The profile and assignment minimums are repeated in
            ' DRAVOLIOSurfaceMaterialIntegrityReport.IsCommerciallyReady, so change them together.
            If materials Is Nothing OrElse materials.Count < 8 Then
                statuses.Add(DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.MissingMaterialCatalog)
            End If

            If materialProfiles Is Nothing OrElse materialProfiles.Count < 5 Then
                statuses.Add(DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.MissingProfileCatalog)
            End If

            If slots Is Nothing OrElse slots.Count < 10 Then
                statuses.Add(DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.MissingSlotCatalog)
            End If

            If nativeProfileCount < 2 Then
                statuses.Add(DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.MissingNativeProfile)
            End If

            If assignmentCount < 10 Then
                statuses.Add(DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.MissingAssignmentDetails)
            End If

            ' A null snapshot fails both snapshot checks and adds two statuses.
            If snapshot Is Nothing OrElse snapshot.MaterialProfileCount < 5 Then
                statuses.Add(DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.SnapshotMissingProfileFacts)
            End If

            If snapshot Is Nothing OrElse snapshot.SlotCount < 10 Then
                statuses.Add(DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.SnapshotMissingSlotFacts)
            End If

            ' Only the gate's profile and slot counts are compared; for example, a gate reporting
            ' 5 profiles and 9 slots adds this status.
            If gateReport Is Nothing OrElse gateReport.MaterialProfileCount < 5 OrElse gateReport.SlotCount < 10 Then
                statuses.Add(DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.GateMissingNativeProfileProtection)
            End If

            ' Ready is added only here, so it never appears alongside a failure status.
            If statuses.Count = 0 Then
                statuses.Add(DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.Ready)
            End If

            ' Counts from null sources are reported as 0; assignmentCount and nativeProfileCount
            ' cover only the non-null profiles.
            Return New DRAVOLIOSurfaceMaterialDesignerIntegrationReport(
                If(materials Is Nothing, 0, materials.Count),
                If(materialProfiles Is Nothing, 0, materialProfiles.Count),
                If(slots Is Nothing, 0, slots.Count),
                assignmentCount,
                nativeProfileCount,
                statuses,
                "Designer integration projects material definitions, slot profiles, slot assignments, and generic slots from canonical owners.")
        End Function
    End Class
End Namespace
