Namespace ZenleNor.Layout
    ''' <summary>
    ''' Static catalogue that records which layer owns each sizing and layout concern. The private
    ''' constructor blocks instances; use AuditFinalSourceContract.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutSourceContractAuditor
        ''' <summary>
        ''' The body is empty because the class holds no fields. Every entry is created inside
        ''' AuditFinalSourceContract, so there is no instance state to set up.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a new report from this fixed list on every call, and report order follows call
        ''' order here. No entry is added as PendingReview, so IsClosedForFinalLockdown on the
        ''' result is true. Adding one PendingReview entry would turn it false.
        ''' </summary>
        Friend Shared Function AuditFinalSourceContract() As DRAVOLIOSizeLayoutSourceContractAuditReport
            ' The list is a local created on each call and never stored in a field, so separate
            ' calls never share a list or see each other's entries.
            Dim items As New List(Of DRAVOLIOSizeLayoutSourceContractAuditItem)()

            ' Closed entries mean the concern's numbers live in the named token or metric types.
            ' Element code should not author its own literals for that concern.
            AddClosed(items, "Core control intrinsic sizing",
                      DRAVOLIOSizeLayoutSourceContractSurface.ComponentContract,
                      "DRAVOLIOIntrinsicControlSizeMetrics + component tokens",
                      "Button, ComboBox, ProgressBar, CheckBox, ToggleSwitch, SegmentedControl, SelectorItem, TextBox family, RadioButton, Label, and GroupBox consume DRAVOLIOSize-owned metrics.",
                      "Groups 1 and 5")

            ' Like the other ComponentContract entries this one is Closed, but its evidence names
            ' a pass instead of a numbered group. Evidence is free text, and nothing here checks
            ' its format.
            AddClosed(items, "Premium component contract floors",
                      DRAVOLIOSizeLayoutSourceContractSurface.ComponentContract,
                      "Component tokens ContractMinWidthDip/ContractMinHeightDip",
                      "AgendaView, ChartLegend, DashboardGrid, FilterBuilder, MasterDetailView, MetricCard, Rating, CalendarView, ContentCarousel, TransferList, DataForm, DateRangePicker, and NavigationRail keep compact/tiny contract floors in token files instead of element-authored literals.",
                      "Final responsive/layout source-purity pass")

            ' The evidence "Group 2" also appears on the float and surface entry below, so one
            ' group reference can back more than one area. The entries are linked only by matching
            ' text, not by any shared value.
            AddClosed(items, "Collection and tile sizing",
                      DRAVOLIOSizeLayoutSourceContractSurface.ComponentContract,
                      "CollectionTokens + TileTokens",
                      "List, Tree, and Tile controls resolve row, icon, tile, and viewport sizing through component tokens and DRAVOLIOIntrinsicControlSizeMetrics.",
                      "Group 2")

            ' This is the only entry filed under the FloatSurface surface. Removing it would leave
            ' that surface value with no entries in the report.
            AddClosed(items, "Float and surface sizing",
                      DRAVOLIOSizeLayoutSourceContractSurface.FloatSurface,
                      "DRAVOLIOFloatSurfaceSizeTokens + DRAVOLIOSurfaceLayoutSizeTokens",
                      "DropDown, Tooltip, Toast, MessageBox, FilePicker, FileExplorer, PanelShell, Card, and ColorPicker surfaces use Size/Layout-owned surface contracts.",
                      "Group 2 and Group 9")

            ' This is the first of three Closed ApplicationConsumer entries. The builder
            ' pass-through entry further down uses the same surface but is EngineOwned, so surface
            ' and status are chosen independently for each entry.
            AddClosed(items, "Application-owned surface sizing",
                      DRAVOLIOSizeLayoutSourceContractSurface.ApplicationConsumer,
                      "DRAVOLIOApplicationSurfaceSizeTokens",
                      "Settings, PanelShell dialog, SelectionPanel, FilePicker dialog, FileExplorer dialog, and PanelShell hosted content metrics are centralized under Size/Layout.",
                      "Groups 3, 4, and 9")

            ' This is the only Closed entry under RuntimePresentation. The other four
            ' RuntimePresentation entries are added through AddEngineOwned.
            AddClosed(items, "Window presentation sizing",
                      DRAVOLIOSizeLayoutSourceContractSurface.RuntimePresentation,
                      "DRAVOLIOWindowPresentationSizeTokens",
                      "Application window min/preferred presentation sizes are no longer owned by Application/Presentation tokens.",
                      "Group 4")

            ' Three owner types are joined with "+" inside a single owner string, so they form one
            ' entry, not three. Several other owner strings follow the same pattern.
            AddClosed(items, "Command, header, and section sizing",
                      DRAVOLIOSizeLayoutSourceContractSurface.ComponentContract,
                      "ToolbarTokens + TitleTokens + DRAVOLIOCompositionSectionSizeTokens",
                      "Toolbar, command bar, title/header, and composition section padding/spacing are token-owned.",
                      "Group 6")

            ' This is the second Closed ApplicationConsumer entry. Like every Closed and
            ' CompatibilityAllowed call in this method it passes evidence, so only EngineOwned
            ' entries fall back to the empty default.
            AddClosed(items, "Composition page and row sizing",
                      DRAVOLIOSizeLayoutSourceContractSurface.ApplicationConsumer,
                      "DRAVOLIOCompositionPageSizeTokens",
                      "DRAVOLIOPage, FormField, SettingsRow, DetailsRow, Wizard, EmptyState, and SelectionDialog page metrics are token-owned.",
                      "Group 7")

            ' This is the last Closed entry before the EngineOwned block. The documentation entry
            ' at the end of the method is the only other Closed one.
            AddClosed(items, "Application layout consumer defaults",
                      DRAVOLIOSizeLayoutSourceContractSurface.ApplicationConsumer,
                      "DRAVOLIOApplicationLayoutSizeTokens",
                      "LayoutPage, Grid, Flow, Stack, Workspace, Gallery, and Settings layout defaults consume Size/Layout-owned tokens.",
                      "Group 8")

            ' EngineOwned entries cover numbers the engine computes as output rather than values a
            ' consumer writes. Entries that give no evidence store an empty string.
            AddEngineOwned(items, "Layout measurement and arrangement math",
                           DRAVOLIOSizeLayoutSourceContractSurface.LayoutEngine,
                           "DRAVOLIOLayoutMeasureEngine + DRAVOLIOLayoutArrangeEngine + DRAVOLIOLayoutSystem",
                           "Numeric rectangles, widths, heights, and offsets are allowed only as engine output math and not as consumer-authored layout placement.")

            ' An explicit node-level intent wins. With none, the control's own SetSize intent
            ' applies.
            AddEngineOwned(items, "Control size-intent inheritance",
                           DRAVOLIOSizeLayoutSourceContractSurface.LayoutEngine,
                           "DRAVOLIOLayoutMeasureEngine.ResolveIntent",
                           "Node-level size intent overrides sizing only when explicitly supplied; otherwise hosted controls keep the official DRAVOLIOControlBase.SetSize intent path.")

            ' Inheritance depends on builders passing a missing intent as Nothing. Substituting
            ' any default value there would override DRAVOLIOControlBase.SetSize for every listed
            ' builder.
            AddEngineOwned(items, "Application builder intent pass-through",
                           DRAVOLIOSizeLayoutSourceContractSurface.ApplicationConsumer,
                           "DRAVOLIOApplicationLayoutControlEntry + DRAVOLIOLayoutNode",
                           "Application layout builders preserve a missing entry-level size intent as Nothing so Page Add/Section, Grid, Flow, Stack, Gallery, FilterBar, FormRow, and ActionGroup can inherit DRAVOLIOControlBase.SetSize unless an explicit semantic gateway such as FullWidth supplies an override.")

            ' Participation comes from measured children, so an invisible or zero-size control
            ' must not be counted as a slot.
            AddEngineOwned(items, "Measured-child participation",
                           DRAVOLIOSizeLayoutSourceContractSurface.LayoutEngine,
                           "DRAVOLIOGridLayout + DRAVOLIOTileGridLayout",
                           "Grid-like layouts derive row, column, and tile participation from successfully measured children so invisible or zero-size controls cannot reserve dead slots.")

            ' No evidence argument is passed, so this entry gets the empty string from the
            ' optional parameter. Seven of the fourteen EngineOwned entries take that default.
            AddEngineOwned(items, "Slot bounds contract resolution",
                           DRAVOLIOSizeLayoutSourceContractSurface.LayoutEngine,
                           "DRAVOLIOLayoutSlotBoundsResolver",
                           "Outer/Visual/Content/Hit/Focus/FloatAnchor bounds are engine facts; consumers should not calculate popup anchors from raw control bounds.")

            ' The evidence names Phase 4A through Phase 4D. The runtime float-anchor entry that
            ' follows carries Phase 4E, so the two entries together cover the recorded phase
            ' range.
            AddEngineOwned(items, "Layout slot factory ownership",
                           DRAVOLIOSizeLayoutSourceContractSurface.LayoutEngine,
                           "DRAVOLIOLayoutSlotFactory",
                           "Direct placement, Composition clipping, native arrange, Composition child arrange, and fallback slot creation must pass through the canonical slot factory or preserve an already-created slot.",
                           "Phase 4A through Phase 4D")

            ' This entry shares its owner string with the slot bounds entry above but sits under
            ' RuntimePresentation rather than LayoutEngine. One owner can therefore back several
            ' areas on different surfaces.
            AddEngineOwned(items, "Runtime float-anchor gateway ownership",
                           DRAVOLIOSizeLayoutSourceContractSurface.RuntimePresentation,
                           "DRAVOLIOLayoutSlotBoundsResolver",
                           "Runtime popup, dropdown, tooltip, command-overflow, and public geometry anchor gateways consume FloatAnchorBounds from the layout slot instead of guessing from raw BoundsLogical.",
                           "Phase 4E")

            ' The owner string joins the content-bounds gateway and the resolver into one entry.
            ' The policy text records ContentBounds from the active slot as the first choice and
            ' local outer bounds only as the fallback.
            AddEngineOwned(items, "Content geometry consumer ownership",
                           DRAVOLIOSizeLayoutSourceContractSurface.RuntimePresentation,
                           "DRAVOLIOControlBase content-bounds gateway + DRAVOLIOLayoutSlotBoundsResolver",
                           "TextInput rendering/caret/IME geometry and FileBrowser internal list hosting consume ContentBounds from the active layout slot before falling back to local outer bounds.",
                           "Content geometry lockdown pass")

            ' The cache is recorded as scoped to a single pass. Keeping entries across theme,
            ' text, profile or DPI changes would break this entry.
            AddEngineOwned(items, "Layout pass measurement cache ownership",
                           DRAVOLIOSizeLayoutSourceContractSurface.LayoutEngine,
                           "DRAVOLIOLayoutMeasureEngine one-pass cache",
                           "Measure/arrange may reuse control and node measurement facts only inside a single pass through typed cache keys; cache contents are cleared at the pass boundary and are not allowed to survive theme, text, profile, or DPI changes.",
                           "Performance pass")

            ' Theme and profile changes are recorded as entering layout through one refresh signal
            ' before repaint, not through a repaint alone.
            AddEngineOwned(items, "Theme and profile layout refresh ownership",
                           DRAVOLIOSizeLayoutSourceContractSurface.RuntimePresentation,
                           "DRAVOLIOSkiaRootHost SizeLayoutRefreshRequested",
                           "ThemeHost invalidation and runtime size-profile changes must enter retained layout through one root-host refresh signal before repaint, avoiding repaint-only theme changes and duplicated profile refresh paths.",
                           "Theme/Profile remeasure pass")

            ' This entry and the next name other auditors as owners only by text. The strings are
            ' not type references, so renaming those types would neither update nor break this
            ' list at compile time.
            AddEngineOwned(items, "Weak path cleanup ownership",
                           DRAVOLIOSizeLayoutSourceContractSurface.LayoutEngine,
                           "DRAVOLIOSizeLayoutWeakPathAuditor + test harness source scanners",
                           "Composition-participant fallback, intrinsic fallback sizing, FloatSurface fallback, popup-anchor fallback, and local-placement context fallback are classified and guarded before any future removal.",
                           "Weak path cleanup pass")

            ' Like every owner and policy in this method, this text is a plain string literal. A
            ' symbol search for usages of the named auditor will not find this entry.
            AddEngineOwned(items, "Source/runtime bypass audit ownership",
                           DRAVOLIOSizeLayoutSourceContractSurface.LayoutEngine,
                           "DRAVOLIOSizeLayoutBypassAuditor + SDK harness source scanners",
                           "Raw popup anchors, Empty context leakage, direct local placement, content/float geometry bypasses, duplicated theme/profile refresh, low-level slot construction, and measurement-cache regressions are guarded by source/runtime lockdown tests.",
                           "Source/runtime bypass audit pass")

            ' No evidence is passed, so the evidence is empty. Glyph and fallback text bounds are
            ' grouped under LayoutEngine with the other derived-measurement entries.
            AddEngineOwned(items, "Text measurement and shaped text bounds",
                           DRAVOLIOSizeLayoutSourceContractSurface.LayoutEngine,
                           "DRAVOLIOLayoutTextMeasureGateway + TextInput shaping",
                           "Measured glyph rectangles and fallback text bounds remain engine data because they are derived facts, not UI-authored sizes.")

            ' This is the last EngineOwned entry and the fifth RuntimePresentation entry. It
            ' passes no evidence, so its evidence field is the empty string from the helper's
            ' default.
            AddEngineOwned(items, "Native window and layered presentation interop",
                           DRAVOLIOSizeLayoutSourceContractSurface.RuntimePresentation,
                           "Application presentation/native methods",
                           "System.Drawing.Size, Rectangle, and layered-window native structures are allowed at the host boundary after DRAVOLIOSize/DRAVOLIOLayout has resolved the intended geometry.")

            ' CompatibilityAllowed entries keep raw numeric APIs available as known exceptions.
            ' They are counted in CompatibilityItems and do not block final lockdown.
            AddCompatibility(items, "Numeric builder escape hatches",
                             DRAVOLIOSizeLayoutSourceContractSurface.CompatibilityApi,
                             "EditorBrowsable.Advanced public members",
                             "Raw Spacing, Padding, Gap, TileSize, Width, and Bounds APIs remain only as advanced compatibility escape hatches while semantic DRAVOLIOSize/DRAVOLIOLayout vocabulary is the normal path.",
                             "DRAVOLIOSizeLayoutLockdownAuditor.AuditCompatibilityPrimitives")

            ' This is the second and last CompatibilityAllowed entry. Both compatibility entries
            ' use the CompatibilityApi surface, and no other call in this method files anything
            ' under that surface.
            AddCompatibility(items, "WinForms toolbox fixed-size escape hatches",
                             DRAVOLIOSizeLayoutSourceContractSurface.CompatibilityApi,
                             "DRAVOLIOMenuButton and legacy toolbox-oriented controls",
                             "Numeric Size/Bounds setters are not normal Application page language; DRAVOLIOApplication shell/layout builders own normal placement.",
                             "Group 4 compatibility classification")

            ' The documentation entry uses Closed status, so it is counted in ClosedItems
            ' alongside the component entries.
            AddClosed(items, "Documentation and sellability manifest",
                      DRAVOLIOSizeLayoutSourceContractSurface.Documentation,
                      "docs DRAVOLIOSize/DRAVOLIOLayout pass documents",
                      "Groups 1-10 are documented so future work has a single architectural reference for allowed numeric ownership.",
                      "Group 10")

            ' The list handed over here holds 26 entries in call order: 10 Closed, 14 EngineOwned
            ' and 2 CompatibilityAllowed. By surface they split into LayoutEngine 9,
            ' RuntimePresentation 5, ComponentContract 4, ApplicationConsumer 4, CompatibilityApi
            ' 2, FloatSurface 1 and Documentation 1.
            Return New DRAVOLIOSizeLayoutSourceContractAuditReport(items)
        End Function

        ''' <summary>
        ''' Each helper fixes the status for its entry kind, so a call site cannot pair an area with
        ''' the wrong status. Evidence is optional and defaults to an empty string.
        ''' </summary>
        Private Shared Sub AddClosed(items As IList(Of DRAVOLIOSizeLayoutSourceContractAuditItem),
                                     area As String,
                                     surface As DRAVOLIOSizeLayoutSourceContractSurface,
                                     owner As String,
                                     policy As String,
                                     Optional evidence As String = "")
            ' Arguments reach the item constructor in the order area, surface, status, owner,
            ' policy, evidence. Area, owner, policy and evidence are all String, so swapping two
            ' of them at a call site still compiles and would only show up as misplaced text in
            ' the report.
            items.Add(New DRAVOLIOSizeLayoutSourceContractAuditItem(area, surface, DRAVOLIOSizeLayoutSourceContractStatus.Closed, owner, policy, evidence))
        End Sub

        ''' <summary>
        ''' The signature matches AddClosed exactly. The only difference is the status this helper
        ''' writes, so call sites can switch an entry's kind by changing just the helper name.
        ''' </summary>
        Private Shared Sub AddEngineOwned(items As IList(Of DRAVOLIOSizeLayoutSourceContractAuditItem),
                                           area As String,
                                           surface As DRAVOLIOSizeLayoutSourceContractSurface,
                                           owner As String,
                                           policy As String,
                                           Optional evidence As String = "")
            ' Fourteen call sites above use this helper, more than the other two helpers combined.
            ' Seven of them omit evidence and store the empty default.
            items.Add(New DRAVOLIOSizeLayoutSourceContractAuditItem(area, surface, DRAVOLIOSizeLayoutSourceContractStatus.EngineOwned, owner, policy, evidence))
        End Sub

        ''' <summary>
        ''' This helper is named AddCompatibility, while the status it writes is
        ''' CompatibilityAllowed. Search for the status name when tracing where compatibility
        ''' entries come from.
        ''' </summary>
        Private Shared Sub AddCompatibility(items As IList(Of DRAVOLIOSizeLayoutSourceContractAuditItem),
                                            area As String,
                                            surface As DRAVOLIOSizeLayoutSourceContractSurface,
                                            owner As String,
                                            policy As String,
                                            Optional evidence As String = "")
            ' Two call sites use this helper. Both pass an evidence argument and both use the
            ' CompatibilityApi surface, so neither relies on the empty-string default.
            items.Add(New DRAVOLIOSizeLayoutSourceContractAuditItem(area, surface, DRAVOLIOSizeLayoutSourceContractStatus.CompatibilityAllowed, owner, policy, evidence))
        End Sub

    End Class

End Namespace
