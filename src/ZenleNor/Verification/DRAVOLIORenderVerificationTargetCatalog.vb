Imports ZenleNor.Architecture
Imports ZenleNor.Components

Namespace ZenleNor.Verification

    ''' <summary>
    ''' Shared-only catalog of the targets and scenarios to verify. The private constructor blocks
    ''' instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationTargetCatalog

        ''' <summary>
        ''' Nothing is stored on the class, so each factory below depends only on its literal
        ''' arguments and on what the component registry and the DataGrid contribution return when
        ''' it runs. Calling a factory twice therefore gives equal data, unless those two sources
        ''' change in between.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Run walks targets in this order, so this order sets the capture and progress order. Each
        ''' call builds fresh target and scenario objects.
        ''' </summary>
        Friend Shared Function CreateShowcaseTargets() As IReadOnlyList(Of DRAVOLIORenderVerificationTarget)
            ' The array literal becomes the IReadOnlyList result directly, with eleven targets in
            ' the listed order. Each factory runs once per call, left to right. The component
            ' registry is read first, and the DataGrid contribution is read when the item-surfaces
            ' entry is built. The target ids written in this file are all distinct. Moving an
            ' entry here moves its whole group of scenarios in the capture order.
            Return {
                CreateComponentDescriptorProofTarget(),
                CreateApplicationShellTarget(),
                CreateCoreControlsTarget(),
                CreateSurfaceMatrixTarget(),
                CreateSurfaceMaterialProofTarget(),
                CreateAdvancedInputsTarget(),
                CreateItemSurfacesTarget(),
                CreateNavigationSurfacesTarget(),
                CreateLocalizationMatrixTarget(),
                CreateResponsiveLayoutTarget(),
                CreateProductSystemsTarget()
            }
        End Function

        ''' <summary>
        ''' Returns the same set as the showcase list, built afresh on each call.
        ''' </summary>
        Friend Shared Function CreateAllTargets() As IReadOnlyList(Of DRAVOLIORenderVerificationTarget)
            ' This simply delegates, so any target added to the showcase list also appears here.
            ' For the two lists to differ, this method needs its own entries instead of
            ' forwarding.
            Return CreateShowcaseTargets()
        End Function

        ''' <summary>
        ''' One scenario per registered component descriptor. Descriptors for which the planner
        ''' returns Nothing are skipped without any finding, so the scenario count follows the
        ''' registry.
        ''' </summary>
        Private Shared Function CreateComponentDescriptorProofTarget() As DRAVOLIORenderVerificationTarget
            ' A mutable list is needed because the number of scenarios is unknown until the
            ' registry has been walked.
            Dim scenarios As New List(Of DRAVOLIORenderVerificationScenario)()
            ' Scenarios are added in the order the registry enumerates its components, so
            ' reordering the registry reorders this target's captures.
            For Each descriptor In DRAVOLIOComponentRegistry.Components
                ' The planner chooses the id, size, theme and tags for each descriptor. This
                ' catalog does not check them against the hand-written ids below.
                Dim descriptorScenario = DRAVOLIORenderVerificationDescriptorScenarioPlanner.CreateScenario(descriptor)
                ' A Nothing result is dropped here rather than passed on. Without this check, a
                ' Nothing entry would go into the scenario list.
                If descriptorScenario IsNot Nothing Then
                    ' Only planned scenarios are kept. If the registry has five components and the
                    ' planner returns Nothing for two, this target holds three scenarios.
                    scenarios.Add(descriptorScenario)
                End If
            Next

            ' The target is returned even when the list is empty. An empty registry, or one the
            ' planner skips entirely, still leaves this target first in the list, with zero
            ' scenarios.
            Return New DRAVOLIORenderVerificationTarget("component-descriptor-visual-proof",
                                               "Component descriptor visual proof",
                                               scenarios)
        End Function

        ''' <summary>
        ''' Shell chrome scenarios at the default theme and 1x scale.
        ''' </summary>
        Private Shared Function CreateApplicationShellTarget() As DRAVOLIORenderVerificationTarget
            ' Both shell scenarios use the default theme at 1x through the short overload. They
            ' share the 900 width and differ in height, 320 for the top bar and 340 for the
            ' toolbar. Changing either number changes the pixel size expected for that capture.
            Return New DRAVOLIORenderVerificationTarget("application-shell",
                                               "Application shell",
                                               {
                                                   Scenario("showcase-real-topbar-light-1x",
                                                            "DRAVOLIOTopBar",
                                                            "Real DRAVOLIO TopBar chrome",
                                                            "standard",
                                                           900, 320,
                                                           "Phase1", "Shell", "TopBar", "RealComponent"),
                                                   Scenario("showcase-real-toolbar-light-1x",
                                                            "DRAVOLIOToolbar",
                                                            "Real toolbar and path display",
                                                            "navigation",
                                                           900, 340,
                                                           "Phase1", "Toolbar", "PathDisplay", "RealControl")
                                               })
        End Function

        ''' <summary>
        ''' Core controls at 1x, plus one button scenario repeated under the RenleVel theme at
        ''' 1.25 scale.
        ''' </summary>
        Private Shared Function CreateCoreControlsTarget() As DRAVOLIORenderVerificationTarget
            ' The first seven scenarios use the default theme at 1x. The eighth reuses the button
            ' component key and stateKey "variants" under RenleVel at 1.25. Its 1125x475 is
            ' exactly the 1x button size 900x380 times 1.25 (900 × 1.25 = 1125, 380 × 1.25 = 475).
            ' This matches the rule that widthPx and heightPx are already scaled, so the 1x size
            ' and the scaled size have to be changed together.
            Return New DRAVOLIORenderVerificationTarget("core-controls",
                                               "Core controls",
                                               {
                                                   Scenario("showcase-real-buttons-light-1x",
                                                            "DRAVOLIOButton",
                                                            "Real DRAVOLIOButton variants",
                                                            "variants",
                                                           900, 380,
                                                           "Phase1", "Controls", "Button", "RealControl"),
                                                   Scenario("showcase-real-choice-controls-light-1x",
                                                            "DRAVOLIOChoiceControls",
                                                            "Real checkbox, radio, and toggle controls",
                                                            "choice",
                                                           900, 380,
                                                           "Phase1", "Controls", "CheckBox", "RadioButton", "ToggleSwitch", "RealControl"),
                                                   Scenario("showcase-real-text-inputs-light-1x",
                                                            "DRAVOLIOTextInputs",
                                                            "Real text input family",
                                                            "inputs",
                                                           900, 420,
                                                           "Phase1", "Controls", "TextBox", "SearchTextBox", "PasswordTextBox", "NumericTextBox", "RealControl"),
                                                   Scenario("showcase-real-selectors-light-1x",
                                                            "DRAVOLIOSelectors",
                                                            "Real tabs and segmented selection",
                                                            "selectors",
                                                           900, 360,
                                                           "Phase1", "Controls", "Tabs", "SegmentedControl", "RealControl"),
                                                   Scenario("showcase-real-progress-light-1x",
                                                            "DRAVOLIOProgress",
                                                            "Real progress and operation feedback",
                                                            "feedback",
                                                           900, 360,
                                                           "Phase1", "Feedback", "ProgressBar", "OperationProgressBox", "RealControl"),
                                                   Scenario("showcase-real-tooltip-light-1x",
                                                            "DRAVOLIOTooltip",
                                                            "Real DRAVOLIO tooltip float",
                                                            "hover",
                                                           900, 360,
                                                           "Phase1", "Feedback", "Tooltip", "Float", "RealControl"),
                                                   Scenario("showcase-real-interaction-states-light-1x",
                                                            "MelneZaStates",
                                                            "Real interaction and disabled states",
                                                            "states",
                                                           900, 380,
                                                           "Phase1", "Controls", "States", "Disabled", "ReadOnly", "RealControl"),
                                                   Scenario("showcase-real-buttons-signature-125dpi",
                                                            "DRAVOLIOButton",
                                                            "DRAVOLIOButton variants at DRAVOLIO Signature 125 DPI",
                                                            "variants",
                                                           "RenleVel", 1.25F,
                                                           1125, 475,
                                                           "Phase1", "Controls", "Button", "DPI125", "ThemeMatrix", "RealControl")
                                               })
        End Function

        ''' <summary>
        ''' The surface matrix at 1x and again under RenleVel at 1.25 scale. Both share the
        ''' component key and stateKey and differ only in theme, scale and size.
        ''' </summary>
        Private Shared Function CreateSurfaceMatrixTarget() As DRAVOLIORenderVerificationTarget
            ' The scaled size follows the same arithmetic as the buttons: 940 × 1.25 = 1175 and
            ' 440 × 1.25 = 550. If the 1x size changes, 1175x550 must be recomputed by hand,
            ' because nothing here derives it.
            Return New DRAVOLIORenderVerificationTarget("surface-matrix",
                                               "Surface matrix",
                                               {
                                                   Scenario("showcase-real-surfaces-light-1x",
                                                            "DRAVOLIOSurfaces",
                                                            "Real surface, background, and group container matrix",
                                                            "surface-matrix",
                                                           940, 440,
                                                           "Phase1", "Surfaces", "Background", "GroupBox", "SurfaceVisual", "RealControl"),
                                                   Scenario("showcase-real-surfaces-signature-125dpi",
                                                            "DRAVOLIOSurfaces",
                                                            "Real surface matrix at DRAVOLIO Signature 125 DPI",
                                                            "surface-matrix",
                                                           "RenleVel", 1.25F,
                                                           1175, 550,
                                                           "Phase1", "Surfaces", "DPI125", "ThemeMatrix", "GroupBox", "SurfaceVisual", "RealControl")
                                               })
        End Function

        ''' <summary>
        ''' Ten explicit-material surfaces, each checked through the same component key at the same
        ''' size.
        ''' </summary>
        Private Shared Function CreateSurfaceMaterialProofTarget() As DRAVOLIORenderVerificationTarget
            ' Each row passes a stateKey, a consumer tag and a display name. The helper turns the
            ' stateKey into the id, so "toast-crystal" yields
            ' "showcase-surface-material-toast-crystal". Every stateKey here ends in "-crystal"
            ' and all ten are distinct, which keeps the ten ids distinct. The consumer tag is the
            ' only tag that changes from row to row.
            Return New DRAVOLIORenderVerificationTarget("surface-material-proof",
                                               "Surface material proof",
                                               {
                                                   SurfaceMaterialProofScenario("background-crystal", "BackgroundSurface", "Background surface explicit material"),
                                                   SurfaceMaterialProofScenario("application-chrome-crystal", "ApplicationChromeSurface", "Application chrome explicit material"),
                                                   SurfaceMaterialProofScenario("panel-shell-crystal", "PanelShellSurface", "PanelShell explicit material"),
                                                   SurfaceMaterialProofScenario("progress-crystal", "ProgressSurface", "Progress container explicit material"),
                                                   SurfaceMaterialProofScenario("card-crystal", "CardSurface", "Card surface explicit material"),
                                                   SurfaceMaterialProofScenario("toast-crystal", "ToastSurface", "Toast surface explicit material"),
                                                   SurfaceMaterialProofScenario("tooltip-crystal", "TooltipSurface", "Tooltip surface explicit material"),
                                                   SurfaceMaterialProofScenario("topbar-crystal", "TopBarSurface", "TopBar chrome explicit material"),
                                                   SurfaceMaterialProofScenario("toolbar-crystal", "ToolbarSurface", "Toolbar strip explicit material"),
                                                   SurfaceMaterialProofScenario("groupbox-crystal", "GroupBoxSurface", "GroupBox container explicit material")
                                               })
        End Function

        ''' <summary>
        ''' A single scenario covering the path textbox and color picker.
        ''' </summary>
        Private Shared Function CreateAdvancedInputsTarget() As DRAVOLIORenderVerificationTarget
            ' It uses the same 940x440 canvas as the 1x surface matrix, at the default theme and
            ' 1x scale, with a "Validation" tag that no other scenario in this file carries.
            Return New DRAVOLIORenderVerificationTarget("advanced-inputs",
                                               "Advanced inputs",
                                               {
                                                   Scenario("showcase-real-advanced-inputs-light-1x",
                                                            "DRAVOLIOAdvancedInputs",
                                                            "Real path textbox and color picker surfaces",
                                                            "advanced-inputs",
                                                           940, 440,
                                                           "Phase1", "Inputs", "PathTextBox", "ColorPicker", "Validation", "RealControl")
                                               })
        End Function

        ''' <summary>
        ''' Unlike the other targets, this one is built in a List because scenarios from another
        ''' source are appended. Of the four hand-written scenarios, listbox and listview are tagged
        ''' both Phase1 and Phase2, while treeview and tilebox carry only Phase1. All four use the
        ''' default theme at 1x and a 900 width.
        ''' </summary>
        Private Shared Function CreateItemSurfacesTarget() As DRAVOLIORenderVerificationTarget
            ' The hand-written scenarios come first, and the DataGrid contribution is appended
            ' after them. That fixes their position in capture and progress order.
            Dim scenarios As New List(Of DRAVOLIORenderVerificationScenario) From {
                Scenario("showcase-real-listbox-light-1x",
                         "DRAVOLIOListBox",
                         "Real DRAVOLIOListBox selection",
                         "listbox",
                        900, 380,
                        "Phase1", "Phase2", "ListBox", "RealControl"),
                Scenario("showcase-real-listview-light-1x",
                         "DRAVOLIOListView",
                         "Real DRAVOLIOListView details",
                         "details",
                        900, 380,
                        "Phase1", "Phase2", "ListView", "RealControl"),
                Scenario("showcase-real-treeview-light-1x",
                         "DRAVOLIOTreeView",
                         "Real DRAVOLIOTreeView hierarchy",
                         "tree",
                         900, 380,
                         "Phase1", "TreeView", "RealControl"),
                Scenario("showcase-real-tilebox-light-1x",
                         "DRAVOLIOTileBox",
                         "Real DRAVOLIOTileBox gallery",
                         "tiles",
                        900, 420,
                        "Phase1", "TileBox", "Gallery", "RealControl")
            }

            ' The contributed scenarios join this target, not a separate one. Their count and
            ' sizes come from the contribution.
            scenarios.AddRange(DRAVOLIODataGridRenderVerificationCatalogContribution.CreateShowcaseScenarios())

            ' The scenario count is four plus however many the DataGrid contribution returned. If
            ' the contribution returns none, the target still holds the four scenarios written
            ' above.
            Return New DRAVOLIORenderVerificationTarget("item-surfaces",
                                               "Item surfaces",
                                               scenarios)
        End Function

        ''' <summary>
        ''' File explorer and picker views use the larger 980-wide canvas.
        ''' </summary>
        Private Shared Function CreateNavigationSurfacesTarget() As DRAVOLIORenderVerificationTarget
            ' The picker is 40 px taller than the explorer (560 against 520) on the same 980
            ' width. Both use the default theme at 1x and share the "Navigation" tag.
            Return New DRAVOLIORenderVerificationTarget("navigation-surfaces",
                                               "Navigation surfaces",
                                               {
                                                   Scenario("showcase-real-file-explorer-light-1x",
                                                            "DRAVOLIOFileExplorer",
                                                            "Real DRAVOLIOFileExplorer view",
                                                            "details",
                                                           980, 520,
                                                           "Phase1", "FileExplorer", "Navigation", "RealControl"),
                                                   Scenario("showcase-real-file-picker-light-1x",
                                                            "DRAVOLIOFilePicker",
                                                            "Real DRAVOLIOFilePicker surface",
                                                            "open-file",
                                                           980, 560,
                                                           "Phase1", "FilePicker", "Navigation", "RealControl")
                                               })
        End Function

        ''' <summary>
        ''' A single RTL scenario, tagged for the mirrored layout.
        ''' </summary>
        Private Shared Function CreateLocalizationMatrixTarget() As DRAVOLIORenderVerificationTarget
            ' This is the only hand-written scenario tagged Phase6 with "RealControl". Its 940x420
            ' size is at 1x, so the mirrored layout is captured at default scale only.
            Return New DRAVOLIORenderVerificationTarget("localization-matrix",
                                               "Localization and RTL matrix",
                                               {
                                                   Scenario("showcase-real-localization-rtl-light-1x",
                                                            "DRAVOLIOLocalizationRtl",
                                                            "Real Localization / RTL product layer surface",
                                                            "rtl",
                                                           940, 420,
                                                           "Phase6", "Localization", "RTL", "MirroredLayout", "ProductLayer", "RealControl")
                                               })
        End Function

        ''' <summary>
        ''' One component key captured at four shrinking sizes, from 940x560 down to 420x420.
        ''' stateKey tells the profiles apart. Changing a size changes the exact bitmap size Run
        ''' accepts for that scenario.
        ''' </summary>
        Private Shared Function CreateResponsiveLayoutTarget() As DRAVOLIORenderVerificationTarget
            ' The sizes step down as 940x560, 760x520, 560x480 and 420x420, and every profile uses
            ' the default theme at 1x. The first two carry "SizeProfile" and the last two
            ' "TinyBounds". Only the collapsed profile drops "LayoutPlan" and adds "NoClipping".
            ' None of these scenarios carries "RealControl", unlike most hand-written scenarios in
            ' this file.
            Return New DRAVOLIORenderVerificationTarget("responsive-layout-matrix",
                                               "Responsive layout matrix",
                                               {
                                                   Scenario("showcase-responsive-layout-full-light-1x",
                                                            "DRAVOLIOResponsiveLayoutMatrix",
                                                            "Responsive layout consumption - full bounds",
                                                            "full",
                                                           940, 560,
                                                           "ResponsiveLayout", "SizeProfile", "Full", "LayoutPlan", "Gate"),
                                                   Scenario("showcase-responsive-layout-compact-light-1x",
                                                            "DRAVOLIOResponsiveLayoutMatrix",
                                                            "Responsive layout consumption - compact profile",
                                                            "compact",
                                                           760, 520,
                                                           "ResponsiveLayout", "SizeProfile", "Compact", "LayoutPlan", "Gate"),
                                                   Scenario("showcase-responsive-layout-minimal-light-1x",
                                                            "DRAVOLIOResponsiveLayoutMatrix",
                                                            "Responsive layout consumption - minimal bounds",
                                                            "minimal",
                                                           560, 480,
                                                           "ResponsiveLayout", "TinyBounds", "Minimal", "LayoutPlan", "Gate"),
                                                   Scenario("showcase-responsive-layout-collapsed-light-1x",
                                                            "DRAVOLIOResponsiveLayoutMatrix",
                                                            "Responsive layout consumption - collapsed guard",
                                                            "collapsed",
                                                           420, 420,
                                                           "ResponsiveLayout", "TinyBounds", "Collapsed", "NoClipping", "Gate")
                                               })
        End Function

        ''' <summary>
        ''' A single scenario for product gateway snapshot rows.
        ''' </summary>
        Private Shared Function CreateProductSystemsTarget() As DRAVOLIORenderVerificationTarget
            ' Three phase tags sit on one scenario here, and "RealControl" is absent. The size,
            ' 900x380, is the same as the 1x buttons and the item lists.
            Return New DRAVOLIORenderVerificationTarget("product-systems",
                                               "Product systems",
                                               {
                                                   Scenario("showcase-real-product-systems-light-1x",
                                                            "DRAVOLIOProductSystems",
                                                            "Product gateway snapshot rows",
                                                            "snapshot",
                                                           900, 380,
                                                           "Phase4", "Phase5", "Phase6", "ProductSystems")
                                               })
        End Function

        ''' <summary>
        ''' Every material proof shares one component key and a 980x430 size. Only stateKey and the
        ''' consumer tag differ. The id is built from stateKey, for example "card-crystal" gives
        ''' "showcase-surface-material-card-crystal", so each stateKey must be distinct to keep ids
        ''' distinct.
        ''' </summary>
        Private Shared Function SurfaceMaterialProofScenario(stateKey As String,
                                                             consumerTag As String,
                                                             displayName As String) As DRAVOLIORenderVerificationScenario
            ' The stateKey is used twice, once as the suffix of the id and once as the stateKey
            ' argument, so id and state cannot drift apart. For example, ("card-crystal",
            ' "CardSurface", ...) gives the id "showcase-surface-material-card-crystal", the
            ' stateKey "card-crystal", and six tags with "CardSurface" fifth. Going through the
            ' short overload fixes these at the default theme and 1x.
            Return Scenario("showcase-surface-material-" & stateKey,
                            "DRAVOLIOSurfaceMaterialProof",
                            displayName,
                            stateKey,
                            980, 430,
                            "SurfaceMaterialProof", "RuntimeMaterial", "PublicGateway", "CrystalIce", consumerTag, "RealRuntimeRoute")
        End Function

        ''' <summary>
        ''' Shorthand for the default theme at dpiScale 1.0, which is what the "-1x" ids in this
        ''' catalog use. Passing no tags gives an empty tags array.
        ''' </summary>
        Private Shared Function Scenario(id As String,
                                         componentKey As String,
                                         displayName As String,
                                         stateKey As String,
                                         widthPx As Integer,
                                         heightPx As Integer,
                                         ParamArray tags() As String) As DRAVOLIORenderVerificationScenario
            ' The theme string and the Single literal match the nine-parameter overload exactly,
            ' so this call binds there and not back to itself. Passing the tags array straight
            ' into a ParamArray parameter hands over that same array rather than wrapping it in a
            ' new one.
            Return Scenario(id, componentKey, displayName, stateKey, "default", 1.0F, widthPx, heightPx, tags)
        End Function

        ''' <summary>
        ''' widthPx and heightPx are the final pixel size Run requires from the capture, already
        ''' scaled for dpiScale. They are not logical sizes.
        ''' </summary>
        Private Shared Function Scenario(id As String,
                                         componentKey As String,
                                         displayName As String,
                                         stateKey As String,
                                         themeKey As String,
                                         dpiScale As Single,
                                         widthPx As Integer,
                                         heightPx As Integer,
                                         ParamArray tags() As String) As DRAVOLIORenderVerificationScenario
            ' The arguments are positional and follow the constructor's parameter order. Several
            ' neighbours share a type: four Strings, then the theme String, then two Integers.
            ' Reordering parameters on either side would still compile but swap values; exchanging
            ' width and height would turn the 900x380 button capture into 380x900.
            Return New DRAVOLIORenderVerificationScenario(id, componentKey, displayName, stateKey, themeKey, dpiScale, widthPx, heightPx, tags)
        End Function

    End Class

End Namespace
