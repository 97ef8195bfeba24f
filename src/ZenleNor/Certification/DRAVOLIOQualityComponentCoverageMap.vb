' Classifies each registered component descriptor by the strongest coverage proof available and
' gathers the results into a read-only report. BuildCurrent indexes every scenario of every
' render-verification target once. It then sends each descriptor through ClassifyDescriptor, which
' tries four sources in turn: a planned per-descriptor scenario id, a direct type-name match, a
' family scenario chosen by name fragments, and a category- or role-based contract proof with a
' fixed evidence key. Each outcome becomes a coverage entry whose strings are trimmed, with
' Nothing turned into empty. The report keeps entries in registry order and derives its counts,
' summary text and capped detail lists by scanning them on demand.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports ZenleNor.Architecture
Imports ZenleNor.Verification

Namespace ZenleNor.Certification

    ''' <summary>
    ''' One classified descriptor; its fields are assigned only in the constructor, so an entry does
    ''' not change after it is built.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityComponentCoverageEntry
        Private _ComponentTypeName As String
        Private _ComponentFullName As String
        Private _CategoryName As String
        Private _CoverageKind As DRAVOLIOQualityComponentCoverageKind
        Private _EvidenceKey As String
        ''' <summary>
        ''' TargetId and ScenarioId are filled only for render-scenario entries; contract-proof and
        ''' unclassified entries pass empty strings.
        ''' </summary>
        Private _TargetId As String
        Private _ScenarioId As String
        Private _Summary As String

        ''' <summary>
        ''' Every string argument goes through Normalize, so no property ever returns Nothing and
        ''' later whitespace checks only have to handle empty or blank text.
        ''' </summary>
        Friend Sub New(componentTypeName As String,
                               componentFullName As String,
                               categoryName As String,
                               coverageKind As DRAVOLIOQualityComponentCoverageKind,
                               evidenceKey As String,
                               targetId As String,
                               scenarioId As String,
                               summary As String)
            _ComponentTypeName = Normalize(componentTypeName)
            _ComponentFullName = Normalize(componentFullName)
            _CategoryName = Normalize(categoryName)
            _CoverageKind = coverageKind
            _EvidenceKey = Normalize(evidenceKey)
            _TargetId = Normalize(targetId)
            _ScenarioId = Normalize(scenarioId)
            _Summary = Normalize(summary)
        End Sub

        Friend ReadOnly Property ComponentTypeName As String
            Get
                Return _ComponentTypeName
            End Get
        End Property

        Friend ReadOnly Property ComponentFullName As String
            Get
                Return _ComponentFullName
            End Get
        End Property

        Friend ReadOnly Property CategoryName As String
            Get
                Return _CategoryName
            End Get
        End Property

        Friend ReadOnly Property CoverageKind As DRAVOLIOQualityComponentCoverageKind
            Get
                Return _CoverageKind
            End Get
        End Property

        Friend ReadOnly Property EvidenceKey As String
            Get
                Return _EvidenceKey
            End Get
        End Property

        Friend ReadOnly Property TargetId As String
            Get
                Return _TargetId
            End Get
        End Property

        Friend ReadOnly Property ScenarioId As String
            Get
                Return _ScenarioId
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                Return _Summary
            End Get
        End Property

        ''' <summary>
        ''' An entry is a blocking gap when it has no kind, no evidence key or no summary. Entries
        ''' built by ClassifyDescriptor always carry a summary, and every classified kind there
        ''' carries a non-empty key. So in a BuildCurrent report, exactly the Unclassified entries
        ''' count as gaps, including the null-descriptor placeholders.
        ''' </summary>
        Friend ReadOnly Property HasBlockingGap As Boolean
            Get
                If CoverageKind = DRAVOLIOQualityComponentCoverageKind.Unclassified Then Return True
                If String.IsNullOrWhiteSpace(EvidenceKey) Then Return True
                If String.IsNullOrWhiteSpace(Summary) Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Example contract entry: "FooLayout =&gt; SizeLayoutContractProof /
        ''' DRAVOLIOResponsiveLayoutMatrix / SizeLayoutSystem contracts / no-target / no-scenario".
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Blank ids are replaced with fixed placeholders, so contract-proof entries still
            ' print five slash-separated parts.
            Dim target = If(String.IsNullOrWhiteSpace(TargetId), "no-target", TargetId)
            Dim scenario = If(String.IsNullOrWhiteSpace(ScenarioId), "no-scenario", ScenarioId)
            Return ComponentTypeName & " => " & CoverageKind.ToString() & " / " & EvidenceKey & " / " & target & " / " & scenario
        End Function

        ''' <summary>
        ''' Maps Nothing to empty before trimming, so "  Foo " becomes "Foo" and Nothing becomes an
        ''' empty string.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Builds the quality coverage relationship between registered components and
    ''' official render-verification scenarios.
    ''' </summary>
    ''' <remarks>
    ''' The map treats every component descriptor as a visible-surface candidate.
    ''' Direct PNG scenarios are the strongest proof. Family scenarios cover
    ''' many variant descriptors without duplicating their renders.
    ''' Non-rendered atomic contracts, size systems, surface inventory, and
    ''' interaction states are accepted only when a named proof evidence key
    ''' is resolved for the descriptor.
    ''' </remarks>
    Friend NotInheritable Class DRAVOLIOQualityComponentCoverageMap

        ''' <summary>
        ''' Only Shared members exist; the private constructor keeps callers from creating
        ''' instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a deterministic coverage map over all currently registered
        ''' component descriptors.
        ''' </summary>
        ''' <remarks>
        ''' The selection order is intentionally strict:
        ''' 1) exact per-descriptor render scenario,
        ''' 2) exact component-family render scenario,
        ''' 3) allowed non-rendered contract/material/state proof.
        ''' </remarks>
        Friend Shared Function BuildCurrent() As DRAVOLIOQualityComponentCoverageReport
            ' The index is rebuilt on each call from the catalog's targets, so the report reflects
            ' the catalog at call time and repeated calls repeat the work.
            Dim index = ScenarioIndex.Build(DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets())
            Dim entries As New List(Of DRAVOLIOQualityComponentCoverageEntry)()

            ' Entries are appended in registry order, one per descriptor, so the report's
            ' ComponentCount equals the number of items the registry yields, null ones included.
            For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                ' A null descriptor still produces an entry, marked Unclassified with an
                ' explanatory summary, so it shows up as a blocking gap instead of disappearing
                ' from the counts.
                If descriptor Is Nothing Then
                    entries.Add(New DRAVOLIOQualityComponentCoverageEntry(
                        "<null>",
                        "<null>",
                        "<null>",
                        DRAVOLIOQualityComponentCoverageKind.Unclassified,
                        String.Empty,
                        String.Empty,
                        String.Empty,
                        "Null component descriptor cannot be covered."))
                    Continue For
                End If

                entries.Add(ClassifyDescriptor(descriptor, index))
            Next

            Return New DRAVOLIOQualityComponentCoverageReport(entries)
        End Function

        ''' <summary>
        ''' Returns on the first source that yields a proof: planned scenario, then direct name
        ''' match, then family scenario, then contract proof; otherwise it returns an Unclassified
        ''' entry. A descriptor with both a direct scenario and a family match is therefore always
        ''' recorded as direct.
        ''' </summary>
        Private Shared Function ClassifyDescriptor(descriptor As DRAVOLIOComponentDescriptor,
                                            scenarioIndex As ScenarioIndex) As DRAVOLIOQualityComponentCoverageEntry
            Dim componentTypeName = descriptor.ComponentType.Name
            Dim componentFullName = descriptor.ComponentType.FullName
            Dim categoryName = descriptor.Category.ToString()

            ' The planner may return no plan. A plan whose scenario id is absent from the index
            ' also falls through to the direct-name lookup rather than failing.
            Dim descriptorPlan = DRAVOLIORenderVerificationDescriptorScenarioPlanner.CreatePlan(descriptor)
            If descriptorPlan IsNot Nothing Then
                ' Both the per-descriptor and the direct-name outcomes use DirectRenderScenario;
                ' only the evidence key prefix tells them apart.
                Dim descriptorScenarioRef = scenarioIndex.FindByScenarioId(descriptorPlan.ScenarioId)
                If descriptorScenarioRef IsNot Nothing Then
                    Return CreateEntry(
                        descriptor,
                        DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario,
                        "RenderVerification descriptor scenario: " & descriptorScenarioRef.Scenario.ComponentKey,
                        descriptorScenarioRef,
                        "Component descriptor has an official per-descriptor PNG scenario routed through the ZenleNor capture catalog.")
                End If
            End If

            Dim directRef = scenarioIndex.FindDirect(componentTypeName)
            If directRef IsNot Nothing Then
                Return CreateEntry(
                    descriptor,
                    DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario,
                    "RenderVerification direct scenario: " & directRef.Scenario.ComponentKey,
                    directRef,
                    "Component key is directly represented by the official render-verification catalog.")
            End If

            ' Reached only when neither a planned scenario nor a name-derived direct scenario was
            ' found.
            Dim familyRef = ResolveFamilyScenario(descriptor, scenarioIndex)
            If familyRef IsNot Nothing Then
                Return CreateEntry(
                    descriptor,
                    DRAVOLIOQualityComponentCoverageKind.FamilyRenderScenario,
                    "RenderVerification family scenario: " & familyRef.Scenario.ComponentKey,
                    familyRef,
                    "Component is covered through a declared family render scenario and architecture descriptor contracts.")
            End If

            ' The kind and the key are resolved separately. Every kind other than Unclassified
            ' that ResolveContractCoverageKind can return maps to a non-empty key, so with the
            ' current mapping the key test on the next line only matters if that mapping changes.
            Dim contractKind = ResolveContractCoverageKind(descriptor)
            Dim contractKey = ResolveContractEvidenceKey(descriptor, contractKind)
            If contractKind <> DRAVOLIOQualityComponentCoverageKind.Unclassified AndAlso Not String.IsNullOrWhiteSpace(contractKey) Then
                Return New DRAVOLIOQualityComponentCoverageEntry(
                    componentTypeName,
                    componentFullName,
                    categoryName,
                    contractKind,
                    contractKey,
                    String.Empty,
                    String.Empty,
                    "Component is covered by descriptor validation plus the named contract/system proof surface.")
            End If

            ' Empty evidence key plus Unclassified kind make this entry a blocking gap through
            ' HasBlockingGap.
            Return New DRAVOLIOQualityComponentCoverageEntry(
                componentTypeName,
                componentFullName,
                categoryName,
                DRAVOLIOQualityComponentCoverageKind.Unclassified,
                String.Empty,
                String.Empty,
                String.Empty,
                "No direct, family, or contract proof classification was found for this descriptor.")
        End Function

        ''' <summary>
        ''' Tests case-insensitive substrings of the type name against an ordered rule list and
        ''' returns on the first rule that matches, even when that rule's Find yields Nothing. Later
        ''' rules are not tried: a "CheckBox" type whose choice-controls scenario is missing gets
        ''' Nothing here and moves on to contract classification.
        ''' </summary>
        Private Shared Function ResolveFamilyScenario(descriptor As DRAVOLIOComponentDescriptor, scenarioIndex As ScenarioIndex) As ScenarioReference
            Dim name = descriptor.ComponentType.Name
            Dim fullName = descriptor.ComponentType.FullName
            ' A ControlKind that has no value gives an empty hint; Find then takes the first
            ' scenario with the component key.
            Dim controlName = If(descriptor.ControlKind.HasValue, descriptor.ControlKind.Value.ToString(), String.Empty)
            Dim surfaceName = descriptor.SurfaceFamily.ToString()

            ' Some rules pass a fixed hint such as "Button"; others pass the descriptor's
            ' ControlKind or SurfaceFamily name, so the chosen scenario can vary per descriptor
            ' within one family.
            If ContainsAny(name, "SplitButton", "GlyphButton") Then Return scenarioIndex.Find("DRAVOLIOButton", "Button")
            If ContainsAny(name, "CheckBox", "RadioButton", "ToggleSwitch") Then Return scenarioIndex.Find("DRAVOLIOChoiceControls", controlName)
            ' Must stay above the TextBox rule, because "DRAVOLIOPathTextBox" also contains
            ' "TextBox" and would otherwise be routed to the text-input family.
            If ContainsAny(name, "PathTextBox") Then Return scenarioIndex.Find("DRAVOLIOAdvancedInputs", controlName)
            If ContainsAny(name, "TextBox", "PasswordTextBox", "SearchTextBox", "NumericTextBox", "MultilineTextBox") Then Return scenarioIndex.Find("DRAVOLIOTextInputs", controlName)
            If ContainsAny(name, "PathTextBox", "ColorPicker", "Validation") Then Return scenarioIndex.Find("DRAVOLIOAdvancedInputs", controlName)
            If ContainsAny(name, "Segmented", "SelectorItem", "TabControl") Then Return scenarioIndex.Find("DRAVOLIOSelectors", controlName)
            If ContainsAny(name, "ProgressBar", "OperationProgress") Then Return scenarioIndex.Find("DRAVOLIOProgress", controlName)
            If ContainsAny(name, "Toolbar", "PathDisplay") Then Return scenarioIndex.Find("DRAVOLIOToolbar", controlName)
            If ContainsAny(name, "TopBar") Then Return scenarioIndex.Find("DRAVOLIOTopBar", "TopBar")
            If ContainsAny(name, "ListRow", "ListView") Then Return scenarioIndex.Find("DRAVOLIOListView", "ListView")
            If ContainsAny(name, "ListBox") Then Return scenarioIndex.Find("DRAVOLIOListBox", "ListBox")
            If ContainsAny(name, "TreeRow", "TreeView") Then Return scenarioIndex.Find("DRAVOLIOTreeView", "TreeView")
            If ContainsAny(name, "TileItem", "TileBox") Then Return scenarioIndex.Find("DRAVOLIOTileBox", "TileBox")
            If ContainsAny(name, "FileExplorer", "FileBrowser") Then Return scenarioIndex.Find("DRAVOLIOFileExplorer", "FileExplorer")
            If ContainsAny(name, "FilePicker") Then Return scenarioIndex.Find("DRAVOLIOFilePicker", "FilePicker")
            If ContainsAny(name, "Tooltip") Then Return scenarioIndex.Find("DRAVOLIOTooltip", "Tooltip")
            ' Must stay above the surfaces rule, because "MetricCard" contains "Card" and would
            ' otherwise be routed to the surfaces family.
            If ContainsAny(name, "MetricCard") Then Return scenarioIndex.Find("DRAVOLIOProductSystems", "ProductSystems")
            ' Substring matching is broad here: any name containing "Card" or "Surface", in any
            ' case, lands in this family unless an earlier rule matched.
            If ContainsAny(name, "GroupBox", "Card", "PanelShell", "Surface") Then Return scenarioIndex.Find("DRAVOLIOSurfaces", surfaceName)
            If ContainsAny(name, "DataGrid") Then Return scenarioIndex.Find("DRAVOLIODataGrid", "DataGrid")
            If ContainsAny(name, "Chart", "PropertyGrid", "MetricCard", "Pivot", "TreeGrid") Then Return scenarioIndex.Find("DRAVOLIOProductSystems", "ProductSystems")
            If ContainsAny(name, "Menu", "DropDown", "ContextMenu", "CommandPalette") Then Return scenarioIndex.Find("DRAVOLIOProductSystems", "ProductSystems")
            If ContainsAny(name, "DatePicker", "TimePicker", "Calendar") Then Return scenarioIndex.Find("DRAVOLIOAdvancedInputs", "Inputs")
            If ContainsAny(name, "Badge", "StatusBanner", "Notification", "Callout", "EmptyState", "Skeleton", "Avatar", "Timeline", "Rating") Then Return scenarioIndex.Find("MelneZaStates", "States")
            If ContainsAny(name, "Navigation", "Breadcrumb", "Pagination", "Rail", "SplitView", "AppLayout", "Dashboard", "MasterDetail", "Carousel", "Kanban", "Agenda", "TransferList", "Filter") Then Return scenarioIndex.Find("DRAVOLIOProductSystems", "ProductSystems")
            ' Only this rule also inspects the full name, so a type in a namespace or outer type
            ' containing "Scroll" matches even when its own name does not.
            If ContainsAny(name, "ScrollBar") OrElse ContainsAny(fullName, "Scroll") Then Return scenarioIndex.Find("DRAVOLIOResponsiveLayoutMatrix", "TinyBounds")

            Return Nothing
        End Function

        ''' <summary>
        ''' Category checks come before role checks. For example, an interactive FloatContent
        ''' descriptor is classified as AtomicContractProof, never InteractionStateProof.
        ''' </summary>
        Private Shared Function ResolveContractCoverageKind(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOQualityComponentCoverageKind
            Dim name = descriptor.ComponentType.Name
            If descriptor.Category = DRAVOLIOComponentCategory.FloatContent Then Return DRAVOLIOQualityComponentCoverageKind.AtomicContractProof
            If descriptor.Category = DRAVOLIOComponentCategory.InternalSurface Then Return DRAVOLIOQualityComponentCoverageKind.SurfaceMaterialProof
            If IsAllowedSystemInventoryProof(descriptor) Then Return DRAVOLIOQualityComponentCoverageKind.SystemInventoryProof
            ' Either a non-passive interaction role or a non-passive input role is enough; both
            ' are checked before the name-fragment rules.
            If descriptor.InteractionRole <> MelneZaRole.Passive Then Return DRAVOLIOQualityComponentCoverageKind.InteractionStateProof
            If descriptor.InputRole <> DRAVOLIOInputRole.Passive Then Return DRAVOLIOQualityComponentCoverageKind.InteractionStateProof
            ' "Split" and "Scroll" reach here only for types that ResolveFamilyScenario did not
            ' resolve and whose roles are both passive.
            If ContainsAny(name, "Layout", "Split", "Scroll") Then Return DRAVOLIOQualityComponentCoverageKind.SizeLayoutContractProof
            If ContainsAny(name, "Contract") Then Return DRAVOLIOQualityComponentCoverageKind.AtomicContractProof
            Return DRAVOLIOQualityComponentCoverageKind.Unclassified
        End Function

        ''' <summary>
        ''' Allows inventory proof only for a fixed set of composite types, recognised either by
        ''' short name or by namespace-qualified full name.
        ''' </summary>
        Private Shared Function IsAllowedSystemInventoryProof(descriptor As DRAVOLIOComponentDescriptor) As Boolean
            ' Unlike the other resolvers, this guards against a missing descriptor or type and
            ' answers False instead of throwing.
            If descriptor Is Nothing OrElse descriptor.ComponentType Is Nothing Then Return False

            Dim name = descriptor.ComponentType.Name
            Dim fullName = descriptor.ComponentType.FullName
            ' The category test comes first, so a listed type in any other category is rejected
            ' regardless of its name.
            If descriptor.Category <> DRAVOLIOComponentCategory.CompositeContent Then Return False

            ' Matching uses ContainsAny, so these are substring tests: a type whose name merely
            ' contains one of the listed names also qualifies. The "+" form matches the
            ' nested-type separator used in .NET full names.
            Return ContainsAny(name, "DRAVOLIOTopBarComponent", "DRAVOLIOFileBrowser", "DRAVOLIOFilePickerNavigationBar", "DRAVOLIOPanelShellScrollOverlay") OrElse
                   ContainsAny(fullName, "ZenleNor.Components.DRAVOLIOTopBarComponent", "ZenleNor.FileSystem.DRAVOLIOFileBrowser", "ZenleNor.FileSystem.DRAVOLIOFilePickerNavigationBar", "DRAVOLIOPanelShellFloatHost+DRAVOLIOPanelShellScrollOverlay")
        End Function

        ''' <summary>
        ''' Maps each contract kind to the fixed proof name that is stored as the entry's evidence
        ''' key. Unclassified and the two render kinds fall to Case Else and get an empty key.
        ''' </summary>
        Private Shared Function ResolveContractEvidenceKey(descriptor As DRAVOLIOComponentDescriptor,
                                                    kind As DRAVOLIOQualityComponentCoverageKind) As String
            Select Case kind
                Case DRAVOLIOQualityComponentCoverageKind.AtomicContractProof
                    ' AtomicContractProof arises from two paths: the FloatContent category, which
                    ' gets the manifest key, or a "Contract" name fragment, which gets the
                    ' validator key.
                    If descriptor.Category = DRAVOLIOComponentCategory.FloatContent Then
                        Return "DRAVOLIOFloatRuntimeGovernanceClosureManifest"
                    End If

                    Return "DRAVOLIOArchitectureValidator"
                Case DRAVOLIOQualityComponentCoverageKind.SizeLayoutContractProof
                    Return "DRAVOLIOResponsiveLayoutMatrix / SizeLayoutSystem contracts"
                Case DRAVOLIOQualityComponentCoverageKind.SurfaceMaterialProof
                    Return "DRAVOLIORenderVerificationSurfaceMaterialProofAudit"
                Case DRAVOLIOQualityComponentCoverageKind.InteractionStateProof
                    Return "MelneZaStates render-verification proof"
                Case DRAVOLIOQualityComponentCoverageKind.SystemInventoryProof
                    Return "DRAVOLIORenderVerificationInventorySnapshotBuilder read-model proof"
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Callers pass only references already checked for Nothing. Target and Scenario are
        ''' non-null because ScenarioIndex.Build skips null targets and scenarios.
        ''' </summary>
        Private Shared Function CreateEntry(descriptor As DRAVOLIOComponentDescriptor,
                                     kind As DRAVOLIOQualityComponentCoverageKind,
                                     evidenceKey As String,
                                     scenarioRef As ScenarioReference,
                                     summary As String) As DRAVOLIOQualityComponentCoverageEntry
            Return New DRAVOLIOQualityComponentCoverageEntry(
                descriptor.ComponentType.Name,
                descriptor.ComponentType.FullName,
                descriptor.Category.ToString(),
                kind,
                evidenceKey,
                scenarioRef.Target.Id,
                scenarioRef.Scenario.Id,
                summary)
        End Function

        ''' <summary>
        ''' Case-insensitive substring test over any number of fragments. A Nothing value is
        ''' searched as empty text, and blank fragments are skipped so they cannot match everything.
        ''' </summary>
        Private Shared Function ContainsAny(value As String, ParamArray fragments() As String) As Boolean
            Dim source = If(value, String.Empty)
            If fragments Is Nothing Then Return False

            For Each fragment In fragments
                ' IndexOf with a non-empty fragment on empty source returns -1, so a missing type
                ' name never matches.
                If Not String.IsNullOrWhiteSpace(fragment) AndAlso source.IndexOf(fragment, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Pairs a scenario with the target it was listed under, so an entry can record both ids.
        ''' </summary>
        Private NotInheritable Class ScenarioReference
            Private _Target As DRAVOLIORenderVerificationTarget
            Private _Scenario As DRAVOLIORenderVerificationScenario

            Friend Sub New(target As DRAVOLIORenderVerificationTarget,
                           scenario As DRAVOLIORenderVerificationScenario)
                _Target = target
                _Scenario = scenario
            End Sub

            Friend ReadOnly Property Target As DRAVOLIORenderVerificationTarget
                Get
                    Return _Target
                End Get
            End Property

            Friend ReadOnly Property Scenario As DRAVOLIORenderVerificationScenario
                Get
                    Return _Scenario
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Flat list of target/scenario pairs in catalog order. Every lookup is a linear scan that
        ''' returns the first match, so catalog order decides ties.
        ''' </summary>
        Private NotInheritable Class ScenarioIndex
            Private ReadOnly _refs As List(Of ScenarioReference)

            ''' <summary>
            ''' Drops Nothing items so the scans below can rely on non-null references.
            ''' </summary>
            Private Sub New(refs As IEnumerable(Of ScenarioReference))
                _refs = New List(Of ScenarioReference)()
                If refs IsNot Nothing Then
                    For Each item In refs
                        If item IsNot Nothing Then _refs.Add(item)
                    Next
                End If
            End Sub

            ''' <summary>
            ''' Produces one reference for each non-null scenario of each non-null target. A
            ''' scenario listed under two targets yields two references, and the first one listed
            ''' wins lookups.
            ''' </summary>
            Friend Shared Function Build(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget)) As ScenarioIndex
                Dim refs As New List(Of ScenarioReference)()
                If targets IsNot Nothing Then
                    For Each target As DRAVOLIORenderVerificationTarget In targets
                        If target IsNot Nothing AndAlso target.Scenarios IsNot Nothing Then
                            For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                                If scenario IsNot Nothing Then refs.Add(New ScenarioReference(target, scenario))
                            Next
                        End If
                    Next
                End If

                Return New ScenarioIndex(refs)
            End Function

            ''' <summary>
            ''' Compares case-insensitively; a blank id returns Nothing at once instead of matching
            ''' a scenario with an empty id.
            ''' </summary>
            Friend Function FindByScenarioId(scenarioId As String) As ScenarioReference
                If String.IsNullOrWhiteSpace(scenarioId) Then Return Nothing

                For Each item In _refs
                    If item IsNot Nothing AndAlso item.Scenario IsNot Nothing _
                       AndAlso String.Equals(item.Scenario.Id, scenarioId, StringComparison.OrdinalIgnoreCase) Then
                        Return item
                    End If
                Next

                Return Nothing
            End Function

            Friend Function FindDirect(typeName As String) As ScenarioReference
                ' Example: type name "DRAVOLIOButtonComponent" matches a scenario key
                ' "DRAVOLIOButton" through the Component-stripped variant. Dots and plus signs are
                ' removed from both sides, so "A.B+C" compares as "ABC".
                Dim expected = NormalizeTypeKey(typeName)
                ' Each suffix is stripped only once and only from the full key.
                ' "FooControlComponent" yields "FooControl", never "Foo", so it matches a scenario
                ' key "FooControl" but not "Foo".
                Dim withoutComponent = StripSuffix(expected, "Component")
                Dim withoutControl = StripSuffix(expected, "Control")
                Dim withoutContract = StripSuffix(expected, "Contract")

                ' The first reference matching any of the four variants wins; there is no
                ' preference for an exact match over a stripped one further down the list.
                For Each item In _refs
                    If item IsNot Nothing AndAlso item.Scenario IsNot Nothing Then
                        Dim actual = NormalizeTypeKey(item.Scenario.ComponentKey)
                        If EqualsOrdinal(actual, expected) OrElse
                           EqualsOrdinal(actual, withoutComponent) OrElse
                           EqualsOrdinal(actual, withoutControl) OrElse
                           EqualsOrdinal(actual, withoutContract) Then
                            Return item
                        End If
                    End If
                Next

                Return Nothing
            End Function

            ''' <summary>
            ''' Resolves by exact, case-insensitive component key. The hint only chooses among
            ''' scenarios sharing that key and never rules a key match out.
            ''' </summary>
            Friend Function Find(componentKey As String, tagOrStateHint As String) As ScenarioReference
                Dim key = If(componentKey, String.Empty).Trim()
                Dim hint = If(tagOrStateHint, String.Empty).Trim()

                ' First pass: the first scenario with the key whose state key, display name or a
                ' tag equals the hint. A blank hint accepts the first key match directly.
                For Each item In _refs
                    If item IsNot Nothing AndAlso item.Scenario IsNot Nothing AndAlso
                       String.Equals(item.Scenario.ComponentKey, key, StringComparison.OrdinalIgnoreCase) Then
                        If String.IsNullOrWhiteSpace(hint) OrElse ScenarioMatchesHint(item.Scenario, hint) Then
                            Return item
                        End If
                    End If
                Next

                ' Second pass runs only when no scenario matched the hint. It falls back to the
                ' first scenario with the key, so Find("DRAVOLIOToolbar", "Unknown") still returns
                ' a toolbar scenario if one exists.
                For Each item In _refs
                    If item IsNot Nothing AndAlso item.Scenario IsNot Nothing AndAlso
                       String.Equals(item.Scenario.ComponentKey, key, StringComparison.OrdinalIgnoreCase) Then
                        Return item
                    End If
                Next

                Return Nothing
            End Function

            ''' <summary>
            ''' All comparisons are whole-string and case-insensitive; a hint that is only part of a
            ''' tag does not match.
            ''' </summary>
            Private Shared Function ScenarioMatchesHint(scenario As DRAVOLIORenderVerificationScenario, hint As String) As Boolean
                If scenario Is Nothing Then Return False
                If String.Equals(scenario.StateKey, hint, StringComparison.OrdinalIgnoreCase) Then Return True
                If String.Equals(scenario.DisplayName, hint, StringComparison.OrdinalIgnoreCase) Then Return True

                If scenario.Tags IsNot Nothing Then
                    For Each tag In scenario.Tags
                        If String.Equals(tag, hint, StringComparison.OrdinalIgnoreCase) Then Return True
                    Next
                End If

                Return False
            End Function

            ''' <summary>
            ''' Trimming happens before separator removal, so only outer whitespace is dropped and
            ''' inner spaces remain part of the key.
            ''' </summary>
            Private Shared Function NormalizeTypeKey(value As String) As String
                Return If(value, String.Empty).Trim().Replace(".", String.Empty).Replace("+", String.Empty)
            End Function

            ''' <summary>
            ''' Case-insensitive, so "FooCOMPONENT" also loses its suffix; a value equal to the
            ''' suffix becomes empty.
            ''' </summary>
            Private Shared Function StripSuffix(value As String, suffix As String) As String
                Dim source = If(value, String.Empty)
                If source.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then
                    Return source.Substring(0, source.Length - suffix.Length)
                End If

                Return source
            End Function

            Private Shared Function EqualsOrdinal(left As String, right As String) As Boolean
                Return String.Equals(left, right, StringComparison.OrdinalIgnoreCase)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Read-only collection of coverage entries with counts derived on each access; nothing is
    ''' cached, so each count property rescans all entries.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityComponentCoverageReport
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOQualityComponentCoverageEntry)

        ''' <summary>
        ''' Null entries are discarded here. Because the list is copied into a private read-only
        ''' wrapper, the later Nothing checks in the scanning loops never find one in practice.
        ''' </summary>
        Friend Sub New(entries As IEnumerable(Of DRAVOLIOQualityComponentCoverageEntry))
            Dim list As New List(Of DRAVOLIOQualityComponentCoverageEntry)()
            If entries IsNot Nothing Then
                For Each item In entries
                    If item IsNot Nothing Then list.Add(item)
                Next
            End If

            _entries = New ReadOnlyCollection(Of DRAVOLIOQualityComponentCoverageEntry)(list)
        End Sub

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOQualityComponentCoverageEntry)
            Get
                Return _entries
            End Get
        End Property

        ''' <summary>
        ''' Counts entries, which for a BuildCurrent report includes the placeholders for null
        ''' descriptors.
        ''' </summary>
        Friend ReadOnly Property ComponentCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Delegates to HasBlockingGap for each entry, so it agrees with the entries that
        ''' CreateBlockingGapDetails lists.
        ''' </summary>
        Friend ReadOnly Property BlockingGapCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOQualityComponentCoverageEntry In _entries
                    If entry Is Nothing OrElse entry.HasBlockingGap Then count += 1
                Next
                Return count
            End Get
        End Property

        Friend ReadOnly Property DirectRenderScenarioCount As Integer
            Get
                Return CountKind(DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario)
            End Get
        End Property

        Friend ReadOnly Property FamilyRenderScenarioCount As Integer
            Get
                Return CountKind(DRAVOLIOQualityComponentCoverageKind.FamilyRenderScenario)
            End Get
        End Property

        ''' <summary>
        ''' Sums the five non-render kinds; together with the direct, family and Unclassified counts
        ''' this accounts for every entry. Each CountKind call is a separate scan.
        ''' </summary>
        Friend ReadOnly Property ContractProofCount As Integer
            Get
                Return CountKind(DRAVOLIOQualityComponentCoverageKind.AtomicContractProof) +
                       CountKind(DRAVOLIOQualityComponentCoverageKind.SizeLayoutContractProof) +
                       CountKind(DRAVOLIOQualityComponentCoverageKind.SurfaceMaterialProof) +
                       CountKind(DRAVOLIOQualityComponentCoverageKind.InteractionStateProof) +
                       CountKind(DRAVOLIOQualityComponentCoverageKind.SystemInventoryProof)
            End Get
        End Property

        Friend ReadOnly Property HasBlockingCoverageGaps As Boolean
            Get
                Return BlockingGapCount > 0
            End Get
        End Property

        ''' <summary>
        ''' Formats every count with the invariant culture, so the text does not change with the
        ''' current thread's culture settings.
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                Return ComponentCount.ToString(CultureInfo.InvariantCulture) &
                       " registered component descriptor(s), " &
                       DirectRenderScenarioCount.ToString(CultureInfo.InvariantCulture) &
                       " direct render scenario coverage, " &
                       FamilyRenderScenarioCount.ToString(CultureInfo.InvariantCulture) &
                       " family render scenario coverage, " &
                       ContractProofCount.ToString(CultureInfo.InvariantCulture) &
                       " contract/system proof coverage, " &
                       BlockingGapCount.ToString(CultureInfo.InvariantCulture) &
                       " blocking coverage gap(s)."
            End Get
        End Property

        ''' <summary>
        ''' Lists gap entries in registry order using the entry ToString form, stopping when the
        ''' limit is reached.
        ''' </summary>
        Friend Function CreateBlockingGapDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Dim details As New List(Of String)()
            ' The limit is at least 1, so a maxCount of 0 or less still returns one line when a
            ' gap exists. A maxCount of 3 with five gaps returns the first three.
            Dim limit = Math.Max(1, maxCount)
            For Each entry As DRAVOLIOQualityComponentCoverageEntry In _entries
                If entry Is Nothing OrElse entry.HasBlockingGap Then
                    details.Add(If(entry Is Nothing, "<null coverage entry>", entry.ToString()))
                    ' The check runs only after an add, so the loop stops as soon as the list is
                    ' full instead of scanning the remaining entries.
                    If details.Count >= limit Then Exit For
                End If
            Next

            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' Same capping rule as the gap list but over all entries, giving the first maxCount
        ''' entries, at least one, in registry order.
        ''' </summary>
        Friend Function CreateSampleDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Dim details As New List(Of String)()
            Dim limit = Math.Max(1, maxCount)
            For Each entry As DRAVOLIOQualityComponentCoverageEntry In _entries
                If entry IsNot Nothing Then
                    details.Add(entry.ToString())
                    If details.Count >= limit Then Exit For
                End If
            Next

            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' Linear scan comparing kinds; entries whose kind was never set to one of the named values
        ''' are counted only under their own kind.
        ''' </summary>
        Private Function CountKind(kind As DRAVOLIOQualityComponentCoverageKind) As Integer
            Dim count As Integer = 0
            For Each entry As DRAVOLIOQualityComponentCoverageEntry In _entries
                If entry IsNot Nothing AndAlso entry.CoverageKind = kind Then count += 1
            Next
            Return count
        End Function
    End Class
End Namespace
