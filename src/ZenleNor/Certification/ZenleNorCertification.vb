' Exposes internal certification entry points and a manifest that grades final architecture
' closure. ZenleNorCertification is a Shared-only gateway: two factories return the current
' certification manifest and a freshly run quality report, and the AttachCenter overloads build a
' certification center page on a window, showing any build failure in the window's error dialog
' instead of throwing. ZenleNorFinalArchitectureClosureManifest is an immutable snapshot made
' through CreateFromFacts. Fourteen boolean facts are reduced to a status by ordered checks in
' ResolveStatus, the status picks a fixed summary sentence, and four fixed name lists are trimmed
' and de-duplicated into read-only collections. IsClosed and HasClosureBlocker then combine that
' status with a completeness check over the name, id, list sizes and thirteen of the facts.
Namespace ZenleNor.Certification
''' <summary>
''' Provides internal certification access for the current ZenleNor maturity truth.
''' </summary>
Friend NotInheritable Class ZenleNorCertification
	''' <summary>
	''' The private constructor keeps the class from being instantiated, so every member is reached
	''' as a Shared call on the type.
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>
	''' Delegates straight to ZenleNorCertificationManifest.CreateCurrent, so each call yields
	''' whatever that factory builds and nothing is cached here.
	''' </summary>
	Friend Shared Function CreateManifest() As ZenleNorCertificationManifest
		Return ZenleNorCertificationManifest.CreateCurrent()
	End Function

	''' <summary>
	''' Runs the quality orchestrator on every call rather than returning a stored report, so the
	''' cost of a full run is paid each time.
	''' </summary>
	Friend Shared Function CreateQualityReport() As DRAVOLIOQualityReport
		Return DRAVOLIOQualityOrchestrator.Run()
	End Function

	''' <summary>
	''' Attaches the read-only ZenleNor Certification Center to an application window.
	''' </summary>
	''' <param name="window">The application window that will host the center.</param>
	''' <returns>A disposable page object that owns the center page lifetime.</returns>
	Public Shared Function AttachCenter(ByVal window As Application.DRAVOLIOApplicationWindow) As IDisposable
		' The null check comes before the page is created, so a missing window surfaces as
		' ArgumentNullException to the caller rather than as an error dialog.
		If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))

		' The page exists before Build runs, so it can still be returned if Build throws part way
		' through.
		Dim centerPage As New ZenleNorCertificationCenterPage()
		' Any exception from Build is caught and shown to the user instead of propagating, so
		' AttachCenter only throws for a null window.
		Try
			centerPage.Build(window)
		Catch ex As Exception
			ShowAttachCenterError(window, ex)
		End Try
		' The page is returned even when Build failed; the caller owns it as an IDisposable and
		' must dispose it in both cases.
		Return centerPage
	End Function

	''' <summary>
	''' Attaches the read-only ZenleNor Certification Center to an application window owned by a layout page builder.
	''' </summary>
	''' <param name="window">The application window that will host the center.</param>
	''' <param name="page">The layout page builder that owns the certification navigation item.</param>
	''' <returns>A disposable page object that owns the center page lifetime.</returns>
	Public Shared Function AttachCenter(ByVal window As Application.DRAVOLIOApplicationWindow, ByVal page As Application.DRAVOLIOApplicationLayoutPageBuilder) As IDisposable
		' Both arguments are checked before any page is built, so either null fails fast with
		' ArgumentNullException naming that parameter.
		If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
		If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

		Dim centerPage As New ZenleNorCertificationCenterPage()
		Try
			' This overload passes the layout page builder into Build; failures are handled
			' exactly as in the single-window overload.
			centerPage.Build(window, page)
		Catch ex As Exception
			ShowAttachCenterError(window, ex)
		End Try
		' As above, the possibly half-built page is handed back for the caller to dispose.
		Return centerPage
	End Function

	''' <summary>
	''' Shows the attach failure on the host window's dialog service and never throws itself, so a
	''' failing dialog cannot replace or hide the original exception.
	''' </summary>
	Private Shared Sub ShowAttachCenterError(ByVal window As Application.DRAVOLIOApplicationWindow, ByVal ex As Exception)
		Try
			' Skips the dialog when the window is missing, already disposed or has no services,
			' because there is then nothing to show it on.
			If window IsNot Nothing AndAlso Not window.IsDisposed AndAlso window.Services IsNot Nothing Then
				' The exception message is passed as detail text, or an empty string when ex is
				' Nothing, beside a fixed message, title and identifier string.
				window.Services.Dialogs.Error("The ZenleNor Certification Center could not be attached.", "ZenleNor Certification Center", If(ex Is Nothing, String.Empty, ex.Message), "DRAVOLIO.Certification.AttachCenter.Error", Nothing)
			End If
		Catch
		End Try
	End Sub
