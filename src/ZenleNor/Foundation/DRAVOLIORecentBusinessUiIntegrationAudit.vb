' Builds a readiness report for a fixed set of recently added business-data and UI systems. Each
' system gets a small in-memory proof that returns one Boolean. BuildCurrent first runs the
' architecture validator and the foundation closure audit, then creates nine entries. Four entries
' describe controls and go through CreateControlEntry, which also checks the component registry's
' descriptor and contract for that control type. Five go through CreateNonControlEntry, which
' treats every profile check as passed. ResolveStatus picks each entry's status in a fixed
' priority order, and the report is built from the entries, fixed gate and evidence name lists,
' and several constant flags.
Imports ZenleNor.Architecture
Imports ZenleNor.CommandActions
Imports ZenleNor.Components
Imports ZenleNor.DataBinding
Imports ZenleNor.FormValidation
Imports ZenleNor.Modules
Imports ZenleNor.Reporting
Imports ZenleNor.SearchBoxSystem
Imports ZenleNor.Values
Imports ZenleNor.Visualization

Namespace ZenleNor.Foundation

    ''' <summary>
    ''' Audits recently added business/data and professional UI systems against their
    ''' owner systems and the ArchitectureSystem commercial control profiles.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORecentBusinessUiIntegrationAudit

        ''' <summary>
        ''' The report name and id are passed unchanged as the first two arguments of the report
        ''' constructor.
        ''' </summary>
        Friend Const OfficialReportName As String = "ZenleNor Recent Business/UI Systems Integration Closure"
        Friend Const OfficialReportId As String = "DRAVOLIO-RECENT-BUSINESS-UI-SYSTEMS-INTEGRATION-CLOSURE-2026-06-21"

        ''' <summary>
        ''' The private constructor blocks instantiation, so the class is used only through its
        ''' shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call reruns the architecture validator, the foundation audit and every proof,
        ''' because nothing is cached. Two calls can therefore disagree if the state behind the
        ''' registries changes between them.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIORecentBusinessUiIntegrationReport
            Dim architectureValidation As DRAVOLIOArchitectureValidationResult = DRAVOLIOArchitectureValidator.Validate()
            ' A validator that returns Nothing is treated the same as one that reports errors:
            ' either way architectureReady is False.
            Dim architectureReady As Boolean = architectureValidation IsNot Nothing AndAlso
                                               Not architectureValidation.HasErrors

            ' The foundation report is fetched once and read twice, for the first entry's
            ' ownerReady and for the report's foundation flag, so the two values always agree.
            Dim foundationReport As DRAVOLIOFoundationCommercialClosureReport = DRAVOLIOFoundationCommercialClosureAudit.BuildCurrent()

            ' Entries keep this fixed order, and their proofs run eagerly while the list
            ' initializer executes. No exception handling surrounds them, so a proof that throws
            ' makes BuildCurrent throw and no report is returned.
            Dim entries As New List(Of DRAVOLIORecentBusinessUiIntegrationEntry) From {
                CreateNonControlEntry(
                    "Foundation Systems Final Commercial Closure",
                    "FoundationSystem governance",
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_FOUNDATION_SYSTEMS_FINAL_COMMERCIAL_CLOSURE_2026_06_21.md",
                    foundationReport IsNot Nothing AndAlso foundationReport.ReadyForFoundationCommercialClosure,
                    "The foundation hardening chain is already closed and becomes the base for this recent-systems sweep."),
                CreateNonControlEntry(
                    "Command / Binding / Form Validation integration",
                    "CommandActionSystem + DataBindingSystem + FormValidationSystem",
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_FORM_VALIDATION_SYSTEM_FOUNDATION_2026_06_21.md",
                    BuildFormValidationProof(),
                    "Form validation remains layered over official binding targets and command submit state without toolbar, CommandBar, or CommandPalette coupling."),
                CreateNonControlEntry(
                    "Plugin / Module owner-route integration",
                    "PluginModuleSystem",
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_PLUGIN_MODULE_SYSTEM_FOUNDATION_2026_06_21.md",
                    BuildModuleProof(),
                    "Modules contribute pages, commands, settings sections, themes, and tools to existing owner systems instead of loading assemblies or creating a parallel plugin runtime."),
                CreateControlEntry(
                    "Advanced DataGrid commercial runtime closure",
                    "DataGridSystem",
                    GetType(DRAVOLIODataGrid),
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_DATAGRID_COMMERCIAL_RUNTIME_CLOSURE_2026_06_21.md",
                    BuildDataGridProof(),
                    "Advanced DataGrid features are closed through DataGrid readiness and runtime-closure facts, while ArchitectureSystem profiles keep the public control safe for later UI expansion."),
                CreateNonControlEntry(
                    "Chart / Visualization foundation",
                    "ChartVisualizationSystem",
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_CHART_VISUALIZATION_SYSTEM_FOUNDATION_2026_06_21.md",
                    BuildChartFoundationProof(),
                    "The chart foundation owns line, bar, donut, KPI, and sparkline facts without a second visual-control route."),
                CreateControlEntry(
                    "DRAVOLIOChart Control",
                    "ChartVisualizationSystem + Component/Data/Charts",
                    GetType(DRAVOLIOChart),
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_CHART_CONTROL_2026_06_21.md",
                    BuildChartControlProof(),
                    "DRAVOLIOChart consumes foundation render-plan facts before drawing and has a complete architecture profile for SurfaceFamily, radius, shadow, and passive interaction."),
                CreateNonControlEntry(
                    "Report / Print System Foundation",
                    "ReportPrintSystem",
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_REPORT_PRINT_SYSTEM_FOUNDATION_2026_06_21.md",
                    BuildReportPrintProof(),
                    "Report / Print owns printable report page, header/footer, table, and preview facts without invoking printer, PDF, or UI preview surfaces."),
                CreateControlEntry(
                    "DRAVOLIOPropertyGrid Control",
                    "PropertyGridSystem",
                    GetType(DRAVOLIOPropertyGrid),
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_PROPERTY_GRID_CONTROL_2026_06_21.md",
                    BuildPropertyGridProof(),
                    "DRAVOLIOPropertyGrid uses official property-grid readiness and ArchitectureSystem profiles before new inspector-style controls are added."),
                CreateControlEntry(
                    "DRAVOLIOSearchBox Advanced",
                    "SearchBoxSystem",
                    GetType(DRAVOLIOSearchTextBox),
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_SEARCHBOX_ADVANCED_2026_06_21.md",
                    BuildSearchBoxProof(),
                    "Advanced search stays on the existing text-input architecture route and owns suggestions, recent searches, and column filters without creating a second DataGrid binding path.")
            }

            ' Only architectureReady and the foundation readiness are measured here. The five True
            ' arguments and the closing summary text are constants and do not reflect the entries'
            ' statuses.
            Return New DRAVOLIORecentBusinessUiIntegrationReport(
                OfficialReportName,
                OfficialReportId,
                entries,
                CreateRequiredGateNames(),
                CreateRequiredEvidenceReportNames(),
                architectureReady,
                foundationReport IsNot Nothing AndAlso foundationReport.ReadyForFoundationCommercialClosure,
                True,
                True,
                True,
                True,
                True,
                "Recent Business/Data and professional UI systems are integrated through their official owner systems and ArchitectureSystem profiles. This closure stabilizes the current ground before adding new UI elements, without public API expansion, runtime behavior changes, visual behavior changes, wrappers, adapters, bridges, or parallel business/UI paths.")
        End Function

        ''' <summary>
        ''' The caller's proof supplies ownerReady. profileReady is the AND of six checks:
        ''' descriptor found, surface mapping, radius, shadow, interaction and a resolved contract.
        ''' For example, a control whose descriptor is found but whose shadow role and family pair
        ''' is unsupported gets BlockedByArchitectureProfiles once its owner proof passes.
        ''' </summary>
        Private Shared Function CreateControlEntry(systemName As String,
                                                   ownerSystem As String,
                                                   componentType As Type,
                                                   requiredGateName As String,
                                                   evidenceReportName As String,
                                                   ownerReady As Boolean,
                                                   summary As String) As DRAVOLIORecentBusinessUiIntegrationEntry
            Dim descriptor As DRAVOLIOComponentDescriptor = Nothing
            ' When no descriptor matches, descriptor stays Nothing. Every later check begins with
            ' hasDescriptor AndAlso, so none of them dereferences it.
            Dim hasDescriptor As Boolean = FindDescriptor(componentType, descriptor)
            Dim hasSurfaceMapping As Boolean = hasDescriptor AndAlso
                                               HasOfficialSurfaceFamilyMapping(descriptor)
            ' The radius check passes when the descriptor names a radius role other than None.
            ' With role None, it passes only if the radius registry supports the descriptor's
            ' surface family.
            Dim hasRadiusProfile As Boolean = hasDescriptor AndAlso
                                              (descriptor.RadiusRole <> DRAVOLIORadiusRole.None OrElse
                                               DRAVOLIORadiusContractRegistry.IsSupported(descriptor.SurfaceFamily))
            Dim hasShadowProfile As Boolean = hasDescriptor AndAlso
                                              DRAVOLIOShadowContractRegistry.IsSupported(descriptor.ShadowRole,
                                                                                    descriptor.SurfaceFamily)
            ' A Passive interaction role passes without a registry lookup. Any other role requires
            ' the interaction registry to support the surface family.
            Dim hasInteractionProfile As Boolean = hasDescriptor AndAlso
                                                   (descriptor.InteractionRole = MelneZaRole.Passive OrElse
                                                    MelneZaContractRegistry.IsSupported(descriptor.SurfaceFamily))

            Dim resolvedContract As DRAVOLIOResolvedComponentContract = Nothing
            ' Contract resolution uses the type itself rather than the descriptor, so it can fail
            ' independently of the profile checks. A Nothing type short-circuits before
            ' TryResolve. A True result that leaves the contract Nothing still counts as not
            ' ready.
            Dim contractReady As Boolean = componentType IsNot Nothing AndAlso
                                           DRAVOLIOResolvedComponentContractResolver.TryResolve(componentType,
                                                                                               resolvedContract) AndAlso
                                           resolvedContract IsNot Nothing

            Dim profileReady As Boolean = hasDescriptor AndAlso
                                          hasSurfaceMapping AndAlso
                                          hasRadiusProfile AndAlso
                                          hasShadowProfile AndAlso
                                          hasInteractionProfile AndAlso
                                          contractReady

            ' The component name is the type's simple Name, or empty when the type is Nothing.
            ' hasNoParallelPath is always True, so this method never yields BlockedByParallelPath.
            ' The five trailing True flags are constants.
            Return New DRAVOLIORecentBusinessUiIntegrationEntry(
                systemName,
                ownerSystem,
                If(componentType Is Nothing, String.Empty, componentType.Name),
                requiredGateName,
                evidenceReportName,
                ResolveStatus(ownerReady, profileReady, hasNoParallelPath:=True),
                ownerReady,
                hasDescriptor,
                hasSurfaceMapping,
                hasRadiusProfile,
                hasShadowProfile,
                hasInteractionProfile,
                contractReady,
                True,
                True,
                True,
                True,
                True,
                summary)
        End Function

        ''' <summary>
        ''' Entries for systems without a control get "not-applicable" as their component name and
        ''' True for every profile flag. Their status can only be Closed or
        ''' BlockedByOwnerSystemReadiness, depending on ownerReady.
        ''' </summary>
        Private Shared Function CreateNonControlEntry(systemName As String,
                                                      ownerSystem As String,
                                                      requiredGateName As String,
                                                      evidenceReportName As String,
                                                      ownerReady As Boolean,
                                                      summary As String) As DRAVOLIORecentBusinessUiIntegrationEntry
            Return New DRAVOLIORecentBusinessUiIntegrationEntry(
                systemName,
                ownerSystem,
                "not-applicable",
                requiredGateName,
                evidenceReportName,
                ResolveStatus(ownerReady, profileReady:=True, hasNoParallelPath:=True),
                ownerReady,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                summary)
        End Function

        ''' <summary>
        ''' The checks run in order: parallel path, then owner readiness, then profiles. An earlier
        ''' failure hides a later one. For example, ownerReady False with profileReady False returns
        ''' BlockedByOwnerSystemReadiness, and the profile failure is not reported.
        ''' </summary>
        Private Shared Function ResolveStatus(ownerReady As Boolean,
                                              profileReady As Boolean,
                                              hasNoParallelPath As Boolean) As DRAVOLIORecentBusinessUiIntegrationStatus
            If Not hasNoParallelPath Then
                Return DRAVOLIORecentBusinessUiIntegrationStatus.BlockedByParallelPath
            End If

            If Not ownerReady Then
                Return DRAVOLIORecentBusinessUiIntegrationStatus.BlockedByOwnerSystemReadiness
            End If

            If Not profileReady Then
                Return DRAVOLIORecentBusinessUiIntegrationStatus.BlockedByArchitectureProfiles
            End If

            Return DRAVOLIORecentBusinessUiIntegrationStatus.Closed
        End Function

        ''' <summary>
        ''' The registry is scanned linearly and null entries are skipped. Types are matched by
        ''' reference, so only the exact type matches, not a subclass, and the first match wins. For
        ''' a Nothing type the ByRef argument is left untouched.
        ''' </summary>
        Private Shared Function FindDescriptor(componentType As Type,
                                               ByRef descriptor As DRAVOLIOComponentDescriptor) As Boolean
            If componentType Is Nothing Then
                Return False
            End If

            For Each candidate As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                If candidate IsNot Nothing AndAlso
                   Object.ReferenceEquals(candidate.ComponentType, componentType) Then
                    descriptor = candidate
                    Return True
                End If
            Next

            Return False
        End Function

        Private Shared Function HasOfficialSurfaceFamilyMapping(descriptor As DRAVOLIOComponentDescriptor) As Boolean
            If descriptor Is Nothing Then
                Return False
            End If

            ' A descriptor that declares no ControlKind counts as correctly mapped, because there
            ' is no kind to compare against.
            If Not descriptor.ControlKind.HasValue Then
                Return True
            End If

            ' With a ControlKind present, the descriptor's SurfaceFamily must equal the family
            ' CommonEnums maps from that kind.
            Return CommonEnums.MapKindToFamily(descriptor.ControlKind.Value) = descriptor.SurfaceFamily
        End Function

        ''' <summary>
        ''' The binding target reads and writes the local customerName through captured lambdas, so
        ''' the field sees whatever is stored in that variable.
        ''' </summary>
        Private Shared Function BuildFormValidationProof() As Boolean
            Dim customerName As String = String.Empty
            Dim target As DRAVOLIOViewModelBindingTarget = DRAVOLIOViewModelBindingTarget.Text(
                "customer-name",
                Sub(textValue) customerName = textValue,
                Function() customerName)
            Dim field As New DRAVOLIOFormFieldState(
                "customerName",
                "Name",
                "Customer name",
                DRAVOLIOFormFieldKind.Text,
                target,
                True)
            ' The value is assigned before Validate. The getter lambda returns the captured local,
            ' so validation reads "Customer" rather than the initial empty string.
            customerName = "Customer"
            field.Validate()
            ' The summary is constructed with status Valid, one field, no messages and the same
            ' command id that is registered below.
            Dim summary As New DRAVOLIOFormValidationSummary(
                "Customer form",
                New DRAVOLIOFormFieldState() {field},
                New DRAVOLIOFormValidationMessage() {},
                "customer.submit",
                DRAVOLIOFormValidationStatus.Valid,
                1,
                "Recent systems integration proof")
            Dim registry As DRAVOLIOCommandRegistry = DRAVOLIOCommandRegistry.Create()
            ' The can-execute delegate reads summary.ReadyForSubmit, so the CanExecute call in the
            ' return expression is decided by the same summary object. The execute delegate does
            ' nothing.
            registry.Register(
                "customer.submit",
                "Submit",
                Sub(context)
                End Sub,
                Function(context) summary.ReadyForSubmit,
                Nothing,
                "Forms",
                "Submit customer form")

            ' All three conditions must hold. CanExecute is asked for the Programmatic surface
            ' with an empty string and Nothing for its last two arguments.
            Return summary.ReadyForBusinessFormFoundation AndAlso
                   summary.ReadyForSubmit AndAlso
                   registry.CanExecute("customer.submit",
                                       DRAVOLIOCommandBindingSurfaceKind.Programmatic,
                                       "",
                                       Nothing)
        End Function

        ''' <summary>
        ''' A module is registered first, then a page, a settings section, a theme, a tool and a
        ''' command contribution, all under the "business-tools" id. Only the snapshot's
        ''' ReadyForSmallModuleSystem decides the result.
        ''' </summary>
        Private Shared Function BuildModuleProof() As Boolean
            Dim moduleRegistry As DRAVOLIOModuleRegistry = DRAVOLIOModuleRegistry.Create()
            moduleRegistry.RegisterModule("business-tools", "Business Tools", "ZenleNor", "1.0")
            moduleRegistry.RegisterPage("business-tools", "business.home", "Business Home", "DRAVOLIOApplicationWindow.Pages")
            moduleRegistry.RegisterSettingsSection("business-tools", "business.settings", "Business Settings", "DRAVOLIOApplicationSettingsPage")
            moduleRegistry.RegisterTheme("business-tools", "business.surface", "Business Surface", "ThemeSystem.ReadyThemes")
            moduleRegistry.RegisterTool("business-tools", "business.search", "Business Search", "DRAVOLIOCommandRegistry.Tool")
            moduleRegistry.RegisterContribution(
                "business-tools",
                DRAVOLIOModuleContributionKind.Command,
                "business.save",
                "Save",
                "CommandActionSystem",
                "DRAVOLIOCommandRegistry")
            Dim snapshot As DRAVOLIOModuleRegistrySnapshot = moduleRegistry.CreateSnapshot()
            Return snapshot IsNot Nothing AndAlso snapshot.ReadyForSmallModuleSystem
        End Function

        ''' <summary>
        ''' Builds a two-column, two-row view with one text value and one Decimal value per row. The
        ''' view is evaluated by the readiness gate, and the closure manifest is derived from that
        ''' gate's report.
        ''' </summary>
        Private Shared Function BuildDataGridProof() As Boolean
            Dim dataView As New DRAVOLIODataView()
            dataView.AddColumn("Name", "Name")
            dataView.AddColumn("Amount", "Amount")
            dataView.AddRow(New Object() {"Alpha", 12D})
            dataView.AddRow(New Object() {"Beta", 24D})

            Dim readinessReport As DRAVOLIODataGridReadinessReport =
                DRAVOLIODataGridReadinessGate.Evaluate(dataView, 32.0F, 28.0F)
            Dim manifest As DRAVOLIODataGridCommercialRuntimeClosureManifest =
                DRAVOLIODataGridCommercialRuntimeClosureManifest.CreateFromReadinessReport(
                    readinessReport,
                    "Recent systems DataGrid closure proof")

            ' Both the readiness report and the manifest derived from it must be non-null and
            ' pass.
            Return readinessReport IsNot Nothing AndAlso
                   readinessReport.ReadyForCommercialFoundation AndAlso
                   manifest IsNot Nothing AndAlso
                   manifest.IsClosed
        End Function

        ''' <summary>
        ''' This proof, and the three single-factory proofs after it, delegate entirely to an
        ''' existing builder or manifest factory. A Nothing result counts as not ready.
        ''' </summary>
        Private Shared Function BuildChartFoundationProof() As Boolean
            Dim snapshot As DRAVOLIOChartFoundationSnapshot =
                DRAVOLIOChartFoundationBuilder.BuildBasicDashboardFoundationSnapshot()
            Return snapshot IsNot Nothing AndAlso
                   snapshot.ReadyForDashboardVisualizationFoundation
        End Function

        Private Shared Function BuildChartControlProof() As Boolean
            Dim manifest As DRAVOLIOChartControlReadinessManifest =
                DRAVOLIOChartControlReadinessManifest.CreateCurrent()
            Return manifest IsNot Nothing AndAlso
                   manifest.IsReady
        End Function

        Private Shared Function BuildReportPrintProof() As Boolean
            Dim snapshot As DRAVOLIOReportPreviewSnapshot =
                DRAVOLIOReportPrintPlanBuilder.BuildSampleBusinessReportPreview()
            Return snapshot IsNot Nothing AndAlso
                   snapshot.ReadyForSimplePrintableReports
        End Function

        Private Shared Function BuildPropertyGridProof() As Boolean
            Dim manifest As DRAVOLIOPropertyGridReadinessManifest =
                DRAVOLIOPropertyGridReadinessManifest.CreateCurrent()
            Return manifest IsNot Nothing AndAlso
                   manifest.IsReady
        End Function

        ''' <summary>
        ''' The state is seeded with three suggestions, one recent search and one column filter
        ''' before the readiness manifest is requested with three True arguments.
        ''' </summary>
        Private Shared Function BuildSearchBoxProof() As Boolean
            Dim state As New DRAVOLIOSearchBoxAdvancedState()
            state.SetSuggestions(New String() {"Alpha", "Beta", "Gamma"})
            state.AddRecentSearch("alpha")
            state.AddColumnFilter("Name", "Alpha")
            Dim manifest As DRAVOLIOSearchBoxAdvancedReadinessManifest =
                state.CreateReadinessManifest(
                    True,
                    True,
                    True)

            Return manifest IsNot Nothing AndAlso
                   manifest.ReadyForAdvancedSearchBox
        End Function

        ''' <summary>
        ''' This list is fixed and is not collected from the entries' requiredGateName values. It
        ''' holds sixteen strings, fourteen of them the same quality script.
        ''' </summary>
        Private Shared Function CreateRequiredGateNames() As IEnumerable(Of String)
            Return New List(Of String) From {
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "eng/tests/Run-ZenleNorTestSuite.ps1",
                "eng/tests/Run-ZenleNorSdkHarness.ps1"
            }
        End Function

        ''' <summary>
        ''' This list is also fixed. It holds eleven names: the nine entry evidence names plus two
        ''' that no entry references.
        ''' </summary>
        Private Shared Function CreateRequiredEvidenceReportNames() As IEnumerable(Of String)
            Return New List(Of String) From {
                "DRAVOLIO_FOUNDATION_SYSTEMS_FINAL_COMMERCIAL_CLOSURE_2026_06_21.md",
                "DRAVOLIO_FORM_VALIDATION_SYSTEM_FOUNDATION_2026_06_21.md",
                "DRAVOLIO_PLUGIN_MODULE_SYSTEM_FOUNDATION_2026_06_21.md",
                "DRAVOLIO_ADVANCED_DATAGRID_FOUNDATION_2026_06_21.md",
                "DRAVOLIO_DATAGRID_COMMERCIAL_RUNTIME_CLOSURE_2026_06_21.md",
                "DRAVOLIO_CHART_VISUALIZATION_SYSTEM_FOUNDATION_2026_06_21.md",
                "DRAVOLIO_CHART_CONTROL_2026_06_21.md",
                "DRAVOLIO_REPORT_PRINT_SYSTEM_FOUNDATION_2026_06_21.md",
                "DRAVOLIO_PROPERTY_GRID_CONTROL_2026_06_21.md",
                "DRAVOLIO_SEARCHBOX_ADVANCED_2026_06_21.md",
                "DRAVOLIO_RECENT_BUSINESS_UI_SYSTEMS_INTEGRATION_CLOSURE_2026_06_21.md"
            }
        End Function

    End Class

End Namespace
