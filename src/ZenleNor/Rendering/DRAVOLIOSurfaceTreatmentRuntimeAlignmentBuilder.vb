' Builds the low-risk runtime alignment report. It takes one current-visual capture, then visits
' each consumer kind the catalog lists as low-risk runtime aligned. For each, it resolves the
' runtime treatment with the "auto" material request and the catalog's default frame strength. An
' entry is aligned only when the capture is ready and the resolution keeps the current default
' visual; otherwise it is blocked. Notes are picked per consumer kind.
Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeAlignmentBuilder
        Private Sub New()
        End Sub

        Friend Shared Function BuildLowRiskRuntimeAlignment() As DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport
            ' The capture is built once and shared by every entry. If it isn't ready for alignment
            ' planning, every entry ends up blocked.
            Dim currentVisualCapture As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport =
                DRAVOLIOSurfaceTreatmentCurrentVisualCaptureBuilder.BuildLowRiskCurrentVisualCapture()
            Dim entries As New List(Of DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry)()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.LowRiskRuntimeAlignedConsumers()
                entries.Add(BuildAlignedEntry(
                                currentVisualCapture,
                                consumerKind,
                                DRAVOLIOSurfaceTreatmentConsumerCatalog.DefaultLowRiskRuntimeFrameStrength(consumerKind),
                                BuildRuntimeAlignmentNotes(consumerKind)))
            Next

            Return New DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport(
                "Surface Treatment Low-Risk Runtime Alignment",
                entries.ToArray())
        End Function

        ''' <summary>
        ''' Resolves one consumer and turns the resolution into an entry, with status and flags all
        ''' derived from a single default-preserving test.
        ''' </summary>
        Private Shared Function BuildAlignedEntry(capture As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport,
                                                  consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                  frameStrength As DRAVOLIOSurfaceFrameStrength,
                                                  notes As String) As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry
            ' Resolves with the "auto" request, the same request recorded as the default mode by
            ' the surface-visual application builder.
            Dim resolution As DRAVOLIOSurfaceTreatmentResolution =
                DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeResolution(
                    consumerKind,
                    "auto",
                    frameStrength,
                    False)
            ' All six conditions must hold. A Nothing capture or a Nothing resolution
            ' short-circuits to False before any member is read.
            Dim defaultPreserving As Boolean = capture IsNot Nothing AndAlso
                                               capture.ReadyForLowRiskRuntimeAlignmentPlanning AndAlso
                                               DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.IsLowRiskSurfaceVisualConsumer(consumerKind) AndAlso
                                               resolution IsNot Nothing AndAlso
                                               resolution.CompatibilityStatus = DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedDefaultPreservesCurrentVisual AndAlso
                                               resolution.PreservesDefaultVisualWhenNoOverride
            Dim status As DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus
            ' Only two outcomes are possible here; any failure of the default-preserving test is
            ' reported as an unsupported consumer.
            If defaultPreserving Then
                status = DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus.AlignedLowRiskRuntimeSurfaceVisualRoute
            Else
                status = DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus.BlockedUnsupportedConsumer
            End If

            ' With no resolution, the keys fall back to the same defaults the pairing entry uses.
            ' The single defaultPreserving value fills four flag arguments, and the next argument
            ' is always False.
            Return New DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry(
                consumerKind,
                DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumerKind),
                status,
                If(resolution Is Nothing, "surface.material.platform-default", resolution.ResolvedMaterialKey),
                If(resolution Is Nothing, "platform.default", resolution.ResolvedFrameKey),
                frameStrength,
                If(resolution Is Nothing, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound, resolution.ThemeInfluenceMode),
                defaultPreserving,
                defaultPreserving,
                defaultPreserving,
                defaultPreserving,
                False,
                notes)
        End Function

        ''' <summary>
        ''' Known consumer kinds get a fixed note. Any other kind gets a note built from its display
        ''' name saying it isn't enabled for low-risk alignment.
        ''' </summary>
        Private Shared Function BuildRuntimeAlignmentNotes(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As String
            Select Case consumerKind
                Case DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface
                    Return "PanelShell material key resolution now flows through the treatment resolver while the existing frame painter path remains unchanged."
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                    Return "Application chrome SurfaceVisualStyle material resolution now flows through the treatment resolver without changing shell rendering."
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
                    Return "Progress container material-key resolution now flows through the treatment resolver; progress-specific container chrome is not repainted in this pass."
                Case Else
                    Return DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumerKind) & " is catalog-owned but not currently enabled for low-risk runtime alignment."
            End Select
        End Function

    End Class
End Namespace