End Class

''' <summary>
''' Reports the final ZenleNor architecture closure and dead-path lockdown state.
''' </summary>
Friend NotInheritable Class ZenleNorFinalArchitectureClosureManifest
	''' <summary>
	''' Each of these four lists is set once in the constructor to a new read-only collection built
	''' from a normalized copy, so later changes to the caller's sequences do not reach the
	''' manifest.
	''' </summary>
	Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
	Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)
	Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)
	Private ReadOnly _closedSystemAreas As IReadOnlyList(Of String)

	''' <summary>
	''' Stores the facts as given without checking them against status; CreateFromFacts is the path
	''' that keeps status consistent with the flags.
	''' </summary>
	Friend Sub New(ByVal status As ZenleNorFinalArchitectureClosureStatus, ByVal closureName As String, ByVal closureId As String, ByVal hasVisualSurfaceClosure As Boolean, ByVal hasThemeBoundaryClosure As Boolean, ByVal hasApplicationOwnershipClosure As Boolean, ByVal hasSizeLayoutCompositionBoundaryClosure As Boolean, ByVal hasRenderVerificationEvidenceBoundary As Boolean, ByVal hasPerformanceEvidenceBoundary As Boolean, ByVal hasVirtualizationOwnershipBoundary As Boolean, ByVal hasDemoDisplayOnlyBoundary As Boolean, ByVal hasPublicApiLockdownBoundary As Boolean, ByVal hasNoDeadPaths As Boolean, ByVal hasNoWrappersAdaptersBridges As Boolean, ByVal hasNoRuntimeInGovernance As Boolean, ByVal hasNoPublicTelemetryApi As Boolean, ByVal hasMonitoredDocumentationDebt As Boolean, ByVal requiredGateNames As IEnumerable(Of String), ByVal evidenceReportNames As IEnumerable(Of String), ByVal ownershipContracts As IEnumerable(Of String), ByVal closedSystemAreas As IEnumerable(Of String), ByVal summary As String)
		Me.Status = status
		' Name, id and summary are trimmed and Nothing becomes an empty string, so the whitespace
		' checks in HasCompleteArchitectureClosureChain see normalized text.
		Me.ClosureName = NormalizeText(closureName)
		Me.ClosureId = NormalizeText(closureId)
		Me.HasVisualSurfaceClosure = hasVisualSurfaceClosure
		Me.HasThemeBoundaryClosure = hasThemeBoundaryClosure
		Me.HasApplicationOwnershipClosure = hasApplicationOwnershipClosure
		Me.HasSizeLayoutCompositionBoundaryClosure = hasSizeLayoutCompositionBoundaryClosure
		Me.HasRenderVerificationEvidenceBoundary = hasRenderVerificationEvidenceBoundary
		Me.HasPerformanceEvidenceBoundary = hasPerformanceEvidenceBoundary
		Me.HasVirtualizationOwnershipBoundary = hasVirtualizationOwnershipBoundary
		Me.HasDemoDisplayOnlyBoundary = hasDemoDisplayOnlyBoundary
		Me.HasPublicApiLockdownBoundary = hasPublicApiLockdownBoundary
		Me.HasNoDeadPaths = hasNoDeadPaths
		Me.HasNoWrappersAdaptersBridges = hasNoWrappersAdaptersBridges
		Me.HasNoRuntimeInGovernance = hasNoRuntimeInGovernance
		Me.HasNoPublicTelemetryApi = hasNoPublicTelemetryApi
		Me.HasMonitoredDocumentationDebt = hasMonitoredDocumentationDebt
		' NormalizeList drops blank entries and repeats, so the counts tested in
		' HasCompleteArchitectureClosureChain are counts of distinct non-empty names.
		Me._requiredGateNames = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
		Me._evidenceReportNames = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
		Me._ownershipContracts = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(ownershipContracts))
		Me._closedSystemAreas = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(closedSystemAreas))
		Me.Summary = NormalizeText(summary)
	End Sub

	Friend ReadOnly Property Status As ZenleNorFinalArchitectureClosureStatus
	Friend ReadOnly Property ClosureName As String
	Friend ReadOnly Property ClosureId As String
	Friend ReadOnly Property HasVisualSurfaceClosure As Boolean
	Friend ReadOnly Property HasThemeBoundaryClosure As Boolean
	Friend ReadOnly Property HasApplicationOwnershipClosure As Boolean
	Friend ReadOnly Property HasSizeLayoutCompositionBoundaryClosure As Boolean
	Friend ReadOnly Property HasRenderVerificationEvidenceBoundary As Boolean
	Friend ReadOnly Property HasPerformanceEvidenceBoundary As Boolean
	Friend ReadOnly Property HasVirtualizationOwnershipBoundary As Boolean
	Friend ReadOnly Property HasDemoDisplayOnlyBoundary As Boolean
	Friend ReadOnly Property HasPublicApiLockdownBoundary As Boolean
	Friend ReadOnly Property HasNoDeadPaths As Boolean
	Friend ReadOnly Property HasNoWrappersAdaptersBridges As Boolean
	Friend ReadOnly Property HasNoRuntimeInGovernance As Boolean
	Friend ReadOnly Property HasNoPublicTelemetryApi As Boolean
	Friend ReadOnly Property HasMonitoredDocumentationDebt As Boolean
	Friend ReadOnly Property Summary As String
	Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
		Get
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
	Friend ReadOnly Property ClosedSystemAreas As IReadOnlyList(Of String)
		Get
			Return _closedSystemAreas
		End Get
	End Property
	''' <summary>
	''' True only when name and id are non-blank, the lists reach their minimum distinct counts and
	''' all thirteen closure flags are True; HasMonitoredDocumentationDebt is not part of this
	''' check.
	''' </summary>
	Friend ReadOnly Property HasCompleteArchitectureClosureChain As Boolean
		Get
			' Minimums are 10 gates, 10 evidence reports, 10 ownership contracts and 8 system
			' areas; with the current lists (19, 25, 41 and 15 entries) they pass, but cutting the
			' areas to 7 distinct names would make this False.
			Return Not String.IsNullOrWhiteSpace(Me.ClosureName) AndAlso Not String.IsNullOrWhiteSpace(Me.ClosureId) AndAlso Me.RequiredGateNames.Count >= 10 AndAlso Me.EvidenceReportNames.Count >= 10 AndAlso Me.OwnershipContracts.Count >= 10 AndAlso Me.ClosedSystemAreas.Count >= 8 AndAlso Me.HasVisualSurfaceClosure AndAlso Me.HasThemeBoundaryClosure AndAlso Me.HasApplicationOwnershipClosure AndAlso Me.HasSizeLayoutCompositionBoundaryClosure AndAlso Me.HasRenderVerificationEvidenceBoundary AndAlso Me.HasPerformanceEvidenceBoundary AndAlso Me.HasVirtualizationOwnershipBoundary AndAlso Me.HasDemoDisplayOnlyBoundary AndAlso Me.HasPublicApiLockdownBoundary AndAlso Me.HasNoDeadPaths AndAlso Me.HasNoWrappersAdaptersBridges AndAlso Me.HasNoRuntimeInGovernance AndAlso Me.HasNoPublicTelemetryApi
		End Get
	End Property
	''' <summary>
	''' Requires both the completeness chain and a Closed or ClosedWithMonitoring status, so a
	''' manifest built directly with status Closed but a False flag is still not closed.
	''' </summary>
	Friend ReadOnly Property IsClosed As Boolean
		Get
			Return Me.HasCompleteArchitectureClosureChain AndAlso (Me.Status = ZenleNorFinalArchitectureClosureStatus.Closed OrElse Me.Status = ZenleNorFinalArchitectureClosureStatus.ClosedWithMonitoring)
		End Get
	End Property
	''' <summary>
	''' True for any of the five blocking statuses or whenever the chain is incomplete, so an
	''' incomplete chain counts as a blocker even under a Closed status.
	''' </summary>
	Friend ReadOnly Property HasClosureBlocker As Boolean
		Get
			Return Me.Status = ZenleNorFinalArchitectureClosureStatus.BlockedByVisualSurface OrElse Me.Status = ZenleNorFinalArchitectureClosureStatus.BlockedBySystemBoundaryDrift OrElse Me.Status = ZenleNorFinalArchitectureClosureStatus.BlockedByEvidenceExecutionPath OrElse Me.Status = ZenleNorFinalArchitectureClosureStatus.BlockedByPublicApiOrDemoLeak OrElse Me.Status = ZenleNorFinalArchitectureClosureStatus.IncompleteGovernance OrElse Not Me.HasCompleteArchitectureClosureChain
		End Get
	End Property

	''' <summary>
	''' Builds the manifest for the current state from fixed facts and the default closure name.
	''' </summary>
	Friend Shared Function CreateCurrent() As ZenleNorFinalArchitectureClosureManifest
		' Passes thirteen True facts and False for documentation debt, so ResolveStatus falls
		' through every check to Closed, the chain is complete, IsClosed is True and
		' HasClosureBlocker is False.
		Return CreateFromFacts("ZenleNor Final Architecture Closure & Dead-Path Lockdown", True, True, True, True, True, True, True, True, True, True, True, True, True, False)
	End Function

	''' <summary>
	''' The one factory that derives status and summary from the same facts it stores, which keeps
	''' Status, the flags and Summary in agreement.
	''' </summary>
	Friend Shared Function CreateFromFacts(ByVal closureName As String, ByVal hasVisualSurfaceClosure As Boolean, ByVal hasThemeBoundaryClosure As Boolean, ByVal hasApplicationOwnershipClosure As Boolean, ByVal hasSizeLayoutCompositionBoundaryClosure As Boolean, ByVal hasRenderVerificationEvidenceBoundary As Boolean, ByVal hasPerformanceEvidenceBoundary As Boolean, ByVal hasVirtualizationOwnershipBoundary As Boolean, ByVal hasDemoDisplayOnlyBoundary As Boolean, ByVal hasPublicApiLockdownBoundary As Boolean, ByVal hasNoDeadPaths As Boolean, ByVal hasNoWrappersAdaptersBridges As Boolean, ByVal hasNoRuntimeInGovernance As Boolean, ByVal hasNoPublicTelemetryApi As Boolean, ByVal hasMonitoredDocumentationDebt As Boolean) As ZenleNorFinalArchitectureClosureManifest
		Dim status As ZenleNorFinalArchitectureClosureStatus = ResolveStatus(hasVisualSurfaceClosure, hasThemeBoundaryClosure, hasApplicationOwnershipClosure, hasSizeLayoutCompositionBoundaryClosure, hasRenderVerificationEvidenceBoundary, hasPerformanceEvidenceBoundary, hasVirtualizationOwnershipBoundary, hasDemoDisplayOnlyBoundary, hasPublicApiLockdownBoundary, hasNoDeadPaths, hasNoWrappersAdaptersBridges, hasNoRuntimeInGovernance, hasNoPublicTelemetryApi, hasMonitoredDocumentationDebt)
		' A Nothing, empty or whitespace-only name falls back to the default closure name; any
		' other name is trimmed.
		Dim resolvedClosureName As String = If(String.IsNullOrWhiteSpace(closureName), "ZenleNor Final Architecture Closure & Dead-Path Lockdown", closureName.Trim())
		' The closure id is a fixed constant, and the four lists always come from the fixed Create
		' methods, so only the name and the flags vary between calls.
		Return New ZenleNorFinalArchitectureClosureManifest(status, resolvedClosureName, "DRAVOLIO-PLATFORM-FINAL-ARCHITECTURE-CLOSURE-DEAD-PATH-LOCKDOWN-2026-06-20", hasVisualSurfaceClosure, hasThemeBoundaryClosure, hasApplicationOwnershipClosure, hasSizeLayoutCompositionBoundaryClosure, hasRenderVerificationEvidenceBoundary, hasPerformanceEvidenceBoundary, hasVirtualizationOwnershipBoundary, hasDemoDisplayOnlyBoundary, hasPublicApiLockdownBoundary, hasNoDeadPaths, hasNoWrappersAdaptersBridges, hasNoRuntimeInGovernance, hasNoPublicTelemetryApi, hasMonitoredDocumentationDebt, CreateRequiredGates(), CreateEvidenceReports(), CreateOwnershipContracts(), CreateClosedSystemAreas(), ResolveSummary(status))
	End Function

	''' <summary>
	''' Checks run in a fixed order and the first failing group decides the status, so with several
	''' facts False the earliest group wins.
	''' </summary>
	Private Shared Function ResolveStatus(ByVal hasVisualSurfaceClosure As Boolean, ByVal hasThemeBoundaryClosure As Boolean, ByVal hasApplicationOwnershipClosure As Boolean, ByVal hasSizeLayoutCompositionBoundaryClosure As Boolean, ByVal hasRenderVerificationEvidenceBoundary As Boolean, ByVal hasPerformanceEvidenceBoundary As Boolean, ByVal hasVirtualizationOwnershipBoundary As Boolean, ByVal hasDemoDisplayOnlyBoundary As Boolean, ByVal hasPublicApiLockdownBoundary As Boolean, ByVal hasNoDeadPaths As Boolean, ByVal hasNoWrappersAdaptersBridges As Boolean, ByVal hasNoRuntimeInGovernance As Boolean, ByVal hasNoPublicTelemetryApi As Boolean, ByVal hasMonitoredDocumentationDebt As Boolean) As ZenleNorFinalArchitectureClosureStatus
		' Runtime in governance is grouped with the visual surface check; for example, visual
		' surface True but hasNoRuntimeInGovernance False still yields BlockedByVisualSurface,
		' ahead of any other group.
		If Not hasVisualSurfaceClosure OrElse Not hasNoRuntimeInGovernance Then Return ZenleNorFinalArchitectureClosureStatus.BlockedByVisualSurface
		' Dead paths are grouped with the system boundary facts; with theme and render evidence
		' both False, this line returns BlockedBySystemBoundaryDrift before the evidence check is
		' reached.
		If Not hasThemeBoundaryClosure OrElse Not hasApplicationOwnershipClosure OrElse Not hasSizeLayoutCompositionBoundaryClosure OrElse Not hasVirtualizationOwnershipBoundary OrElse Not hasNoDeadPaths Then Return ZenleNorFinalArchitectureClosureStatus.BlockedBySystemBoundaryDrift
		' Reached only when every visual surface and system boundary fact holds.
		If Not hasRenderVerificationEvidenceBoundary OrElse Not hasPerformanceEvidenceBoundary Then Return ZenleNorFinalArchitectureClosureStatus.BlockedByEvidenceExecutionPath
		' Wrappers, adapters and bridges and public telemetry are judged together with the demo
		' and public API boundaries.
		If Not hasDemoDisplayOnlyBoundary OrElse Not hasPublicApiLockdownBoundary OrElse Not hasNoWrappersAdaptersBridges OrElse Not hasNoPublicTelemetryApi Then Return ZenleNorFinalArchitectureClosureStatus.BlockedByPublicApiOrDemoLeak
		' Documentation debt only matters once every other fact holds; it moves the result from
		' Closed to ClosedWithMonitoring and never to a blocked status.
		If hasMonitoredDocumentationDebt Then Return ZenleNorFinalArchitectureClosureStatus.ClosedWithMonitoring
		Return ZenleNorFinalArchitectureClosureStatus.Closed
	End Function

	''' <summary>
	''' Maps each status to one fixed English sentence; the text is not built from the facts
	''' themselves.
	''' </summary>
	Private Shared Function ResolveSummary(ByVal status As ZenleNorFinalArchitectureClosureStatus) As String
		Select Case status
			Case ZenleNorFinalArchitectureClosureStatus.Closed
				Return "The current ZenleNor architecture is closed: Application-owned control admission, system boundaries, SizeLayout-owned surface geometry vocabulary, evidence paths, limited public surface material gateway truth, RenderVerification surface material proof coverage, read-only Diagnostics Dashboard foundation, Command / Action System foundation, Data Binding / ViewModel Binding foundation, demo isolation, and dead-path lockdown are complete."
			Case ZenleNorFinalArchitectureClosureStatus.ClosedWithMonitoring
				Return "The current ZenleNor architecture is closed, with monitored documentation debt recorded for follow-up without opening unrestricted runtime or public paths."
			Case ZenleNorFinalArchitectureClosureStatus.BlockedByVisualSurface
				Return "Final architecture closure is blocked by VisualSurface root, policy/runtime/governance, route, or scope drift."
			Case ZenleNorFinalArchitectureClosureStatus.BlockedBySystemBoundaryDrift
				Return "Final architecture closure is blocked by Theme, Application ownership, SizeLayout, Composition, Layout, layout surface role, Virtualization, or dead-path boundary drift."
			Case ZenleNorFinalArchitectureClosureStatus.BlockedByEvidenceExecutionPath
				Return "Final architecture closure is blocked by proof/evidence logic attempting to execute captures, scenarios, or runtime work."
			Case ZenleNorFinalArchitectureClosureStatus.BlockedByPublicApiOrDemoLeak
				Return "Final architecture closure is blocked by public API, public telemetry, wrapper/adapter/bridge, or demo-owned platform logic leakage."
			' Every status without its own case, IncompleteGovernance included, shares the
			' incomplete-governance sentence.
			Case Else
				Return "Final architecture closure is incomplete because one or more governance facts are missing."
		End Select
	End Function

	''' <summary>
	''' The 19 gate names here comfortably exceed the minimum of 10 that the completeness check
	''' demands after de-duplication.
	''' </summary>
	Private Shared Function CreateRequiredGates() As IReadOnlyList(Of String)
		Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
			"quality-orchestrator",
			"quality-asset-presence",
			"architecture-validation",
			"application-ownership-closure",
			"component-coverage-map",
			"render-verification-coverage",
			"render-verification-element-coverage-closure",
			"dead-path-closure",
			"size-layout-runtime-verification",
			"size-layout-element-closure",
			"render-hit-bounds-closure",
			"localization-runtime-ownership",
			"output-application-route",
			"performance-diagnostics-orchestration",
			"render-verification-readiness",
			"surface-material-proof",
			"certification-orchestration-closure",
			"commercial-gate",
			"sdk-harness"
		})
	End Function

	''' <summary>
	''' Supplies 25 distinct report file names against a minimum of 10; because NormalizeList
	''' de-duplicates, adding a repeated name does not raise the count.
	''' </summary>
	Private Shared Function CreateEvidenceReports() As IReadOnlyList(Of String)
		Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
			"DRAVOLIO_SURFACE_VISUAL_SYSTEM_SINGLE_ROOT_RUNTIME_GOVERNANCE_2026_06_20.md",
			"DRAVOLIO_SURFACE_VISUAL_SYSTEM_THEME_NEUTRALITY_2026_06_20.md",
			"DRAVOLIO_SURFACE_VISUAL_SYSTEM_RUNTIME_ROUTE_CLOSURE_2026_06_20.md",
			"DRAVOLIO_SURFACE_VISUAL_SYSTEM_RESPONSIBILITY_SPLIT_2026_06_20.md",
			"DRAVOLIO_PUBLIC_SURFACE_MATERIAL_GATEWAY_TRUTH_CLOSURE_2026_06_20.md",
			"DRAVOLIO_RENDER_VERIFICATION_SURFACE_MATERIAL_PROOF_CATCHUP_2026_06_20.md",
			"DRAVOLIO_LAYOUT_SURFACE_BOUNDARY_HARDENING_2026_06_20.md",
			"DRAVOLIO_SURFACE_VISUAL_SYSTEM_FINAL_CONSUMER_PROOF_ALIGNMENT_2026_06_20.md",
			"DRAVOLIO_APPLICATION_OWNERSHIP_CLOSURE_2026_07_01.md",
			"DRAVOLIO_SIZE_LAYOUT_ELEMENT_CLOSURE_2026_07_01.md",
			"DRAVOLIO_RENDER_HIT_BOUNDS_CLOSURE_2026_07_01.md",
			"DRAVOLIO_RENDER_VERIFICATION_ELEMENT_COVERAGE_CLOSURE_2026_07_01.md",
			"DRAVOLIO_DEAD_PATH_PARALLEL_PATH_CLOSURE_2026_07_01.md",
			"DRAVOLIO_LOCALIZATION_RUNTIME_OWNERSHIP_CLOSURE_2026_07_01.md",
			"DRAVOLIO_RENDER_VERIFICATION_FINAL_CLOSURE_EVIDENCE_GOVERNANCE_2026_06_18.md",
			"DRAVOLIO_PERFORMANCE_FINAL_CLOSURE_AUDIT_DEAD_PATH_LOCKDOWN_2026_06_18.md",
			"DRAVOLIO_VIRTUALIZATION_FINAL_CLOSURE_COMMERCIAL_SCALE_GOVERNANCE_2026_06_18.md",
			"DRAVOLIO_DATAGRID_COMMERCIAL_RUNTIME_READINESS_FINAL_CLOSURE_2026_06_19.md",
			"DRAVOLIO_FLOATRUNTIME_OVERLAY_GOVERNANCE_FINAL_CLOSURE_2026_06_19.md",
			"DRAVOLIO_PLATFORM_CERTIFICATION_CENTER_COMMERCIAL_EVIDENCE_SURFACE_2026_06_19.md",
			"DRAVOLIO_SDK_RELEASE_READINESS_PUBLIC_CONTRACT_FREEZE_2026_06_19.md",
			"DRAVOLIO_DIAGNOSTICS_DASHBOARD_FOUNDATION_2026_06_21.md",
			"DRAVOLIO_COMMAND_ACTION_SYSTEM_FOUNDATION_2026_06_21.md",
			"DRAVOLIO_DATA_BINDING_VIEWMODEL_FOUNDATION_2026_06_21.md",
			"DRAVOLIO_PLATFORM_FINAL_ARCHITECTURE_CLOSURE_DEAD_PATH_LOCKDOWN_2026_06_20.md"
		})
	End Function

	''' <summary>
	''' Supplies 41 distinct type names against a minimum of 10, including this manifest's own type
	''' name.
	''' </summary>
	Private Shared Function CreateOwnershipContracts() As IReadOnlyList(Of String)
		Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
			"DRAVOLIOSurfaceTreatmentConsumerCatalog",
			"DRAVOLIOSurfaceTreatmentResolver",
			"DRAVOLIOPublicSurfaceMaterialGatewayManifest",
			"DRAVOLIORenderVerificationSurfaceMaterialProofAudit",
			"DRAVOLIORenderVerificationSurfaceMaterialProofReport",
			"DRAVOLIOLayoutSurfaceBoundaryAudit",
			"DRAVOLIOLayoutSurfaceRole",
			"DRAVOLIOApplicationOwnershipClosureAudit",
			"DRAVOLIOApplicationOwnershipClosureReport",
			"DRAVOLIOSizeLayoutElementClosureAudit",
			"DRAVOLIOSizeLayoutElementClosureReport",
			"DRAVOLIOSizeLayoutElementClosureFinding",
			"DRAVOLIORenderHitBoundsClosureAudit",
			"DRAVOLIORenderHitBoundsClosureReport",
			"DRAVOLIORenderHitBoundsClosureFinding",
			"DRAVOLIORenderVerificationElementCoverageClosureAudit",
			"DRAVOLIORenderVerificationElementCoverageClosureReport",
			"DRAVOLIORenderVerificationElementCoverageClosureFinding",
			"DRAVOLIOLocalizationRuntimeOwnershipAudit",
			"DRAVOLIOLocalizationRuntimeOwnershipReport",
			"DRAVOLIOLocalizationRuntimeOwnershipFinding",
			"DRAVOLIODeadPathClosureAudit",
			"DRAVOLIODeadPathClosureReport",
			"DRAVOLIODeadPathClosureFinding",
			"DRAVOLIOSurfaceTreatmentConsumerProofAlignmentAudit",
			"DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual",
			"DRAVOLIOSurfaceThemeProfileResolver",
			"DRAVOLIORenderVerificationGovernanceClosureManifest",
			"DRAVOLIOPerformanceGovernanceClosureManifest",
			"DRAVOLIOVirtualizationGovernanceClosureManifest",
			"DRAVOLIODataGridCommercialRuntimeClosureManifest",
			"DRAVOLIOFloatRuntimeGovernanceClosureManifest",
			"ZenleNorCertificationManifest",
			"ZenleNorSdkReleaseReadinessManifest",
			"DRAVOLIODiagnosticsDashboardBuilder",
			"DRAVOLIODiagnosticsDashboardSnapshot",
			"DRAVOLIOCommandRegistry",
			"DRAVOLIOCommandRegistrySnapshot",
			"DRAVOLIOViewModelBinder",
			"DRAVOLIOViewModelBindingSnapshot",
			"ZenleNorFinalArchitectureClosureManifest"
		})
	End Function

	''' <summary>
	''' Supplies 15 distinct area names against a minimum of 8, the lowest threshold among the four
	''' lists.
	''' </summary>
	Private Shared Function CreateClosedSystemAreas() As IReadOnlyList(Of String)
		Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
			"VisualSurface",
			"ThemeSystem",
			"ApplicationSystem",
			"SizeLayoutSystem",
			"CompositionSystem",
			"RenderVerificationSystem",
			"PerformanceSystem",
			"VirtualizationSystem",
			"DiagnosticsDashboardSystem",
			"CommandActionSystem",
			"DataBindingSystem",
			"LocalizationSystem",
			"QualitySourceTree",
			"ProductShowcaseDemoBoundary",
			"PublicApiCommercialBoundary"
		})
	End Function

	''' <summary>
	''' Returns a new mutable list that keeps first-seen order, trims each entry, drops blank
	''' entries and removes exact repeats.
	''' </summary>
	Private Shared Function NormalizeList(ByVal values As IEnumerable(Of String)) As List(Of String)
		Dim normalized As New List(Of String)()
		' A Nothing sequence yields an empty list, so the matching count checks fail rather than
		' throwing.
		If values Is Nothing Then Return normalized

		For Each value In values
			Dim text As String = NormalizeText(value)
			' Contains uses ordinal, case-sensitive equality, so " gate " and "gate" collapse into
			' one entry while "Gate" and "gate" are kept as two.
			If text.Length > 0 AndAlso Not normalized.Contains(text) Then
				normalized.Add(text)
			End If
		Next

		Return normalized
	End Function

	''' <summary>
	''' Turns Nothing into an empty string and strips surrounding whitespace, so callers never
	''' receive Nothing from the text properties.
	''' </summary>
	Private Shared Function NormalizeText(ByVal value As String) As String
		Return If(value, String.Empty).Trim()
	End Function
End Class
End Namespace
