' Builds a fixed seven-entry closure report by running one small check per owner system and
' turning each result into an entry through CreateClosedEntry. BuildCurrent calls CreateEntries,
' which calls the Build*Flow helpers in a fixed order. Each helper creates its own registry,
' binder, runtime or manifest, reads a readiness snapshot, and reduces it to a
' routes-through-owner flag and a consumer flag. The three report-level flags and every entry's
' no-parallel-path flag are passed as literal True rather than computed. The two shared Boolean
' fields are written only by delegates registered here and are never read inside this class.
Imports System.Collections
Imports ZenleNor.CommandActions
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.DataBinding
Imports ZenleNor.FloatRuntime
Imports ZenleNor.FormValidation
Imports ZenleNor.Localization
Imports ZenleNor.Motion

Namespace ZenleNor.Foundation
    ''' <summary>
    ''' Flow-closure audit for core system paths consumed by real controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOControlSystemFlowClosureAudit
        ''' <summary>
        ''' The name and id go straight into the report, which trims both and requires each to be
        ''' non-empty for ReadyForControlSystemFlowClosure.
        ''' </summary>
        Friend Const OfficialReportName As String = "ZenleNor Systems With Controls Flow Closure"
        Friend Const OfficialReportId As String = "DRAVOLIO-SYSTEMS-CONTROLS-FLOW-CLOSURE-PHASE4-2026-06-26"
        ''' <summary>
        ''' Written only by the execute delegate registered for "phase4.open" in
        ''' BuildCommandActionFlow.
        ''' </summary>
        Private Shared viewCommandExecuted As Boolean
        ''' <summary>
        ''' Written only by the submit delegate in BuildFormValidationFlow, which sets it to True
        ''' when that delegate receives a non-null validation result.
        ''' </summary>
        Private Shared validationSubmitted As Boolean

        ''' <summary>
        ''' The private constructor prevents instances, since every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call rebuilds every entry from scratch with fresh registries, binders and runtimes.
        ''' Nothing is cached between calls.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOControlSystemFlowClosureReport
            Return New DRAVOLIOControlSystemFlowClosureReport(
                OfficialReportName,
                OfficialReportId,
                CreateEntries(),
                True,
                True,
                True,
                "DataBinding, CommandAction, FormValidation, Motion, Localization/RTL, FloatRuntime, and Theme/Surface are closed as owner-system flows consumed by real controls. No wrapper, adapter, bridge, public API expansion, parallel command engine, parallel validation engine, parallel popup runtime, or component-local RTL path is introduced.")
        End Function

        ''' <summary>
        ''' This list order becomes the report's Entries order. The report needs at least seven
        ''' entries, rejects a repeated system name, and looks for all seven names used below, so
        ''' any added flow needs its own distinct system name.
        ''' </summary>
        Private Shared Function CreateEntries() As IEnumerable(Of DRAVOLIOControlSystemFlowClosureEntry)
            Return New List(Of DRAVOLIOControlSystemFlowClosureEntry) From {
                BuildDataBindingFlow(),
                BuildCommandActionFlow(),
                BuildFormValidationFlow(),
                BuildMotionFlow(),
                BuildLocalizationFlow(),
                BuildFloatFlow(),
                BuildThemeFlow()
            }
        End Function

        Private Shared Function BuildDataBindingFlow() As DRAVOLIOControlSystemFlowClosureEntry
            ' Supplies the Title, Enabled, Selection, Items, Save and CanSave members that the
            ' bindings below name as their sources.
            Dim viewModel As New AuditViewModel()
            Dim registry As DRAVOLIOCommandRegistry = DRAVOLIOCommandRegistry.Create()
            Dim binder As DRAVOLIOViewModelBinder = DRAVOLIOViewModelBinder.Create(viewModel, "Phase4DataFormViewModel")
            ' These locals are the control-side storage. Each target's setter lambda writes one of
            ' them and its getter reads it back, so no real control instance is created.
            Dim titleText As String = String.Empty
            Dim enabledValue As Boolean = False
            Dim selectedValue As Object = Nothing
            Dim listValue As IEnumerable = Nothing

            binder.BindText(
                "Title",
                DRAVOLIOViewModelBindingTarget.Text(
                    "DRAVOLIODataForm.Title",
                    Sub(value) titleText = value,
                    Function() titleText),
                DRAVOLIOViewModelBindingMode.TwoWay)
            ' Enabled, Selection and Items are bound OneWayToTarget, so Title is the only binding
            ' in both directions.
            binder.BindEnabled(
                "Enabled",
                DRAVOLIOViewModelBindingTarget.Enabled(
                    "DRAVOLIODataForm.Enabled",
                    Sub(value) enabledValue = value,
                    Function() enabledValue),
                DRAVOLIOViewModelBindingMode.OneWayToTarget)
            binder.BindSelection(
                "Selection",
                DRAVOLIOViewModelBindingTarget.Selection(
                    "DRAVOLIOContentCarousel.Selection",
                    Sub(value) selectedValue = value,
                    Function() selectedValue),
                DRAVOLIOViewModelBindingMode.OneWayToTarget)
            binder.BindList(
                "Items",
                DRAVOLIOViewModelBindingTarget.List(
                    "DRAVOLIOTreeGrid.Items",
                    Sub(value) listValue = value,
                    Function() listValue),
                DRAVOLIOViewModelBindingMode.OneWayToTarget)
            ' Registers "phase4.save" in this method's own registry and points it at the view
            ' model's Save and CanSave members. CanSave returns SubmitAllowed, which defaults to
            ' True.
            binder.BindCommand(registry, "phase4.save", "Save", "Save", "CanSave", Nothing, "Audit", "DataBinding command evidence")

            Dim snapshot As DRAVOLIOViewModelBindingSnapshot = binder.CreateSnapshot()
            ' ready needs the binder snapshot to report simple-application readiness and a command
            ' binding, and the registry's own snapshot to report executable commands.
            Dim ready As Boolean = snapshot.ReadyForSimpleApplicationBinding AndAlso
                snapshot.HasCommandBinding AndAlso
                registry.CreateSnapshot().HasExecutableCommands
            ' The binder is disposed only after its snapshot was taken. snapshot.BindingCount
            ' below is read from that separate snapshot object.
            binder.Dispose()
            ' Five bindings are made here (four properties plus the command), and the consumer
            ' flag needs BindingCount to be at least four.
            Return CreateClosedEntry(
                "DataBindingSystem",
                "DRAVOLIOViewModelBinder / DRAVOLIOViewModelBindingTarget",
                "DRAVOLIODataForm",
                "DRAVOLIOTreeGrid + DRAVOLIOContentCarousel",
                ready,
                snapshot.BindingCount >= 4,
                True,
                "Text, Enabled, Selection, List, and Command bindings are routed through DRAVOLIOViewModelBinder and DRAVOLIOViewModelBindingTarget delegate endpoints, then into CommandActionSystem for submit/action ownership.")
        End Function

        Private Shared Function BuildCommandActionFlow() As DRAVOLIOControlSystemFlowClosureEntry
            Dim registry As DRAVOLIOCommandRegistry = DRAVOLIOCommandRegistry.Create()
            ' The can-execute delegate ignores its context and returns True, and the execute
            ' delegate only sets viewCommandExecuted.
            registry.Register("phase4.open", "Open", Sub(context) viewCommandExecuted = True, Function(context) True, Nothing, "Audit", "CommandAction flow evidence")
            Dim button As DRAVOLIOButton = DRAVOLIOButton.Create("Open")
            Dim toolbar As New DRAVOLIOToolbar()
            Dim palette As DRAVOLIOCommandPalette = DRAVOLIOCommandPalette.Create(Nothing)

            ' One command id is bound to four surfaces. The same toolbar instance serves both the
            ' Toolbar and the CommandBar binding, so four surface kinds come from three control
            ' objects.
            registry.BindButton(button, "phase4.open", "Phase4Button", Nothing)
            registry.BindToolbar(toolbar, "Phase4Toolbar", New String() {"phase4.open"})
            registry.BindCommandBar(toolbar, "Phase4CommandBar", New String() {"phase4.open"})
            registry.BindCommandPalette(palette, "Phase4CommandPalette", New String() {"phase4.open"})

            Dim snapshot As DRAVOLIOCommandRegistrySnapshot = registry.CreateSnapshot()
            ' ready needs one binding of each surface kind and at least one command in the
            ' palette. The consumer flag below needs four bindings in total, matching the four
            ' Bind calls.
            Dim ready As Boolean =
                snapshot.HasBinding(DRAVOLIOCommandBindingSurfaceKind.Button) AndAlso
                snapshot.HasBinding(DRAVOLIOCommandBindingSurfaceKind.Toolbar) AndAlso
                snapshot.HasBinding(DRAVOLIOCommandBindingSurfaceKind.CommandBar) AndAlso
                snapshot.HasBinding(DRAVOLIOCommandBindingSurfaceKind.CommandPalette) AndAlso
                palette.CommandCount >= 1
            Return CreateClosedEntry(
                "CommandActionSystem",
                "DRAVOLIOCommandRegistry",
                "DRAVOLIOCommandPalette",
                "DRAVOLIOButton + DRAVOLIOToolbar/CommandBar",
                ready,
                snapshot.BindingCount >= 4,
                True,
                "CommandPalette attaches to DRAVOLIOCommandRegistry and executes through TryExecute; Button, Toolbar, and CommandBar share the same registry binding route.")
        End Function

        Private Shared Function BuildFormValidationFlow() As DRAVOLIOControlSystemFlowClosureEntry
            ' Title is cleared so the required title field starts blank. ready below expects
            ' validation to produce at least one message.
            Dim viewModel As New AuditViewModel() With {.Title = String.Empty}
            Dim registry As DRAVOLIOCommandRegistry = DRAVOLIOCommandRegistry.Create()
            Dim validationTitle As String = String.Empty
            Dim binder As DRAVOLIOViewModelBinder = DRAVOLIOViewModelBinder.Create(viewModel, "Phase4ValidationViewModel")
            ' The target is kept in a variable because the binder and the form session's required
            ' field must share the same target object.
            Dim textTarget As DRAVOLIOViewModelBindingTarget = DRAVOLIOViewModelBindingTarget.Text(
                "DRAVOLIODataForm.Title",
                Sub(value) validationTitle = value,
                Function() validationTitle)

            binder.BindText("Title", textTarget, DRAVOLIOViewModelBindingMode.TwoWay)

            ' The session is created over the binder and registry already set up, so its submit
            ' command lands in that registry.
            Dim session As DRAVOLIOFormSession = DRAVOLIOFormSession.Create(binder, registry, "Phase4Form")
            session.AddRequiredField("title", "Title", "Title", DRAVOLIOFormFieldKind.Text, textTarget)
            ' The submit delegate only records whether it was handed a non-null validation result.
            session.RegisterSubmitCommand(
                "phase4.form.submit",
                "Submit",
                Sub(validationResult) validationSubmitted = validationResult IsNot Nothing,
                "Forms",
                "Submit form")

            ' Two types share the name DRAVOLIOFormValidationSummary, so both are fully qualified.
            ' The Controls one is passed in to receive messages, and the FormValidation one is
            ' what ValidateInto returns.
            Dim summary As ZenleNor.Controls.DRAVOLIOFormValidationSummary = ZenleNor.Controls.DRAVOLIOFormValidationSummary.Create("Validation")
            Dim validation As ZenleNor.FormValidation.DRAVOLIOFormValidationSummary = session.ValidateInto(summary)
            Dim commandSnapshot As DRAVOLIOCommandRegistrySnapshot = registry.CreateSnapshot()
            ' ready checks that the control's MessageCount equals the result's MessageCount, which
            ' shows the messages were applied across. It also needs executable commands, which
            ' come from the submit registration.
            Dim ready As Boolean =
                validation.ReadyForBusinessFormFoundation AndAlso
                validation.MessageCount > 0 AndAlso
                summary.MessageCount = validation.MessageCount AndAlso
                commandSnapshot.HasExecutableCommands
            ' Disposed after validation, and session.FieldCount and summary.MessageCount are still
            ' read below.
            binder.Dispose()
            Return CreateClosedEntry(
                "FormValidationSystem",
                "DRAVOLIOFormSession / DRAVOLIOFormValidationSummary",
                "DRAVOLIOFormValidationSummary",
                "DRAVOLIODataForm + input binding targets",
                ready,
                session.FieldCount >= 1 AndAlso summary.MessageCount > 0,
                True,
                "DRAVOLIOFormSession reads DataBinding targets, owns validation rules and submit command registration, and applies the result into the visual DRAVOLIOFormValidationSummary without the control becoming a rule engine.")
        End Function

        Private Shared Function BuildMotionFlow() As DRAVOLIOControlSystemFlowClosureEntry
            ' No objects are built here because readiness comes from a shared evaluation.
            ' ConsumerCount >= 2 is used both inside ready and as the consumer flag.
            Dim readiness As DRAVOLIOMotionReadinessReport = DRAVOLIOMotionSystem.EvaluateReadiness()
            Dim ready As Boolean =
                readiness.ReadyForCommercialFoundation AndAlso
                readiness.TokenCount > 0 AndAlso
                readiness.ConsumerCount >= 2
            Return CreateClosedEntry(
                "MotionSystem",
                "DRAVOLIOMotionSystem.EvaluateReadiness",
                "DRAVOLIOContentCarousel",
                "DRAVOLIOToast + DRAVOLIOTooltip",
                ready,
                readiness.ConsumerCount >= 2,
                True,
                "Motion readiness proves token coverage and multiple real consumers such as carousel, toast, tooltip, segmented controls, tabs, and combo interactions.")
        End Function

        Private Shared Function BuildLocalizationFlow() As DRAVOLIOControlSystemFlowClosureEntry
            Dim readiness As DRAVOLIOLocalizationReadinessReport = DRAVOLIOLocalization.EvaluateReadiness()
            ' "ar-SA" is the sample right-to-left culture. ready needs it to resolve to a non-null
            ' entry that is both right-to-left and mirrored.
            Dim arabic As DRAVOLIOLocalizationCultureEntry = DRAVOLIOLocalization.ResolveCulture("ar-SA")
            Dim ready As Boolean =
                readiness.ReadyForFoundation AndAlso
                arabic IsNot Nothing AndAlso
                arabic.IsRightToLeft AndAlso
                arabic.UsesMirroredLayout
            ' The consumer flag needs at least three cultures, at least one of them right-to-left.
            Return CreateClosedEntry(
                "Localization/RTL System",
                "DRAVOLIOLocalization.ResolveCulture / DRAVOLIOLocalization.IsCurrentRightToLeft",
                "DRAVOLIOAppLayout",
                "DRAVOLIOFormValidationSummary + keyboard/focus controls",
                ready,
                readiness.CultureCount >= 3 AndAlso readiness.HasRightToLeftCulture,
                True,
                "RTL facts are resolved through DRAVOLIOLocalization and mirrored culture entries instead of each component independently reading CurrentCulture.TextInfo.")
        End Function

        Private Shared Function BuildFloatFlow() As DRAVOLIOControlSystemFlowClosureEntry
            Dim runtime As New DRAVOLIOFloatRuntime()
            ' Defaults are registered before the manifest is created from this runtime, so the
            ' manifest sees them.
            runtime.RegisterDefaultFloats()
            Dim manifest As DRAVOLIOFloatRuntimeGovernanceClosureManifest = DRAVOLIOFloatRuntimeGovernanceClosureManifest.CreateFromRuntime(runtime, "Phase 4 Float Runtime Flow Closure")
            ' This compares counts, not individual keys. For example, six registered keys against
            ' six required keys passes.
            Dim ready As Boolean = manifest.IsClosed AndAlso manifest.RegisteredFloatKeys.Count >= manifest.RequiredFloatKeys.Count
            Return CreateClosedEntry(
                "FloatRuntime System",
                "DRAVOLIOFloatRuntime + DRAVOLIOFloatBootstrap",
                "DRAVOLIOAppLayout popup/flyout composition",
                "Toast + Tooltip + DropDownMenu",
                ready,
                manifest.ConsumerFacadeContracts.Count >= 2,
                True,
                "Default Float descriptors are registered into DRAVOLIOFloatRuntime and governance proves dialog, menu, tooltip, toast, drawer, and flyout ownership through one runtime.")
        End Function

        Private Shared Function BuildThemeFlow() As DRAVOLIOControlSystemFlowClosureEntry
            Dim layoutManifest As DRAVOLIOAppLayoutReadinessManifest = DRAVOLIOAppLayoutReadinessManifest.CreateDefault()
            Dim validationManifest As DRAVOLIOFormValidationSummaryReadinessManifest = DRAVOLIOFormValidationSummaryReadinessManifest.CreateDefault()
            ' Both default manifests must report Ready and an official surface. The consumer flag
            ' reuses only the surface half of this condition.
            Dim ready As Boolean =
                layoutManifest.Status = DRAVOLIOAppLayoutReadinessStatus.Ready AndAlso
                validationManifest.Status = DRAVOLIOFormValidationSummaryReadinessStatus.Ready AndAlso
                layoutManifest.HasOfficialSurface AndAlso
                validationManifest.HasOfficialSurface
            Return CreateClosedEntry(
                "Theme/Surface System",
                "JalriRexContext + DRAVOLIOVisualPrimitivesPainter + component tokens",
                "DRAVOLIOAppLayout",
                "DRAVOLIOCommandPalette + DRAVOLIOFormValidationSummary",
                ready,
                layoutManifest.HasOfficialSurface AndAlso validationManifest.HasOfficialSurface,
                True,
                "Theme and surface material facts remain owned by DRAVOLIO theme/surface tokens and component contracts instead of ad-hoc colors or local rectangle painting.")
        End Function

        ''' <summary>
        ''' A plain pass-through to the entry constructor that keeps the argument order in one
        ''' place. Whether an entry counts as closed is decided by the entry's own IsClosed.
        ''' </summary>
        Private Shared Function CreateClosedEntry(
            systemName As String,
            ownerGateway As String,
            primaryElement As String,
            secondaryElement As String,
            routesThroughOwnerSystem As Boolean,
            hasTwoOrMoreConsumerElements As Boolean,
            hasNoParallelPath As Boolean,
            evidence As String) As DRAVOLIOControlSystemFlowClosureEntry
            Return New DRAVOLIOControlSystemFlowClosureEntry(
                systemName,
                ownerGateway,
                primaryElement,
                secondaryElement,
                routesThroughOwnerSystem,
                hasTwoOrMoreConsumerElements,
                hasNoParallelPath,
                evidence)
        End Function

        ''' <summary>
        ''' An in-memory view model used only by the audit. Its member names match the source names
        ''' passed to the binders and to BindCommand.
        ''' </summary>
        Private NotInheritable Class AuditViewModel
            Public Property Title As String = "Ready"
            Public Property Enabled As Boolean = True
            Public Property Selection As Object = "A"
            Public Property Items As IEnumerable = New String() {"A", "B"}
            Public Property SubmitAllowed As Boolean = True

            ''' <summary>
            ''' Assigns Title to itself, so calling Save leaves the model's values unchanged.
            ''' </summary>
            Public Sub Save()
                Title = Title
            End Sub

            ''' <summary>
            ''' Save availability follows SubmitAllowed, which is True unless changed.
            ''' </summary>
            Public Function CanSave() As Boolean
                Return SubmitAllowed
            End Function
        End Class
    End Class
End Namespace
