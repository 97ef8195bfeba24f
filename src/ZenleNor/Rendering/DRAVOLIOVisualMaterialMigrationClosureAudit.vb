' Builds the closing report for the visual material migration from five upstream reports and the
' registered material profile catalog. BuildFinalMaterialMigrationClosure collects those inputs,
' reduces them to four readiness flags and picks one status in a fixed precedence. It then passes
' the inputs, the profile count and two fixed path lists into the report constructor. The report
' repeats its own stricter checks, so a Closed status alone does not make the report closed. The
' retired-root helper here builds the same path the report checks for, so the two must produce
' identical strings.
Imports System.Collections.ObjectModel

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOVisualMaterialMigrationClosureAudit

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The upstream reports are fetched fresh on each call and each may be Nothing. Every flag
        ''' below tests for Nothing before reading members, so a missing report yields a blocked
        ''' status instead of an exception.
        ''' </summary>
        Friend Shared Function BuildFinalMaterialMigrationClosure() As DRAVOLIOVisualMaterialMigrationClosureReport
            Dim ownershipReport As DRAVOLIOVisualOwnershipLockdownReport =
                DRAVOLIOVisualOwnershipLockdownAudit.BuildCurrentVisualOwnershipLockdown()
            Dim surfaceProofReport As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentReport =
                DRAVOLIOSurfaceTreatmentConsumerProofAlignmentAudit.BuildFinalConsumerProofAlignment()
            Dim scopeBoundaryReport As DRAVOLIOSurfaceTreatmentScopeBoundaryReport =
                DRAVOLIOSurfaceTreatmentScopeBoundaryAudit.BuildSurfaceOnlyScopeBoundary()
            Dim resolutionValidationReport As DRAVOLIOSurfaceTreatmentResolutionValidationReport =
                DRAVOLIOSurfaceTreatmentResolutionValidationBuilder.BuildCurrentCompatibilityValidation()
            Dim commercialClosureManifest As DRAVOLIOVisualCommercialGovernanceClosureManifest =
                DRAVOLIOVisualCommercialGovernanceClosureManifest.CreateCurrent()
            Dim profiles() As DRAVOLIOSurfaceTreatmentMaterialProfile =
                DRAVOLIOSurfaceTreatmentMaterialProfileCatalog.RegisteredProfiles()
            ' A Nothing catalog counts as zero profiles, which later fails the eight-profile
            ' threshold instead of throwing.
            Dim materialProfileCount As Integer = If(profiles Is Nothing, 0, profiles.Length)
            ' Needs both the proof alignment and the locked surface-only scope. Either report
            ' being Nothing makes this False.
            Dim surfaceReady As Boolean =
                surfaceProofReport IsNot Nothing AndAlso
                surfaceProofReport.IsAligned AndAlso
                scopeBoundaryReport IsNot Nothing AndAlso
                scopeBoundaryReport.IsSurfaceOnlyScopeLocked
            ' The resolution validation and the profile count belong here, not in surfaceReady.
            ' With seven registered profiles and every other check True, this is False and the
            ' status becomes BlockedByMaterialRuntime. UsesSingleConsumerCatalog is not tested
            ' here, although the report's RuntimeUsesSurfaceVisualOnly requires it.
            Dim runtimeReady As Boolean =
                surfaceProofReport IsNot Nothing AndAlso
                surfaceProofReport.RuntimeSurfaceVisualApplicationMatchesCatalog AndAlso
                surfaceProofReport.HasNoParallelMaterialOrFramePath AndAlso
                resolutionValidationReport IsNot Nothing AndAlso
                resolutionValidationReport.ReadyForConsumerMigrationPlanning AndAlso
                materialProfileCount >= 8
            Dim themeReady As Boolean =
                commercialClosureManifest IsNot Nothing AndAlso
                commercialClosureManifest.IsClosed AndAlso
                commercialClosureManifest.LocksThemeRenderingBoundary
            Dim ownershipReady As Boolean =
                ownershipReport IsNot Nothing AndAlso
                ownershipReport.IsLockedDown
            ' Only the first failing flag is reported, in the order surface, runtime, theme,
            ' ownership.
            Dim status As DRAVOLIOVisualMaterialMigrationClosureStatus =
                DetermineStatus(surfaceReady, runtimeReady, themeReady, ownershipReady)

            ' The name matches the report's own fallback, so a blank name would give the same
            ' result. The path lists are trimmed, slash-normalised and deduplicated by the report
            ' before its coverage checks run.
            Return New DRAVOLIOVisualMaterialMigrationClosureReport(
                "ZenleNor Visual Material Migration Closure",
                status,
                ownershipReport,
                surfaceProofReport,
                scopeBoundaryReport,
                resolutionValidationReport,
                commercialClosureManifest,
                materialProfileCount,
                RetiredRoots(),
                FinalOwners())
        End Function

        ''' <summary>
        ''' Returns the first blocker in a fixed order. If surface alignment and ownership both
        ''' fail, the result is BlockedBySurfaceAlignment, and the ownership gap stays hidden until
        ''' the earlier flags pass. Closed is returned only when all four flags are True.
        ''' </summary>
        Private Shared Function DetermineStatus(
            surfaceReady As Boolean,
            runtimeReady As Boolean,
            themeReady As Boolean,
            ownershipReady As Boolean) As DRAVOLIOVisualMaterialMigrationClosureStatus
            If Not surfaceReady Then
                Return DRAVOLIOVisualMaterialMigrationClosureStatus.BlockedBySurfaceAlignment
            End If

            If Not runtimeReady Then
                Return DRAVOLIOVisualMaterialMigrationClosureStatus.BlockedByMaterialRuntime
            End If

            If Not themeReady Then
                Return DRAVOLIOVisualMaterialMigrationClosureStatus.BlockedByThemeBoundary
            End If

            If Not ownershipReady Then
                Return DRAVOLIOVisualMaterialMigrationClosureStatus.BlockedByOwnershipGap
            End If

            Return DRAVOLIOVisualMaterialMigrationClosureStatus.Closed
        End Function

        Private Shared Function RetiredRoots() As IReadOnlyList(Of String)
            ' Twelve entries; the report needs at least 8, including Painting/Material,
            ' Painting/Shadow and the SurfaceVisualSystem root. The Painting parent is listed
            ' beside its children because matching is by exact path, not prefix.
            ' RetiredSurfaceRoot("Material", "System") gives
            ' "DRAVOLIOSystem/Visual/Surface/MaterialSystem", which is distinct from the final owner
            ' "DRAVOLIOSystem/Visual/Surface/Material".
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                RetiredRoot("SurfaceVisual", "System"),
                "DRAVOLIOSystem/Visual/ThemeSystem/Rendering/Painting",
                "DRAVOLIOSystem/Visual/ThemeSystem/Rendering/Painting/Material",
                "DRAVOLIOSystem/Visual/ThemeSystem/Rendering/Painting/Shadow",
                "DRAVOLIOSystem/Visual/ThemeSystem/Interaction",
                "DRAVOLIOSystem/Visual/ThemeSystem/Surface",
                "DRAVOLIOSystem/ArchitectureSystem/Shadow",
                RetiredSurfaceRoot("Material", "System"),
                RetiredSurfaceRoot("SurfaceChrome", "System"),
                RetiredSurfaceRoot("SurfaceFrame", "System"),
                RetiredSurfaceRoot("SurfaceTheme", "System"),
                RetiredSurfaceRoot("SurfaceVisualStyle", "System")
            })
        End Function

        ''' <summary>
        ''' Joins the two parts with no separator, so "SurfaceVisual" and "System" form one path
        ''' segment directly under "DRAVOLIOSystem/".
        ''' </summary>
        Private Shared Function RetiredRoot(firstNamePart As String, secondNamePart As String) As String
            Return "DRAVOLIOSystem/" & firstNamePart & secondNamePart
        End Function

        ''' <summary>
        ''' Joins the two parts with no separator under "DRAVOLIOSystem/Visual/Surface/". For
        ''' example, ("SurfaceFrame", "System") gives ".../Surface/SurfaceFrameSystem".
        ''' </summary>
        Private Shared Function RetiredSurfaceRoot(firstNamePart As String, secondNamePart As String) As String
            Return "DRAVOLIOSystem/Visual/Surface/" & firstNamePart & secondNamePart
        End Function

        ''' <summary>
        ''' Eleven entries. The report requires at least eight of them and checks eight by exact
        ''' path: Surface Material, Frame and Chrome, Shadow, Effects, ComponentChrome,
        ''' Interaction/VisualFeedback and ThemeSystem. Surface/Runtime, Primitives and SharedTokens
        ''' count only toward the threshold.
        ''' </summary>
        Private Shared Function FinalOwners() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIOSystem/Visual/Surface/Material",
                "DRAVOLIOSystem/Visual/Surface/Frame",
                "DRAVOLIOSystem/Visual/Surface/Chrome",
                "DRAVOLIOSystem/Visual/Surface/Runtime",
                "DRAVOLIOSystem/Visual/Shadow",
                "DRAVOLIOSystem/Visual/Effects",
                "DRAVOLIOSystem/Interaction/VisualFeedback",
                "DRAVOLIOSystem/Visual/ComponentChrome",
                "DRAVOLIOSystem/Visual/Primitives",
                "DRAVOLIOSystem/Visual/SharedTokens",
                "DRAVOLIOSystem/Visual/ThemeSystem"
            })
        End Function

    End Class

End Namespace
