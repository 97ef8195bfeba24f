' Produces the bitmaps for render verification of ZenleNor controls. Capture passes a scenario to
' DRAVOLIORenderVerificationCaptureHost with a fixed page background and a callback. That callback
' paints a header, runs the scene builder registered for the scenario's ComponentKey, and queues a
' footer as an after-layer renderer. The shared scene registry is filled once, when the type
' initializes, and maps each component key to a lambda that passes on only the parts of the
' capture context its builder needs. Most builders add controls to the context's ControlsLayer at
' fixed logical coordinates, and a few paint straight onto the canvas. The scenario's StateKey and
' Tags choose variants inside the DataGrid, surface-material, responsive-layout and
' descriptor-proof scenes.
Option Strict On
Imports System.Globalization
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Localization
Imports ZenleNor.FileSystem
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.TextInput
Imports ZenleNor.Theming

Namespace ZenleNor.Verification

    ''' <summary>
    ''' Holds only shared members. The private constructor and NotInheritable mean callers use it
    ''' through Capture and the registry queries and never create an instance.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationShowcaseCapture
        ''' <summary>
        ''' These four colors belong to the page chrome. PageBackground goes to the capture host as
        ''' the clear color. The other three are used only by DrawSceneHeader and DrawSceneFooter,
        ''' for the title text, the caption text and the separator rule.
        ''' </summary>
        Private Shared ReadOnly PageBackground As New SkiaSharp.SKColor(245, 248, 252)
        Private Shared ReadOnly HeaderInk As New SkiaSharp.SKColor(31, 44, 61)
        Private Shared ReadOnly CaptionInk As New SkiaSharp.SKColor(96, 111, 132)
        Private Shared ReadOnly RuleColor As New SkiaSharp.SKColor(214, 224, 238)
        ''' <summary>
        ''' Shared field initializers run in declaration order, so this runs after the four colors
        ''' are set. CreateSceneRegistry only stores lambdas and reads none of those colors, so the
        ''' order does not affect its result.
        ''' </summary>
        Private Shared ReadOnly SceneRegistry As DRAVOLIORenderVerificationCaptureSceneRegistry = CreateSceneRegistry()

        ''' <summary>
        ''' The private constructor stops anyone from creating an instance of this shared-only type.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Passes the key straight to the registry's Contains. Callers can use it to check that
        ''' Capture has a builder for a component key before they ask for that capture.
        ''' </summary>
        Friend Shared Function HasRegisteredScene(componentKey As String) As Boolean
            Return SceneRegistry.Contains(componentKey)
        End Function

        ''' <summary>
        ''' Returns the registry's own count. CreateSceneRegistry makes 23 Register calls, each with
        ''' a different key.
        ''' </summary>
        Friend Shared ReadOnly Property RegisteredSceneCount As Integer
            Get
                Return SceneRegistry.Count
            End Get
        End Property

        ''' <summary>
        ''' Exposes the registry's key list as read-only, so callers can list every component key
        ''' that has a scene without reaching the builders.
        ''' </summary>
        Friend Shared ReadOnly Property RegisteredSceneKeys As IReadOnlyList(Of String)
            Get
                Return SceneRegistry.Keys
            End Get
        End Property

        ''' <summary>
        ''' Returns the host's bitmap. The work happens in the callback: the header first, then the
        ''' scene builder, then the footer registration. The footer is queued so that it paints in
        ''' the host's after-layer pass, not while the callback runs.
        ''' </summary>
        Friend Shared Function Capture(scenario As DRAVOLIORenderVerificationScenario) As SkiaSharp.SKBitmap
            ' Rejects a null scenario before anything else runs. The callback below reads its
            ' DisplayName, WidthPx, HeightPx, ComponentKey and Id without checking them.
            If scenario Is Nothing Then Throw New ArgumentNullException(NameOf(scenario))

            Return DRAVOLIORenderVerificationCaptureHost.Capture(
                scenario,
                PageBackground,
                Sub(context)
                    ' Painted straight onto the canvas before the builder runs. The header
                    ' occupies the band from y 0 to 66, and every scene places its own content
                    ' from y 74 down.
                    DrawSceneHeader(context.Canvas, scenario)
                    ' Looks up the builder by ComponentKey and hands it the same context and
                    ' scenario. Builders that need extra details such as StateKey read them from
                    ' the scenario argument.
                    SceneRegistry.Build(scenario.ComponentKey, context, scenario)
                    ' Deferred through AddAfterLayerRenderer instead of drawn here. Scene builders
                    ' that queue their own after-layer renderers, such as the tooltip scene, do so
                    ' inside Build on the line above, so their renderer is queued before this
                    ' footer.
                    context.AddAfterLayerRenderer(Sub(afterContext) DrawSceneFooter(afterContext.Canvas, scenario))
                End Sub)
        End Function

        ''' <summary>
        ''' Builds the key-to-builder table once. Each lambda takes the capture context and scenario
        ''' and passes on only what its builder uses: the layer alone, the canvas with the theme,
        ''' the full context, or the StateKey.
        ''' </summary>
        Private Shared Function CreateSceneRegistry() As DRAVOLIORenderVerificationCaptureSceneRegistry
            Dim registry As New DRAVOLIORenderVerificationCaptureSceneRegistry()
            ' Only the top-bar scene gets the raw canvas and theme context instead of the layer,
            ' because BuildTopBarScene renders the component directly and disposes it.
            registry.Register("DRAVOLIOTopBar", Sub(context, scenario) BuildTopBarScene(context.Canvas, context.ThemeContext, scenario))
            registry.Register("DRAVOLIOToolbar", Sub(context, scenario) BuildToolbarScene(context.Layer))
            registry.Register("DRAVOLIOButton", Sub(context, scenario) BuildButtonScene(context.Layer))
            registry.Register("DRAVOLIOChoiceControls", Sub(context, scenario) BuildChoiceControlsScene(context.Layer))
            registry.Register("DRAVOLIOTextInputs", Sub(context, scenario) BuildTextInputsScene(context.Layer))
            registry.Register("DRAVOLIOSelectors", Sub(context, scenario) BuildSelectorsScene(context.Layer))
            registry.Register("DRAVOLIOProgress", Sub(context, scenario) BuildProgressScene(context.Layer))
            ' The key is used as it stands. It selects the scene that shows normal, primary,
            ' disabled, read-only and validation states side by side.
            registry.Register("MelneZaStates", Sub(context, scenario) BuildInteractionStatesScene(context.Layer))
            ' The surface scenes get the whole capture context, because they paint onto the canvas
            ' and read the scenario as well as adding controls to the layer.
            registry.Register("DRAVOLIOSurfaces", Sub(context, scenario) BuildSurfaceMatrixScene(context))
            registry.Register("DRAVOLIOSurfaceMaterialProof", Sub(context, scenario) BuildSurfaceMaterialProofScene(context))
            registry.Register("DRAVOLIOAdvancedInputs", Sub(context, scenario) BuildAdvancedInputsScene(context.Layer))
            registry.Register("DRAVOLIOLocalizationRtl", Sub(context, scenario) BuildLocalizationRtlScene(context.Layer))
            ' The tooltip scene has two parts. Its controls go onto the layer now, and the tooltip
            ' float is queued as an after-layer renderer inside the same lambda.
            registry.Register("DRAVOLIOTooltip", Sub(context, scenario)
                                                BuildTooltipScene(context.Layer)
                                                ' The float is drawn from the after-layer context's
                                                ' canvas and theme, not from the build-time context.
                                                ' It is queued before Capture queues the footer.
                                                context.AddAfterLayerRenderer(Sub(afterContext) RenderTooltipOverlay(afterContext.Canvas, afterContext.ThemeContext))
                                            End Sub)
            registry.Register("DRAVOLIOListBox", Sub(context, scenario) BuildListBoxScene(context.Layer))
            registry.Register("DRAVOLIOListView", Sub(context, scenario) BuildListViewScene(context.Layer))
            registry.Register("DRAVOLIOTreeView", Sub(context, scenario) BuildTreeViewScene(context.Layer))
            registry.Register("DRAVOLIOTileBox", Sub(context, scenario) BuildTileBoxScene(context.Layer))
            ' StateKey is forwarded so one component key can produce several grid captures.
            ' BuildDataGridScene uses it to pick a dedicated scene or a view variant of the
            ' default grid.
            registry.Register("DRAVOLIODataGrid", Sub(context, scenario) BuildDataGridScene(context.Layer, scenario.StateKey))
            registry.Register("DRAVOLIOFileExplorer", Sub(context, scenario) BuildFileExplorerScene(context.Layer))
            registry.Register("DRAVOLIOFilePicker", Sub(context, scenario) BuildFilePickerScene(context.Layer))
            registry.Register("DRAVOLIOProductSystems", Sub(context, scenario) BuildProductSystemsScene(context.Layer))
            ' StateKey only changes the mode label shown in the title and summary row. The matrix
            ' rows always come from the same audit report.
            registry.Register("DRAVOLIOResponsiveLayoutMatrix", Sub(context, scenario) BuildResponsiveLayoutMatrixScene(context.Layer, scenario.StateKey))
            ' Receives the whole scenario because the descriptor proof reads its Tags,
            ' DisplayName, ComponentKey and StateKey.
            registry.Register("DRAVOLIOComponentDescriptorProof", Sub(context, scenario) BuildComponentDescriptorProofScene(context.Layer, scenario))
            Return registry
        End Function

        ''' <summary>
        ''' Renders a top bar directly onto the canvas across the width of the scenario, just below
        ''' the header rule. For a 1000 px wide scenario the bar spans x 32 to 968 and y 86 to 136.
        ''' </summary>
        Private Shared Sub BuildTopBarScene(canvas As SkiaSharp.SKCanvas, ctx As JalriRexContext, scenario As DRAVOLIORenderVerificationScenario)
            Dim topBar As DRAVOLIOTopBarComponent = DRAVOLIOTopBarComponent.Default()
            Try
                topBar.WithTitle("ZenleNor Product Showcase")
                topBar.WithLogo(True)
                ' The native window drag and the standard window commands are turned off, so the
                ' capture shows the title and logo without the interactive window chrome.
                topBar.WithoutNativeWindowDrag()
                topBar.WithoutStandardWindowCommands()
                ' The right edge is WidthPx minus 32, which matches the end of the header rule, so
                ' the bar lines up with the page margins at any scenario width.
                topBar.Render(canvas, ctx, New SkiaSharp.SKRect(32.0F, 86.0F, CSng(scenario.WidthPx - 32), 136.0F), 0.0F)
            Finally
                ' The Finally block disposes the component even if Render throws. Nothing else
                ' holds a reference to it after this method.
                topBar.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Builds one toolbar with navigation buttons, a separator, a fixed search box and a
        ''' right-aligned settings button, with a path display box underneath.
        ''' </summary>
        Private Shared Sub BuildToolbarScene(layer As ControlsLayer)
            AddTitle(layer, "Real toolbar, command strip, and path display", "Rendered by DRAVOLIOToolbar, DRAVOLIOSearchTextBox, and DRAVOLIOPathDisplayBox.")

            ' WithBounds returns the toolbar, so the typed variable keeps the instance that the
            ' Add calls below fill and that goes onto the layer afterwards.
            Dim toolbar As DRAVOLIOToolbar = DRAVOLIOToolbar.Create().WithBounds(44.0F, 126.0F, 760.0F, 52.0F)
            toolbar.AddToolButton("back", DRAVOLIOToolbarToolKind.Back, 0.0F, DRAVOLIOToolbarItemAlignment.Left)
            toolbar.AddToolButton("forward", DRAVOLIOToolbarToolKind.Forward, 0.0F, DRAVOLIOToolbarItemAlignment.Left)
            toolbar.AddToolButton("refresh", DRAVOLIOToolbarToolKind.Refresh, 0.0F, DRAVOLIOToolbarItemAlignment.Left)
            toolbar.AddSeparator("nav-separator", DRAVOLIOToolbarItemAlignment.Left)
            ' The search box uses fixed sizing at 260. The trailing numeric arguments are passed
            ' on to AddSearchBox as they stand.
            toolbar.AddSearchBox("search", "Search assets", 260.0F, DRAVOLIOToolbarItemSizing.Fixed, DRAVOLIOToolbarItemAlignment.Left, 90.0F, 0.0F)
            ' A flexible spacer sits between the left-aligned group and the settings button, whose
            ' alignment is Right.
            toolbar.AddFlexibleSpacer("fill", DRAVOLIOToolbarItemAlignment.Left, 0.0F, 0.0F)
            toolbar.AddToolButton("settings", DRAVOLIOToolbarToolKind.Settings, 0.0F, DRAVOLIOToolbarItemAlignment.Right)
            layer.Add(toolbar)

            ' The path is a literal string handed to the display box. Nothing here reads the file
            ' system.
            layer.Add(DRAVOLIOPathDisplayBox.Create("C:\Users\me\AppData\Local\DRAVOLIO\RenderVerification").WithBounds(44.0F, 204.0F, 620.0F, 42.0F))
        End Sub

        ''' <summary>
        ''' Places buttons in rows. The first row starts at x 44, 194, 344 and 494, so each 132-wide
        ''' button is followed by an 18 px gap.
        ''' </summary>
        Private Shared Sub BuildButtonScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOButton variants", "Rendered by DRAVOLIOButton itself, not by a hand-drawn button image.")
            ' Each variant is made by chaining builder calls on a new button, and that button's
            ' bounds are set last in the chain.
            layer.Add(DRAVOLIOButton.Create("Default").WithBounds(44.0F, 138.0F, 132.0F, 42.0F))
            layer.Add(DRAVOLIOButton.Create("Primary").AsPrimary().WithBounds(194.0F, 138.0F, 132.0F, 42.0F))
            layer.Add(DRAVOLIOButton.Create("Danger").AsDanger().WithBounds(344.0F, 138.0F, 132.0F, 42.0F))
            layer.Add(DRAVOLIOButton.Create("Selected").AsSelected().WithBounds(494.0F, 138.0F, 132.0F, 42.0F))
            ' AsPrimary and AsDefaultAction are combined on one button, so this capture shows the
            ' two flags together.
            layer.Add(DRAVOLIOButton.Create("Default action").AsPrimary().AsDefaultAction().WithBounds(44.0F, 202.0F, 176.0F, 42.0F))
            layer.Add(DRAVOLIOButton.Create("Busy").WithBusy(True, "Working...").WithBounds(242.0F, 202.0F, 132.0F, 42.0F))
        End Sub

        ''' <summary>
        ''' Lays out the choice controls in three columns, at x 44, 300 and 526, with two rows at y
        ''' 128 and 176.
        ''' </summary>
        Private Shared Sub BuildChoiceControlsScene(layer As ControlsLayer)
            AddTitle(layer, "Real choice controls", "CheckBox, RadioButton, and ToggleSwitch rendered as platform controls.")
            layer.Add(DRAVOLIOCheckBox.Create("Remember choice", True).WithBounds(44.0F, 128.0F, 220.0F, 38.0F))
            layer.Add(DRAVOLIOCheckBox.Create("Disabled option", False).WithBounds(44.0F, 176.0F, 220.0F, 38.0F))
            ' Both radio buttons share the group "choice-proof", and only this one is created
            ' checked.
            layer.Add(DRAVOLIORadioButton.Create().WithText("Standard").WithGroup("choice-proof").CheckedState(True).WithBounds(300.0F, 128.0F, 180.0F, 38.0F))
            layer.Add(DRAVOLIORadioButton.Create().WithText("Alternative").WithGroup("choice-proof").WithBounds(300.0F, 176.0F, 180.0F, 38.0F))
            layer.Add(DRAVOLIOToggleSwitch.Create("Motion", True).WithBounds(526.0F, 128.0F, 180.0F, 38.0F))
            layer.Add(DRAVOLIOToggleSwitch.Create("Diagnostics", False).WithBounds(526.0F, 176.0F, 200.0F, 38.0F))
        End Sub

        ''' <summary>
        ''' Puts one of each text-input type on a two-column grid at x 44 and 326. The multiline and
        ''' combo boxes sit on the lower row at y 248.
        ''' </summary>
        Private Shared Sub BuildTextInputsScene(layer As ControlsLayer)
            AddTitle(layer, "Real text-input family", "Text, search, password, numeric, multiline, and combo input surfaces.")
            layer.Add(DRAVOLIOTextBox.Create("ZenleNor").WithPlaceholder("Text").WithBounds(44.0F, 128.0F, 260.0F, 42.0F))
            layer.Add(DRAVOLIOSearchTextBox.Create("render").WithPlaceholder("Search").WithBounds(326.0F, 128.0F, 260.0F, 42.0F))
            layer.Add(DRAVOLIOPasswordTextBox.Create("secret").WithPlaceholder("Password").WithBounds(44.0F, 188.0F, 260.0F, 42.0F))
            layer.Add(DRAVOLIONumericTextBox.Create().WithDoubleValue(88.0R).WithBounds(326.0F, 188.0F, 170.0F, 42.0F))
            layer.Add(DRAVOLIOMultilineTextBox.Create("Localization / RTL ready" & Environment.NewLine & "Theme-aware multiline text").WithBounds(44.0F, 248.0F, 360.0F, 92.0F))
            ' The combo's items come from a string array. SelectedIndex is set on a later
            ' statement because it is a property assignment, not a builder call.
            Dim combo As DRAVOLIOComboBox = DRAVOLIOComboBox.Create().WithItems(New String() {"Default theme", "German culture", "Arabic RTL"}).WithBounds(430.0F, 248.0F, 250.0F, 42.0F)
            ' Index 0 is "Default theme", the first entry of the array above.
            combo.SelectedIndex = 0
            layer.Add(combo)
        End Sub

        ''' <summary>
        ''' Shows a segmented control and a tab strip, each with its first entry selected through
        ''' WithSelectedIndex(0).
        ''' </summary>
        Private Shared Sub BuildSelectorsScene(layer As ControlsLayer)
            AddTitle(layer, "Real selector controls", "Tabs and segmented controls share DRAVOLIO selection visuals.")
            ' Four segments are supplied, so the valid indexes are 0 to 3.
            layer.Add(DRAVOLIOSegmentedControl.Create().WithSegments(New String() {"Overview", "Theme", "RTL", "Data"}).WithSelectedIndex(0).WithBounds(44.0F, 130.0F, 440.0F, 44.0F))
            layer.Add(DRAVOLIOTabControl.Create().WithTab("Buttons", "", True).WithTab("Inputs", "", True).WithTab("DataGrid", "", True).WithTab("Render Verification", "", True).WithSelectedIndex(0).WithBounds(44.0F, 204.0F, 650.0F, 48.0F))
        End Sub

        ''' <summary>
        ''' Shows a plain progress bar and an operation progress box, each given a fixed value so
        ''' every capture shows the same fill.
        ''' </summary>
        Private Shared Sub BuildProgressScene(layer As ControlsLayer)
            AddTitle(layer, "Real feedback controls", "ProgressBar and OperationProgressBox rendered by the DRAVOLIO feedback layer.")
            layer.Add(DRAVOLIOProgressBar.Default().WithValue(64.0R).WithBounds(44.0F, 132.0F, 520.0F, 24.0F))
            layer.Add(DRAVOLIOOperationProgressBox.Create("Rendering verification assets", "Current snapshot generation is owned by ZenleNor").WithValue(72.0R).WithBounds(44.0F, 190.0F, 560.0F, 126.0F))
        End Sub

        ''' <summary>
        ''' Puts the interaction states side by side, reusing the button spacing of the button
        ''' scene: x 44, 194 and 344 with width 132.
        ''' </summary>
        Private Shared Sub BuildInteractionStatesScene(layer As ControlsLayer)
            AddTitle(layer, "Real interaction states", "Normal, primary, disabled, read-only, and validation states are captured through real DRAVOLIO controls.")
            layer.Add(DRAVOLIOButton.Create("Normal").WithBounds(44.0F, 132.0F, 132.0F, 42.0F))
            layer.Add(DRAVOLIOButton.Create("Primary").AsPrimary().WithBounds(194.0F, 132.0F, 132.0F, 42.0F))
            Dim disabledButton As DRAVOLIOButton = DRAVOLIOButton.Create("Disabled").WithBounds(344.0F, 132.0F, 132.0F, 42.0F)
            ' Enabled is assigned on the variable because there is no chained builder call for it
            ' here. It is set before the button is added to the layer.
            disabledButton.Enabled = False
            layer.Add(disabledButton)
            ' The read-only text box carries a Success validation message and its neighbour
            ' carries a Warning, so both validation states show in one row.
            layer.Add(DRAVOLIOTextBox.Create("Approved baseline").AsReadOnly().WithValidation(DRAVOLIOTextValidationState.Success, "Read-only approved value").WithBounds(44.0F, 204.0F, 310.0F, 42.0F))
            layer.Add(DRAVOLIOTextBox.Create("visual-diff").WithValidation(DRAVOLIOTextValidationState.Warning, "Review visual delta").WithBounds(376.0F, 204.0F, 310.0F, 42.0F))
            ' The color picker is fully set up, with two colors and a checked apply option, before
            ' it is disabled on the next line. The capture therefore shows a populated picker in
            ' its disabled state.
            Dim disabledPicker As DRAVOLIOColorPicker = DRAVOLIOColorPicker.Default().WithColors(New SkiaSharp.SKColor(54, 104, 224), New SkiaSharp.SKColor(245, 158, 11)).WithApplyColorOption(True).WithApplyColorChecked(True).WithBounds(44.0F, 274.0F, 500.0F, 74.0F)
            disabledPicker.Enabled = False
            layer.Add(disabledPicker)
        End Sub

        ''' <summary>
        ''' Mixes two paths. A background is painted straight onto the canvas, and two group boxes
        ''' with children go onto the layer.
        ''' </summary>
        Private Shared Sub BuildSurfaceMatrixScene(context As DRAVOLIORenderVerificationCaptureContext)
            Dim layer As ControlsLayer = context.Layer
            Dim canvas As SkiaSharp.SKCanvas = context.Canvas
            Dim ctx As JalriRexContext = context.ThemeContext
            Dim scenario As DRAVOLIORenderVerificationScenario = context.Scenario
            ' The Using block disposes the background right after it renders. It is drawn
            ' immediately during the build callback, not through the layer.
            Using background As DRAVOLIOBackground = DRAVOLIOBackground.Create().WithPalette(DRAVOLIOBackgroundPalette.Secondary)
                ' The area is inset 32 px on the left and right and 48 px at the bottom, starting
                ' at y 86 below the header. For a 1000 x 600 scenario it spans x 32 to 968 and y
                ' 86 to 552.
                background.Render(canvas, ctx, New SkiaSharp.SKRect(32.0F, 86.0F, CSng(scenario.WidthPx - 32), CSng(scenario.HeightPx - 48)))
            End Using

            AddTitle(layer, "Real surface matrix", "Background, group containers, title plates, content slots, and premium frame surfaces use ZenleNor renderers.")

            ' Each group box child is created at the origin with its own size and then placed by
            ' the rectangle passed to Add. That rectangle matches the child's size and is
            ' positioned inside the container.
            Dim plateSurface As DRAVOLIOGroupBox = DRAVOLIOGroupBox.Default().WithTitle("VisualSurface").WithSeparator(True).WithBounds(44.0F, 132.0F, 400.0F, 230.0F)
            ' The label is 250 x 24, and its placement rectangle runs from 22 to 272 across and 12
            ' to 36 down, which is the same 250 x 24 offset by 22,12.
            plateSurface.Add(DRAVOLIOLabel.Create("Shared surface material").WithBounds(0.0F, 0.0F, 250.0F, 24.0F), New SkiaSharp.SKRect(22.0F, 12.0F, 272.0F, 36.0F))
            plateSurface.Add(DRAVOLIOLabel.Create("Frame, chrome, and content are arranged by the container surface contract.").WithBounds(0.0F, 0.0F, 310.0F, 48.0F), New SkiaSharp.SKRect(22.0F, 48.0F, 344.0F, 96.0F))
            plateSurface.Add(DRAVOLIOButton.Create("Surface action").AsPrimary().WithBounds(0.0F, 0.0F, 152.0F, 40.0F), New SkiaSharp.SKRect(22.0F, 116.0F, 174.0F, 156.0F))
            layer.Add(plateSurface)

            ' This second box changes the surface source, border recipe and border strength, and
            ' turns the shadow off. The capture can then be compared with the default box on its
            ' left.
            Dim transparentSurface As DRAVOLIOGroupBox = DRAVOLIOGroupBox.Create("Transparent frame stress").WithSurfaceSource(DRAVOLIOGroupBoxSurfaceSource.TransparentFrame).WithBorderRecipe(DRAVOLIOGroupBoxBorderRecipe.AcrylicSurface).WithBorderStrength(DRAVOLIOGroupBoxBorderStrength.Level6).WithShadow(False).WithSeparator(True).WithBounds(472.0F, 132.0F, 392.0F, 230.0F)
            transparentSurface.Add(DRAVOLIOLabel.Create("No fallback surface").WithBounds(0.0F, 0.0F, 230.0F, 24.0F), New SkiaSharp.SKRect(22.0F, 12.0F, 252.0F, 36.0F))
            transparentSurface.Add(DRAVOLIOLabel.Create("This capture protects transparent-frame composition and content placement.").WithBounds(0.0F, 0.0F, 310.0F, 48.0F), New SkiaSharp.SKRect(22.0F, 48.0F, 344.0F, 96.0F))
            transparentSurface.Add(DRAVOLIOProgressBar.Default().WithValue(82.0R).WithBounds(0.0F, 0.0F, 250.0F, 20.0F), New SkiaSharp.SKRect(22.0F, 124.0F, 272.0F, 144.0F))
            layer.Add(transparentSurface)
        End Sub

        ''' <summary>
        ''' Shows two path text boxes configured the opposite way from each other, plus a color
        ''' picker with its primary slot active.
        ''' </summary>
        Private Shared Sub BuildAdvancedInputsScene(layer As ControlsLayer)
            AddTitle(layer, "Real advanced inputs", "Path normalization, validation surfaces, and color selection are rendered by owned controls.")
            ' Slash normalization is enabled together with backslashes on a drive-style path, and
            ' the validation state is Success.
            layer.Add(DRAVOLIOPathTextBox.Create("C:\DRAVOLIO\RenderVerification\baselines").WithPlaceholder("Approved baseline path").EnableSlashNormalization().UseBackslashes().WithValidation(DRAVOLIOTextValidationState.Success, "Stable local baseline path").WithBounds(44.0F, 132.0F, 520.0F, 42.0F))
            ' This value is a custom-scheme string with a wildcard. Wildcards are allowed
            ' explicitly here, and forward slashes are used, with an Information validation state.
            layer.Add(DRAVOLIOPathTextBox.Create("dravolio-render://workspace/*.png").AllowPathWildcards().UseForwardSlashes().WithValidation(DRAVOLIOTextValidationState.Information, "Fixture URI, not real machine IO").WithBounds(44.0F, 196.0F, 520.0F, 42.0F))
            Dim picker As DRAVOLIOColorPicker = DRAVOLIOColorPicker.Default().WithColors(New SkiaSharp.SKColor(54, 104, 224), New SkiaSharp.SKColor(49, 146, 116)).WithActiveSlot(DRAVOLIOColorPickerSlot.Primary).WithApplyColorOption(True).WithApplyColorChecked(True).WithApplyColorText("Apply to preview").WithBounds(44.0F, 268.0F, 560.0F, 78.0F)
            layer.Add(picker)
        End Sub

        ''' <summary>
        ''' Places a culture-metrics group on the left and a right-aligned sample group on the
        ''' right. Both are filled from DRAVOLIOLocalization and literal text.
        ''' </summary>
        Private Shared Sub BuildLocalizationRtlScene(layer As ControlsLayer)
            ' The snapshot is taken once and all four labels read from it, so they describe the
            ' same state.
            Dim snapshot As DRAVOLIOLocalizationSnapshot = DRAVOLIOLocalization.CreateSnapshot()
            AddTitle(layer, "Localization / RTL product layer", "Culture, mirrored layout, and Arabic text facts are captured as product-facing visual evidence.")

            Dim metrics As DRAVOLIOGroupBox = DRAVOLIOGroupBox.Default().WithTitle("Culture matrix").WithSeparator(True).WithBounds(44.0F, 124.0F, 392.0F, 230.0F)
            ' The culture count is formatted with the invariant culture, so the digits in the
            ' capture do not depend on the culture of the machine.
            metrics.Add(DRAVOLIOLabel.Create("Cultures: " & snapshot.CultureCount.ToString(CultureInfo.InvariantCulture)).WithBounds(0.0F, 0.0F, 260.0F, 24.0F), New SkiaSharp.SKRect(22.0F, 12.0F, 282.0F, 36.0F))
            metrics.Add(DRAVOLIOLabel.Create("RTL available: " & If(snapshot.HasRightToLeftCulture, "yes", "no")).WithBounds(0.0F, 0.0F, 260.0F, 24.0F), New SkiaSharp.SKRect(22.0F, 48.0F, 282.0F, 72.0F))
            metrics.Add(DRAVOLIOLabel.Create("Mirrored layout: " & If(snapshot.HasMirroredLayoutCulture, "yes", "no")).WithBounds(0.0F, 0.0F, 260.0F, 24.0F), New SkiaSharp.SKRect(22.0F, 84.0F, 282.0F, 108.0F))
            metrics.Add(DRAVOLIOLabel.Create("Ready: " & If(snapshot.ReadyForProductLayer, "product layer", "review")).WithBounds(0.0F, 0.0F, 300.0F, 24.0F), New SkiaSharp.SKRect(22.0F, 120.0F, 322.0F, 144.0F))
            layer.Add(metrics)

            ' Plain surface source with border level 5. The children below all end at x 338 inside
            ' this box, which gives them a common right edge.
            Dim rtl As DRAVOLIOGroupBox = DRAVOLIOGroupBox.Create("RTL sample").WithSurfaceSource(DRAVOLIOGroupBoxSurfaceSource.Plain).WithBorderStrength(DRAVOLIOGroupBoxBorderStrength.Level5).WithSeparator(True).WithBounds(468.0F, 124.0F, 396.0F, 230.0F)
            ' The label text is passed through unchanged. Right alignment and the heading variant
            ' are set on the following lines.
            Dim arabicTitle As DRAVOLIOLabel = DRAVOLIOLabel.Create("مرحبا في ZenleNor").WithBounds(0.0F, 0.0F, 310.0F, 28.0F)
            ' Right alignment is set explicitly on both text labels, so their text lines up on the
            ' right inside the sample.
            arabicTitle.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Right
            arabicTitle.LabelVariant = DRAVOLIOLabelVariant.Heading
            arabicTitle.TextRole = DRAVOLIOLabelTextRole.Primary
            rtl.Add(arabicTitle, New SkiaSharp.SKRect(28.0F, 12.0F, 338.0F, 42.0F))

            ' The body label is 320 wide, and its placement from 18 to 338 keeps the same 320
            ' width and the same right edge at 338.
            Dim arabicBody As DRAVOLIOLabel = DRAVOLIOLabel.Create("نص عربي داخل لقطة تحقق ثابتة لا يعتمد على إعدادات الجهاز.").WithBounds(0.0F, 0.0F, 320.0F, 52.0F)
            arabicBody.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Right
            arabicBody.LabelVariant = DRAVOLIOLabelVariant.Body
            rtl.Add(arabicBody, New SkiaSharp.SKRect(18.0F, 56.0F, 338.0F, 108.0F))
            ' The button is 142 wide and placed from 196 to 338, so it also ends on the right edge
            ' the labels use.
            rtl.Add(DRAVOLIOButton.Create("RTL action").AsPrimary().WithBounds(0.0F, 0.0F, 142.0F, 40.0F), New SkiaSharp.SKRect(196.0F, 126.0F, 338.0F, 166.0F))
            layer.Add(rtl)
        End Sub

        ''' <summary>
        ''' Adds only the static parts of the tooltip scene, a target button and an explanation
        ''' label. The tooltip float itself is drawn later by RenderTooltipOverlay.
        ''' </summary>
        Private Shared Sub BuildTooltipScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIO tooltip float", "Tooltip rendering is captured as part of the PNG snapshot, just like other DRAVOLIO controls.")
            layer.Add(DRAVOLIOButton.Create("Hover target").AsPrimary().WithBounds(44.0F, 140.0F, 170.0F, 42.0F))
            layer.Add(DRAVOLIOLabel.Create("The tooltip below is rendered by DRAVOLIOTooltip, not by a hand-drawn rectangle.").WithBounds(44.0F, 204.0F, 680.0F, 26.0F))
        End Sub

        ''' <summary>
        ''' Draws a tooltip float onto the after-layer canvas at fixed logical coordinates. It is
        ''' called only from the renderer that the tooltip scene queues.
        ''' </summary>
        Private Shared Sub RenderTooltipOverlay(canvas As SkiaSharp.SKCanvas, ctx As JalriRexContext)
            ' Returns without drawing if the after-layer context supplies no canvas or theme.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return

            ' The tooltip is built with Nothing as its constructor argument and disposed as soon
            ' as it has rendered, so no tooltip instance outlives this call.
            Using tooltip As New DRAVOLIOTooltip(Nothing)
                ' The viewport of 900 x 360 is the same size as the render rectangle passed to
                ' RenderAsFloat below.
                tooltip.SetViewportSizeLogical(900.0F, 360.0F)
                ' The point (132, 132) lies just above the target button, which starts at x 44 and
                ' y 140.
                tooltip.ShowAt(132.0F, 132.0F, "Official DRAVOLIO tooltip float captured inside Render Verification.")
                tooltip.RenderAsFloat(canvas, ctx, New SkiaSharp.SKRect(0.0F, 0.0F, 900.0F, 360.0F))
            End Using
        End Sub

        ''' <summary>
        ''' Fills a list box with six names and selects one by index.
        ''' </summary>
        Private Shared Sub BuildListBoxScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOListBox", "Single-selection item surface protected by Render Verification.")

            Dim listBox As DRAVOLIOListBox = DRAVOLIOListBox.Create().WithBounds(44.0F, 114.0F, 360.0F, 220.0F)
            listBox.AddRange(New String() {"DRAVOLIOButton", "DRAVOLIOComboBox", "DRAVOLIOListView", "DRAVOLIOFileExplorer", "DRAVOLIODataGrid", "DRAVOLIOTopBar"})
            ' The index is zero-based, so 3 selects "DRAVOLIOFileExplorer", the fourth name in the
            ' array.
            listBox.SelectIndex(3)
            layer.Add(listBox)
        End Sub

        ''' <summary>
        ''' Builds a list view in details mode with three columns and four rows. Each row has a
        ''' primary text followed by two sub-items for the second and third columns.
        ''' </summary>
        Private Shared Sub BuildListViewScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOListView", "Details rows, columns, selection, and chrome are rendered by DRAVOLIOListView.")
            ' StandaloneChrome and WithDetailsView are chained before the bounds, and the columns
            ' are added after creation on the following lines.
            Dim list As DRAVOLIOListView = DRAVOLIOListView.Create().WithDetailsView().StandaloneChrome().WithBounds(44.0F, 112.0F, 760.0F, 218.0F)
            list.AddColumn("System", 190.0F)
            list.AddColumn("Capability", 330.0F)
            list.AddColumn("State", 120.0F)
            list.Add(DRAVOLIOListViewItem.Create("Render Verification").WithSubItems(New String() {"Baseline / current / diff", "Ready"}))
            list.Add(DRAVOLIOListViewItem.Create("Virtualization").WithSubItems(New String() {"Realization and recycling", "Ready"}))
            list.Add(DRAVOLIOListViewItem.Create("Theme Studio").WithSubItems(New String() {"Material and contrast snapshot", "Ready"}))
            list.Add(DRAVOLIOListViewItem.Create("Localization").WithSubItems(New String() {"Culture and RTL product layer", "Ready"}))
            ' Selects the first row, "Render Verification".
            list.SelectedIndex = 0
            layer.Add(list)
        End Sub

        ''' <summary>
        ''' Builds a two-level tree in memory, attaches its root to the view and selects the
        ''' "Product systems" branch.
        ''' </summary>
        Private Shared Sub BuildTreeViewScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOTreeView", "Hierarchy, expansion, and row chrome are rendered by the tree control.")
            Dim root As New DRAVOLIOTreeNode("ZenleNor")
            Dim products As DRAVOLIOTreeNode = root.AddChild("Product systems")
            products.AddChild("Theme Studio")
            products.AddChild("Localization / RTL")
            products.AddChild("Motion")
            Dim controls As DRAVOLIOTreeNode = root.AddChild("Controls")
            controls.AddChild("Buttons")
            controls.AddChild("Inputs")
            controls.AddChild("Lists")
            controls.AddChild("DataGrid")
            ' Node icons are turned off, so the capture shows the tree's text and row chrome only.
            Dim tree As DRAVOLIOTreeView = DRAVOLIOTreeView.Create().WithNodeIcons(False).WithBounds(44.0F, 112.0F, 470.0F, 230.0F)
            tree.AddRoot(root)
            ' The node assigned here is the same object AddChild returned, not a lookup by text.
            tree.SelectedNode = products
            layer.Add(tree)
        End Sub

        ''' <summary>
        ''' Adds four tiles, each with a bitmap drawn by CreateTileBitmap in its own fill color.
        ''' </summary>
        Private Shared Sub BuildTileBoxScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOTileBox", "Tile gallery rendering protects icon/title/subtitle spacing and surface chrome.")
            Dim tiles As DRAVOLIOTileBox = DRAVOLIOTileBox.Create().WithBounds(44.0F, 112.0F, 740.0F, 254.0F)
            ' Each call creates a new bitmap and hands it straight to AddItem.
            tiles.AddItem("Theme Studio", "Materials and contrast", CreateTileBitmap(New SkiaSharp.SKColor(54, 104, 224)))
            tiles.AddItem("Localization", "LTR / RTL product layer", CreateTileBitmap(New SkiaSharp.SKColor(49, 146, 116)))
            tiles.AddItem("DataGrid", "Rows and columns", CreateTileBitmap(New SkiaSharp.SKColor(140, 92, 214)))
            tiles.AddItem("FileExplorer", "Navigation surface", CreateTileBitmap(New SkiaSharp.SKColor(219, 132, 48)))
            layer.Add(tiles)
        End Sub

        ''' <summary>
        ''' Builds an in-memory tree of folders and files, gives its root to a file explorer view in
        ''' details mode, and navigates to that root.
        ''' </summary>
        Private Shared Sub BuildFileExplorerScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOFileExplorerView", "Tree, command bar, split view, and list area are rendered by DRAVOLIOFileExplorerView.")
            Dim root As New DRAVOLIOFileExplorerItem("ZenleNor", DRAVOLIOFileExplorerItemKind.Folder)
            ' Every folder node, the root and both subfolders, is flagged ChildrenLoaded as well
            ' as receiving its children here. The file entries are not flagged.
            root.ChildrenLoaded = True
            Dim folderSource As DRAVOLIOFileExplorerItem = root.AddFolder("Source")
            folderSource.ChildrenLoaded = True
            folderSource.AddFile("DRAVOLIOButton.vb")
            folderSource.AddFile("DRAVOLIODataGrid.vb")
            folderSource.AddFile("DRAVOLIORenderVerification.vb")
            Dim folderDocs As DRAVOLIOFileExplorerItem = root.AddFolder("docs")
            folderDocs.ChildrenLoaded = True
            folderDocs.AddFile("ARCHITECTURE.md")
            folderDocs.AddFile("CURRENT_BASELINE.md")
            ' WithRoot supplies the tree and WithDetailsView chooses the layout. The NavigateTo
            ' call on the next line then opens the root.
            Dim explorer As DRAVOLIOFileExplorerView = DRAVOLIOFileExplorerView.Create().WithRoot(root).WithDetailsView().WithSearchPlaceholder("Search ZenleNor").WithBounds(44.0F, 112.0F, 880.0F, 360.0F)
            ' Navigation targets the same root object passed to WithRoot above.
            explorer.NavigateTo(root)
            layer.Add(explorer)
        End Sub

        ''' <summary>
        ''' Creates an open-file picker backed by a fixture file-system provider instead of the
        ''' machine's drives, then selects its first entry.
        ''' </summary>
        Private Shared Sub BuildFilePickerScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOFilePickerControl", "Open-file surface rendered by the platform picker control without touching real machine drives.")
            ' The provider is a fixture class, and the picker gets its listing from this instance.
            Dim provider As New DRAVOLIORenderVerificationFixtureFileSystemProvider()
            ' The filter string uses the usual pairs of description and pattern separated by "|".
            ' It gives two choices, the vb and md pattern set and an all-files pattern.
            Dim options As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.OpenFile("Open ZenleNor asset", String.Empty, "DRAVOLIO files|*.vb;*.md|All files|*.*", False, False, "PanelShell / overlay ownership remains inside ZenleNor.", "Open")
            Dim picker As New DRAVOLIOFilePickerControl(options, provider)
            picker.WithBounds(44.0F, 112.0F, 880.0F, 390.0F)
            ' SelectFirst runs after the bounds are set and before the picker is added to the
            ' layer.
            picker.SelectFirst()
            layer.Add(picker)
        End Sub

        ''' <summary>
        ''' Sends the capture to a grid scene chosen by stateKey. Nine keys each go to a dedicated
        ''' builder and return. Any other value, including empty, builds the default grid, and
        ''' "filtered", "sorted" and "column-ux" also change its view.
        ''' </summary>
        Private Shared Sub BuildDataGridScene(layer As ControlsLayer, stateKey As String)
            ' A null key becomes an empty string and is trimmed, and every comparison below
            ' ignores case. So "  Sorted " takes the same path as "sorted".
            Dim normalizedState As String = If(stateKey, String.Empty).Trim()
            If String.Equals(normalizedState, "inline-edit-validation", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridInlineEditValidationScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "wide-columns", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridWideColumnsScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "pinned-columns", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridPinnedColumnsScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "summary-footer", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridSummaryFooterScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "premium-product-proof", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridPremiumProductProofScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "empty-no-matches", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridEmptyNoMatchesScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "visual-states", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridVisualStatesScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "large-virtualized", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridLargeVirtualizedScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "commercial-matrix", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridCommercialMatrixScene(layer)
                Return
            End If

            ' This is the default grid path, reached only when none of the dedicated keys above
            ' matched.
            AddTitle(layer, "Real DRAVOLIODataGrid", "Columns, rows, selection, filtering, and sorting are rendered through DRAVOLIODataGrid.")
            Dim grid As DRAVOLIODataGrid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 820.0F, 366.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell
            ' The ID column is read-only, right-aligned, typed as Int32 and formatted "000". The
            ' same set of settings is repeated in most grid scenes below.
            Dim idColumn As DRAVOLIODataGridColumn = grid.AddColumn("id", "ID").WithWidth(70.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            ' Under .NET custom numeric formatting, "000" pads to three digits, so 7 appears as
            ' "007".
            idColumn.FormatString = "000"
            grid.AddColumn("name", "Name").WithWidth(190.0F)
            grid.AddColumn("system", "System").WithWidth(220.0F)
            ' The statement assigns CanResize on the column that WithWidth returns. Only the
            ' Status column has resizing turned off in this grid.
            grid.AddColumn("status", "Status").WithWidth(120.0F).CanResize = False
            grid.AddColumn("notes", "Notes").WithWidth(260.0F)
            ' Fourteen rows are added, IDs 1 to 14. Each row holds the int ID, a padded name, a
            ' system name picked by ResolveSystemName, a status and a fixed note.
            For index As Integer = 1 To 14
                ' Rows 5 and 10 are the only ones whose index is a multiple of 5, so they alone
                ' get "Review" and the other twelve get "Ready".
                Dim status As String = If(index Mod 5 = 0, "Review", "Ready")
                ' The name uses the same "000" padding as the ID format, so row 9 becomes "Item
                ' 009". ResolveSystemName(9) gives "DataGrid", because 9 mod 7 is 2.
                grid.AddRow(New Object() {index, "Item " & index.ToString("000", CultureInfo.InvariantCulture), ResolveSystemName(index), status, "Public data surface"})
            Next

            ' These three view variants apply only on the default path. "column-ux" combines a
            ' column-scoped filter with a descending ID sort.
            If String.Equals(normalizedState, "filtered", StringComparison.OrdinalIgnoreCase) Then
                grid.SetFilterText("Ready")
            ElseIf String.Equals(normalizedState, "sorted", StringComparison.OrdinalIgnoreCase) Then
                grid.SortByColumn("name", DRAVOLIODataGridSortDirection.Ascending)
            ElseIf String.Equals(normalizedState, "column-ux", StringComparison.OrdinalIgnoreCase) Then
                grid.SetFilterText("status:Ready")
                grid.SortByColumn("id", DRAVOLIODataGridSortDirection.Descending)
            End If
            ' Selection is assigned after all filter and sort calls, so it is the last state set
            ' before the grid goes onto the layer.
            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 1
            layer.Add(grid)
        End Sub

        ''' <summary>
        ''' Opens an inline edit on a typed cell and commits a value that cannot be read as that
        ''' type, so the capture shows the editor's response to a rejected commit.
        ''' </summary>
        Private Shared Sub BuildDataGridInlineEditValidationScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid inline edit validation", "Rejected typed commits stay in the real inline editor and paint validation feedback.")
            Dim grid As DRAVOLIODataGrid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 900.0F, 372.0F)
            grid.RowHeightDip = 32.0F
            grid.HeaderHeightDip = 38.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn As DRAVOLIODataGridColumn = grid.AddColumn("id", "ID").WithWidth(72.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("feature", "Feature").WithWidth(250.0F)

            ' Score is typed Int32 and is column index 2, the cell that the edit below targets.
            Dim scoreColumn As DRAVOLIODataGridColumn = grid.AddColumn("score", "Score").WithWidth(140.0F)
            scoreColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            scoreColumn.ValueTypeCode = TypeCode.Int32

            Dim dueColumn As DRAVOLIODataGridColumn = grid.AddColumn("due", "Due").WithWidth(160.0F)
            dueColumn.ValueTypeCode = TypeCode.DateTime
            dueColumn.FormatString = "yyyy-MM-dd"

            grid.AddColumn("notes", "Notes").WithWidth(250.0F)
            grid.AddRow(New Object() {1, "Typed sorting", 98, New Date(2026, 6, 17), "Stable and culture-aware"})
            grid.AddRow(New Object() {2, "Inline editing", 84, New Date(2026, 6, 18), "Edit session remains active"})
            grid.AddRow(New Object() {3, "Filter search", 91, New Date(2026, 6, 19), "Column-scoped tokens"})
            grid.AddRow(New Object() {4, "Wide columns", 76, New Date(2026, 6, 20), "Horizontal viewport"})

            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 2
            ' The commit runs only if BeginCellEdit reports that an edit session opened. Row 1 and
            ' column 2 are the "Inline editing" row and its Score cell.
            If grid.BeginCellEdit(1, 2) Then
                ' The text is not an integer, which is the rejected-commit case this scene
                ' captures.
                grid.CommitCellEdit("not a number")
            End If

            layer.Add(grid)
        End Sub

        ''' <summary>
        ''' Builds a grid whose ten column widths add up to 1770, well over its 980 bound, so the
        ''' capture covers a horizontal overflow.
        ''' </summary>
        Private Shared Sub BuildDataGridWideColumnsScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid wide columns", "A real wide grid proves horizontal viewport clipping and overflow affordances.")
            Dim grid As DRAVOLIODataGrid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 980.0F, 368.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn As DRAVOLIODataGridColumn = grid.AddColumn("id", "ID").WithWidth(70.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("name", "Name").WithWidth(180.0F)
            grid.AddColumn("owner", "Owner").WithWidth(180.0F)
            grid.AddColumn("system", "System").WithWidth(210.0F)
            grid.AddColumn("status", "Status").WithWidth(140.0F)
            grid.AddColumn("priority", "Priority").WithWidth(140.0F)
            ' The statement sets ValueTypeCode on the column that WithWidth returns, so the Due
            ' date column is typed DateTime without a separate variable.
            grid.AddColumn("due", "Due date").WithWidth(160.0F).ValueTypeCode = TypeCode.DateTime
            grid.AddColumn("coverage", "Coverage").WithWidth(170.0F)
            grid.AddColumn("notes", "Notes").WithWidth(280.0F)
            grid.AddColumn("lockdown", "Lockdown proof").WithWidth(240.0F)

            ' Twelve rows are added. The status is "Review" when the index is a multiple of 3
            ' (rows 3, 6, 9 and 12), and the priority is "High" for even indexes.
            For index As Integer = 1 To 12
                ' The due date is a fixed base date plus index days, so each row's date is one day
                ' later than the previous row's.
                grid.AddRow(New Object() {index, "Column " & index.ToString("000", CultureInfo.InvariantCulture), "ZenleNor", ResolveSystemName(index), If(index Mod 3 = 0, "Review", "Ready"), If(index Mod 2 = 0, "High", "Normal"), New Date(2026, 6, 17).AddDays(index), "Render verified", "Wide-column viewport keeps header and rows aligned", "No DataGrid-private scroll engine"})
            Next
            ' Column 8 is "Notes", one of the far-right columns that lie outside the 980 bound, so
            ' the selection falls in the overflow area.
            grid.SelectedRowIndex = 2
            grid.SelectedColumnIndex = 8
            layer.Add(grid)
        End Sub

        ''' <summary>
        ''' Builds another over-wide grid with a read-only ID column first and seven wide text
        ''' columns after it.
        ''' </summary>
        Private Shared Sub BuildDataGridPinnedColumnsScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid pinned columns", "The leading ID column stays protected while the wide scrollable columns move underneath the official horizontal viewport.")
            Dim grid As DRAVOLIODataGrid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 960.0F, 372.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            ' The ID column is the leading, read-only column that the scene title describes as
            ' protected.
            Dim idColumn As DRAVOLIODataGridColumn = grid.AddColumn("id", "ID").WithWidth(76.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("feature", "Feature").WithWidth(220.0F)
            grid.AddColumn("owner", "Owner").WithWidth(190.0F)
            grid.AddColumn("viewport", "Viewport proof").WithWidth(260.0F)
            grid.AddColumn("policy", "Pinned policy").WithWidth(240.0F)
            grid.AddColumn("selection", "Selection sync").WithWidth(220.0F)
            grid.AddColumn("editing", "Editing sync").WithWidth(220.0F)
            grid.AddColumn("notes", "Notes").WithWidth(340.0F)

            ' Ten rows share the same long texts and differ only in the ID and the padded "Pinned
            ' row" name.
            For index As Integer = 1 To 10
                grid.AddRow(New Object() {index, "Pinned row " & index.ToString("000", CultureInfo.InvariantCulture), "DRAVOLIODataGrid", "Scrollable columns are clipped after the pinned lane", "Friend-only policy, no public API", "Header, cells, selection and hit testing stay aligned", "Inline edit surfaces use the clipped column rect", "No DataGrid-specific scroll engine or fake frozen overlay"})
            Next

            grid.SelectedRowIndex = 2
            grid.SelectedColumnIndex = 6
            layer.Add(grid)
        End Sub


        ''' <summary>
        ''' Builds a grid with Decimal, Boolean and DateTime columns, then applies a quality filter
        ''' and a descending quality sort.
        ''' </summary>
        Private Shared Sub BuildDataGridSummaryFooterScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid summary footer", "Visible rows produce typed count, sum, average, date-range, and boolean summary facts in a fixed footer row.")
            Dim grid As DRAVOLIODataGrid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 980.0F, 372.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn As DRAVOLIODataGridColumn = grid.AddColumn("id", "ID").WithWidth(74.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("feature", "Feature").WithWidth(220.0F)

            ' Effort and Quality are Decimal columns formatted "0.0", so 6.5 appears as "6.5" and
            ' 92 as "92.0" under .NET formatting.
            Dim effortColumn As DRAVOLIODataGridColumn = grid.AddColumn("effort", "Effort").WithWidth(130.0F)
            effortColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            effortColumn.ValueTypeCode = TypeCode.Decimal
            effortColumn.FormatString = "0.0"

            Dim qualityColumn As DRAVOLIODataGridColumn = grid.AddColumn("quality", "Quality").WithWidth(130.0F)
            qualityColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            qualityColumn.ValueTypeCode = TypeCode.Decimal
            qualityColumn.FormatString = "0.0"

            Dim activeColumn As DRAVOLIODataGridColumn = grid.AddColumn("active", "Active").WithWidth(110.0F)
            activeColumn.ValueTypeCode = TypeCode.Boolean
            activeColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Center

            Dim dueColumn As DRAVOLIODataGridColumn = grid.AddColumn("due", "Due").WithWidth(150.0F)
            dueColumn.ValueTypeCode = TypeCode.DateTime
            dueColumn.FormatString = "yyyy-MM-dd"
            grid.AddColumn("notes", "Notes").WithWidth(280.0F)

            ' The D suffix makes these literals Decimal in Visual Basic, which matches the Decimal
            ' ValueTypeCode of the effort and quality columns.
            grid.AddRow(New Object() {1, "Column menu", 6.5D, 92.0D, True, New Date(2026, 6, 20), "DropDownMenu route"})
            grid.AddRow(New Object() {2, "Pinned columns", 8.0D, 95.5D, True, New Date(2026, 6, 21), "Unified layout"})
            grid.AddRow(New Object() {3, "Summary footer", 5.5D, 97.0D, True, New Date(2026, 6, 22), "Typed summaries"})
            grid.AddRow(New Object() {4, "Grouping reserve", 9.0D, 88.5D, False, New Date(2026, 6, 23), "Future phase"})
            grid.AddRow(New Object() {5, "Showcase proof", 4.0D, 94.0D, True, New Date(2026, 6, 24), "Commercial polish"})

            ' Of the five quality values, 92.0, 95.5, 97.0 and 94.0 meet the threshold of 90 and
            ' 88.5 does not. Only the "Grouping reserve" row falls below it.
            grid.SetFilterText("quality>=90")
            ' The sort comes after the filter, and both come before selection.
            grid.SortByColumn("quality", DRAVOLIODataGridSortDirection.Descending)
            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 2
            layer.Add(grid)
        End Sub

        ''' <summary>
        ''' Combines typed columns, filter, sort, inline edit and a column of fact labels in one
        ''' scene. The grid has nine columns, indexed 0 for ID to 8 for Notes.
        ''' </summary>
        Private Shared Sub BuildDataGridPremiumProductProofScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid premium product proof", "One real grid demonstrates typed columns, filtering, sorting, pinned/wide columns, inline editing, visual states, and summary footer together.")
            Dim grid As DRAVOLIODataGrid = New DRAVOLIODataGrid().WithBounds(44.0F, 128.0F, 1038.0F, 500.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 38.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn As DRAVOLIODataGridColumn = grid.AddColumn("id", "ID").WithWidth(74.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("feature", "Feature").WithWidth(220.0F)

            Dim progressColumn As DRAVOLIODataGridColumn = grid.AddColumn("progress", "Progress").WithWidth(128.0F)
            progressColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            progressColumn.ValueTypeCode = TypeCode.Decimal
            progressColumn.FormatString = "0.0"

            Dim readyColumn As DRAVOLIODataGridColumn = grid.AddColumn("ready", "Ready").WithWidth(108.0F)
            readyColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Center
            readyColumn.ValueTypeCode = TypeCode.Boolean

            grid.AddColumn("status", "Status").WithWidth(142.0F)
            grid.AddColumn("owner", "Owner").WithWidth(178.0F)

            Dim dueColumn As DRAVOLIODataGridColumn = grid.AddColumn("due", "Due").WithWidth(148.0F)
            dueColumn.ValueTypeCode = TypeCode.DateTime
            dueColumn.FormatString = "yyyy-MM-dd"

            grid.AddColumn("proof", "Product proof").WithWidth(300.0F)
            grid.AddColumn("notes", "Notes").WithWidth(340.0F)

            ' Progress values are Decimal (D suffix), matching the Progress column type, and the
            ' Ready column receives Booleans.
            grid.AddRow(New Object() {1, "Typed column model", 96.5D, True, "Ready", "DRAVOLIODataView", New Date(2026, 6, 17), "Number/date/boolean formatting", "Sort/filter uses typed projection"})
            grid.AddRow(New Object() {2, "Column menu surface", 91.0D, True, "Ready", "DropDownMenu", New Date(2026, 6, 18), "Header commands use official menu path", "No ContextMenuStrip or popup clone"})
            grid.AddRow(New Object() {3, "Inline editing", 87.0D, False, "Review", "TextInput", New Date(2026, 6, 19), "Commit validation stays in the edit session", "No WinForms TextBox"})
            grid.AddRow(New Object() {4, "Pinned/wide viewport", 94.2D, True, "Ready", "ScrollModel", New Date(2026, 6, 20), "Leading column protected in wide grids", "No DataGrid-specific scroll engine"})
            grid.AddRow(New Object() {5, "Summary footer", 98.0D, True, "Ready", "Summary", New Date(2026, 6, 21), "Visible rows compute typed summaries", "Footer is not a fake data row"})
            ' Row 6 passes Nothing for Notes, so the grid holds one empty cell.
            grid.AddRow(New Object() {6, "Visual states", 83.5D, False, "Ready", "Renderer", New Date(2026, 6, 22), "Boolean chips and modified markers", Nothing})
            grid.AddRow(New Object() {7, "Large projection", 99.0D, True, "Ready", "Virtualization", New Date(2026, 6, 23), "Projection and virtualization remain separated", "Friend-only performance helpers"})

            ' Two filter terms are given in one string, a status term and a progress threshold.
            ' The Sorting fact label below repeats them as text.
            grid.SetFilterText("status:Ready progress>=80")
            grid.SortByColumn("progress", DRAVOLIODataGridSortDirection.Descending)
            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 7
            ' Column 7 is "Product proof". The commit text is applied only if the edit session
            ' opens.
            If grid.BeginCellEdit(1, 7) Then
                grid.CommitCellEdit("Product proof combines menu, filter, edit, pinned, and footer paths")
            End If
            layer.Add(grid)

            ' The six fact labels are stacked 50 px apart, from y 148 to 398, all at x 1058.
            AddPremiumProofFact(layer, "Surface", "Real DRAVOLIODataGrid", 1058.0F, 148.0F)
            AddPremiumProofFact(layer, "Filtering", "status:Ready progress>=80", 1058.0F, 198.0F)
            AddPremiumProofFact(layer, "Sorting", "progress desc", 1058.0F, 248.0F)
            AddPremiumProofFact(layer, "Wide", "Pinned + ScrollModel", 1058.0F, 298.0F)
            AddPremiumProofFact(layer, "Footer", "Visible summaries", 1058.0F, 348.0F)
            AddPremiumProofFact(layer, "Editing", "TextInput commit", 1058.0F, 398.0F)
        End Sub

        ''' <summary>
        ''' Adds a caption and a bold value label as a pair, with the value 20 px below the caption.
        ''' Nothing is added when layer is Nothing.
        ''' </summary>
        Private Shared Sub AddPremiumProofFact(layer As ControlsLayer, name As String, value As String, x As Single, y As Single)
            If layer Is Nothing Then Return

            ' The caption is 106 wide and 22 tall and uses the Caption variant with the Secondary
            ' role.
            Dim nameLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(name).WithBounds(x, y, 106.0F, 22.0F)
            nameLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            nameLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(nameLabel)

            ' The value label is wider than the caption (242) and starts at y + 20, so it overlaps
            ' the caption's 22 px height by 2 px.
            Dim valueLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(value).WithBounds(x, y + 20.0F, 242.0F, 26.0F)
            valueLabel.LabelVariant = DRAVOLIOLabelVariant.Body
            valueLabel.TextRole = DRAVOLIOLabelTextRole.Primary
            valueLabel.FontWeight = 700
            layer.Add(valueLabel)
        End Sub

        ''' <summary>
        ''' Builds a three-row grid and filters it with a value that none of the rows contain, so
        ''' the grid shows zero rows.
        ''' </summary>
        Private Shared Sub BuildDataGridEmptyNoMatchesScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid no matching rows", "Filtering to zero visible rows paints the premium no-matches card through DataGrid.")
            Dim grid As DRAVOLIODataGrid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 820.0F, 366.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell
            grid.AddColumn("feature", "Feature").WithWidth(220.0F)
            grid.AddColumn("status", "Status").WithWidth(140.0F)
            grid.AddColumn("owner", "Owner").WithWidth(220.0F)
            grid.AddColumn("notes", "Notes").WithWidth(240.0F)
            grid.AddRow(New Object() {"Inline editing", "Ready", "DataGrid", "Validated commit discipline"})
            grid.AddRow(New Object() {"Typed filter", "Ready", "DRAVOLIODataView", "Column-scoped filtering"})
            grid.AddRow(New Object() {"Column UX", "Ready", "Renderer", "Header indicators"})
            ' Every row's status is "Ready", so no row matches "Missing".
            grid.SetFilterText("status:Missing")
            layer.Add(grid)
        End Sub

        ''' <summary>
        ''' Builds a grid with a Boolean column, a Decimal column and empty cells, then edits one
        ''' score cell before capture.
        ''' </summary>
        Private Shared Sub BuildDataGridVisualStatesScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid visual states", "Boolean chips, empty placeholders, read-only and modified cells are real DataGrid states.")
            Dim grid As DRAVOLIODataGrid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 940.0F, 372.0F)
            grid.RowHeightDip = 32.0F
            grid.HeaderHeightDip = 38.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn As DRAVOLIODataGridColumn = grid.AddColumn("id", "ID").WithWidth(70.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("feature", "Feature").WithWidth(230.0F)

            Dim readyColumn As DRAVOLIODataGridColumn = grid.AddColumn("ready", "Ready").WithWidth(110.0F)
            readyColumn.ValueTypeCode = TypeCode.Boolean
            readyColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Center

            Dim scoreColumn As DRAVOLIODataGridColumn = grid.AddColumn("score", "Score").WithWidth(120.0F)
            scoreColumn.ValueTypeCode = TypeCode.Decimal
            scoreColumn.FormatString = "0.0"
            scoreColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right

            grid.AddColumn("notes", "Notes").WithWidth(320.0F)
            ' Score values are Decimal literals (D suffix), matching the Decimal column, and 64.25
            ' will appear as "64.3" under the "0.0" format.
            grid.AddRow(New Object() {1, "Boolean chip", True, 97.5D, "Ready value is rendered as a semantic chip"})
            grid.AddRow(New Object() {2, "Modified marker", False, 73.0D, "This row is edited before capture"})
            ' Row 3 passes Nothing for both score and notes, which gives the scene its empty
            ' cells.
            grid.AddRow(New Object() {3, "Empty placeholder", True, Nothing, Nothing})
            grid.AddRow(New Object() {4, "Read-only ID", False, 64.25D, "ID column paints read-only affordance"})

            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 3
            ' Column 3 is Score, so this edits the "Modified marker" row's score from 73.0 to
            ' 88.8, but only if the edit session opens.
            If grid.BeginCellEdit(1, 3) Then
                grid.CommitCellEdit(88.8D)
            End If
            layer.Add(grid)
        End Sub

        ''' <summary>
        ''' Fills a grid with 10,000 rows, then filters it to a short range and sorts that range in
        ''' descending order.
        ''' </summary>
        Private Shared Sub BuildDataGridLargeVirtualizedScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid large virtualized", "A 10k-row DataView proves projection, typed filtering, sorting, and shared virtualization.")
            Dim grid As DRAVOLIODataGrid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 980.0F, 404.0F)
            grid.RowHeightDip = 28.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim numberColumn As DRAVOLIODataGridColumn = grid.AddColumn("number", "Number").WithWidth(110.0F).ReadOnlyColumn()
            numberColumn.ValueTypeCode = TypeCode.Int32
            numberColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            grid.AddColumn("name", "Name").WithWidth(230.0F).CanResize = False
            grid.AddColumn("system", "System").WithWidth(220.0F)
            grid.AddColumn("status", "Status").WithWidth(140.0F)
            grid.AddColumn("notes", "Notes").WithWidth(260.0F)

            ' All 10,000 AddRow calls run inside the DataView's DeferRefresh scope. The Using
            ' block disposes the scope when the loop finishes or throws.
            Using scope = grid.DataView.DeferRefresh()
                For index As Integer = 0 To 9999
                    ' Numbers run from 0 to 9999 and names use five-digit padding, so row 42 is
                    ' "Item 00042". The system name uses index + 1, so row 0 gets "Virtualization"
                    ' (1 mod 7 is 1). Every fourth index, starting at 0, is "Review".
                    grid.AddRow(New Object() {index, "Item " & index.ToString("00000", CultureInfo.InvariantCulture), ResolveSystemName(index + 1), If(index Mod 4 = 0, "Review", "Ready"), "Virtualized row projection"})
                Next
            End Using

            ' The threshold covers exactly the numbers 9988 to 9999, the last twelve rows added.
            grid.SetFilterText("number>=9988")
            grid.SortByColumn("number", DRAVOLIODataGridSortDirection.Descending)
            grid.SelectedRowIndex = 2
            grid.SelectedColumnIndex = 1
            layer.Add(grid)
        End Sub

        ''' <summary>
        ''' Builds a seven-column grid with typed Decimal and Boolean columns, a status filter, a
        ''' descending progress sort and one edit.
        ''' </summary>
        Private Shared Sub BuildDataGridCommercialMatrixScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid commercial matrix", "RenleVel theme, DPI, formatting, sorting, filtering, editing, and wide cells are covered together.")
            Dim grid As DRAVOLIODataGrid = New DRAVOLIODataGrid().WithBounds(44.0F, 124.0F, 1000.0F, 414.0F)
            grid.RowHeightDip = 31.0F
            grid.HeaderHeightDip = 38.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn As DRAVOLIODataGridColumn = grid.AddColumn("id", "ID").WithWidth(72.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("feature", "Feature").WithWidth(230.0F)
            Dim progressColumn As DRAVOLIODataGridColumn = grid.AddColumn("progress", "Progress").WithWidth(130.0F)
            progressColumn.ValueTypeCode = TypeCode.Decimal
            progressColumn.FormatString = "0.0"
            progressColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            Dim activeColumn As DRAVOLIODataGridColumn = grid.AddColumn("active", "Active").WithWidth(110.0F)
            activeColumn.ValueTypeCode = TypeCode.Boolean
            activeColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Center
            grid.AddColumn("status", "Status").WithWidth(140.0F)
            grid.AddColumn("proof", "Proof").WithWidth(330.0F)
            grid.AddColumn("notes", "Notes").WithWidth(300.0F)

            ' The progress figures are Decimal literals. Row 3 is the only row whose status is
            ' "Review".
            grid.AddRow(New Object() {1, "Typed columns", 96.8D, True, "Ready", "numeric/date/boolean formatting", "No random renderer text path"})
            grid.AddRow(New Object() {2, "Filter/search", 92.5D, True, "Ready", "column-scoped parser/evaluator", "Friend-only filter plan"})
            grid.AddRow(New Object() {3, "Inline editing", 88.0D, False, "Review", "validation remains in edit session", "No WinForms editor"})
            grid.AddRow(New Object() {4, "Wide viewport", 94.1D, True, "Ready", "shared ScrollModel offset clamp", "No DataGrid scroll engine"})
            grid.AddRow(New Object() {5, "Virtualization", 98.0D, True, "Ready", "shared DRAVOLIOVirtualizedItemsSystem", "No offscreen-removal path"})

            ' The filter term keeps rows whose status column holds "Ready", and four of the five
            ' rows do.
            grid.SetFilterText("status:Ready")
            grid.SortByColumn("progress", DRAVOLIODataGridSortDirection.Descending)
            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 5
            ' Row 1 and column 2 is a Progress cell. The Decimal value is committed only if the
            ' edit session opens.
            If grid.BeginCellEdit(1, 2) Then
                grid.CommitCellEdit(99.2D)
            End If
            layer.Add(grid)
        End Sub

        ''' <summary>
        ''' Reuses the details list layout with three columns and four rows of literal text, with
        ''' the fourth row selected.
        ''' </summary>
        Private Shared Sub BuildProductSystemsScene(layer As ControlsLayer)
            AddTitle(layer, "Product systems snapshot", "Theme Studio, Localization, Motion, and verification facts shown in real DRAVOLIO rows.")
            Dim list As DRAVOLIOListView = DRAVOLIOListView.Create().WithDetailsView().StandaloneChrome().WithBounds(44.0F, 112.0F, 760.0F, 218.0F)
            list.AddColumn("Gateway", 210.0F)
            list.AddColumn("Snapshot value", 330.0F)
            list.AddColumn("Boundary", 160.0F)
            list.Add(DRAVOLIOListViewItem.Create("JalriRexStudio").WithSubItems(New String() {"Themes, materials, roles, contrast", "Public snapshot"}))
            list.Add(DRAVOLIOListViewItem.Create("DRAVOLIOLocalization").WithSubItems(New String() {"Cultures, RTL, formats, strings", "Public snapshot"}))
            list.Add(DRAVOLIOListViewItem.Create("DRAVOLIOMotionSystem").WithSubItems(New String() {"Tokens, timeline, reduced motion", "Public gateway"}))
            list.Add(DRAVOLIOListViewItem.Create("DRAVOLIORenderVerification").WithSubItems(New String() {"PNG baseline/current/diff assets", "Public snapshot"}))
            ' Index 3 is the fourth row, "DRAVOLIORenderVerification".
            list.SelectedIndex = 3
            layer.Add(list)
        End Sub

        ''' <summary>
        ''' Paints one explicit surface visual across the scene, then places labels over it and
        ''' three cards below. The consumer kind is chosen from StateKey.
        ''' </summary>
        Private Shared Sub BuildSurfaceMaterialProofScene(context As DRAVOLIORenderVerificationCaptureContext)
            If context Is Nothing Then Return

            Dim scenario As DRAVOLIORenderVerificationScenario = context.Scenario
            ' The consumer kind comes from StateKey, while the material key stays the same for
            ' every state.
            Dim consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind = ResolveSurfaceMaterialProofConsumer(scenario.StateKey)
            Dim materialKey As String = "surface.material.crystal-ice"

            AddTitle(context.Layer, "Surface visual runtime proof", "Official Render Verification catch-up for VisualSurface public material routes through the Surface Visual runtime.")

            ' The surface is inset 44 px on the left and right and covers y 142 to 292. For a 1000
            ' px wide scenario that is x 44 to 956.
            Dim surfaceBounds As New SkiaSharp.SKRect(44.0F, 142.0F, CSng(scenario.WidthPx - 44), 292.0F)
            ' Draws straight onto the canvas during the build callback. The consumer kind,
            ' material key and scenario DPI scale are passed in, and the remaining numeric and
            ' enum arguments are fixed.
            DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawExplicitSurfaceVisual(
                context.Canvas,
                context.ThemeContext,
                surfaceBounds,
                consumerKind,
                materialKey,
                scenario.DpiScale,
                20.0F,
                1.0F,
                DRAVOLIOSurfaceRole.Unknown,
                5,
                4,
                DRAVOLIOSurfaceFrameStrength.Level3,
                True)

            ' The heading shows the catalog's display name for the chosen consumer kind. It sits
            ' at y 168, inside the 142 to 292 surface band.
            Dim consumerLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumerKind)).WithBounds(70.0F, 168.0F, 720.0F, 30.0F)
            consumerLabel.LabelVariant = DRAVOLIOLabelVariant.Heading
            consumerLabel.TextRole = DRAVOLIOLabelTextRole.Primary
            consumerLabel.FontWeight = 700
            context.Layer.Add(consumerLabel)

            ' Shows the material key, the fixed route text and the raw StateKey. A null StateKey
            ' is joined in as empty text.
            Dim routeLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create("Material: " & materialKey & "  |  Route: DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual  |  State: " & scenario.StateKey).WithBounds(70.0F, 210.0F, 800.0F, 26.0F)
            routeLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            routeLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            context.Layer.Add(routeLabel)

            Dim boundaryLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create("Proof maps one runtime surface visual consumer + public gateway family to a registered RenderVerification scene.").WithBounds(70.0F, 250.0F, 800.0F, 26.0F)
            boundaryLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            boundaryLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            context.Layer.Add(boundaryLabel)

            ' The three cards sit at x 44, 306 and 568 with width 238, leaving a 24 px gap between
            ' them (44 + 238 = 282, and 306 - 282 = 24).
            AddSurfaceMaterialProofConsumerCard(context.Layer, "Consumer", consumerKind.ToString(), 44.0F, 324.0F, 238.0F)
            AddSurfaceMaterialProofConsumerCard(context.Layer, "Component key", scenario.ComponentKey, 306.0F, 324.0F, 238.0F)
            AddSurfaceMaterialProofConsumerCard(context.Layer, "Public proof", "gateway covered", 568.0F, 324.0F, 238.0F)
        End Sub

        ''' <summary>
        ''' Adds a caption and a bold value label, with the value 28 px below the caption. Nothing
        ''' is added when layer is Nothing.
        ''' </summary>
        Private Shared Sub AddSurfaceMaterialProofConsumerCard(layer As ControlsLayer, title As String, value As String, x As Single, y As Single, width As Single)
            If layer Is Nothing Then Return

            Dim titleLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(title).WithBounds(x, y, width, 22.0F)
            titleLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            titleLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(titleLabel)

            Dim valueLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(value).WithBounds(x, y + 28.0F, width, 28.0F)
            valueLabel.LabelVariant = DRAVOLIOLabelVariant.Body
            valueLabel.TextRole = DRAVOLIOLabelTextRole.Primary
            valueLabel.FontWeight = 700
            layer.Add(valueLabel)
        End Sub

        ''' <summary>
        ''' Maps a state key to a surface consumer kind. The key is trimmed and lowercased, so "
        ''' Toast-Crystal " gives ToastSurface.
        ''' </summary>
        Private Shared Function ResolveSurfaceMaterialProofConsumer(stateKey As String) As DRAVOLIOSurfaceTreatmentConsumerKind
            ' A null key becomes empty before Trim and ToLowerInvariant, so neither call is made
            ' on Nothing.
            Select Case (If(stateKey, String.Empty)).Trim().ToLowerInvariant()
                Case "background-crystal"
                    Return DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface
                Case "application-chrome-crystal"
                    Return DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                Case "panel-shell-crystal"
                    Return DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface
                Case "progress-crystal"
                    Return DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
                Case "card-crystal"
                    Return DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface
                Case "toast-crystal"
                    Return DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface
                Case "tooltip-crystal"
                    Return DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface
                Case "topbar-crystal"
                    Return DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface
                Case "toolbar-crystal"
                    Return DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface
                Case "groupbox-crystal"
                    Return DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                ' Unknown, empty or null keys fall back to BackgroundSurface, the same kind that
                ' "background-crystal" selects.
                Case Else
                    Return DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface
            End Select
        End Function

        ''' <summary>
        ''' Builds a table from the consumption audit: a summary row, a header row and up to 14 item
        ''' rows. A count label is added when the report has more items than were shown.
        ''' </summary>
        Private Shared Sub BuildResponsiveLayoutMatrixScene(layer As ControlsLayer, stateKey As String)
            If layer Is Nothing Then Return

            ' The audit runs each time this scene is built, and every label below reads from this
            ' one report.
            Dim report As DRAVOLIOResponsiveLayoutConsumptionReport = DRAVOLIOResponsiveLayoutConsumptionAuditor.AuditConsumption()
            Dim modeLabel As String = ResolveResponsiveMatrixModeLabel(stateKey)
            AddTitle(layer, "Responsive layout consumption", "SizeProfile + available bounds must reach the inner LayoutPlan/render path. Mode proof: " & modeLabel)
            AddResponsiveSummaryRow(layer, report, modeLabel)
            AddResponsiveMatrixHeader(layer)

            ' Item rows start at y 182, below the header row at 164, and each row is 24 px tall.
            Dim startY As Single = 182.0F
            Dim rowCount As Integer = 0
            For Each item As DRAVOLIOResponsiveLayoutConsumptionItem In report.Items
                ' Null entries are skipped without using a row slot, so they do not leave gaps.
                If item Is Nothing Then Continue For
                ' Stops at 14 rows, so the last possible row is at 182 + 13 × 24 = 494.
                If rowCount >= 14 Then Exit For
                AddResponsiveMatrixRow(layer, item, 44.0F, startY + rowCount * 24.0F, rowCount)
                rowCount += 1
            Next

            ' The comparison uses TotalItems, not the length of Items. If TotalItems is 20 and 14
            ' rows were drawn, the label reads "+ 6".
            If report.TotalItems > rowCount Then
                ' The label sits 10 px below the last drawn row. After 14 rows that is y 182 + 336
                ' + 10 = 528.
                Dim hiddenCountLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create("+ " & (report.TotalItems - rowCount).ToString(CultureInfo.InvariantCulture) & " additional responsive consumers are tracked by the audit.").WithBounds(44.0F, startY + rowCount * 24.0F + 10.0F, 820.0F, 24.0F)
                hiddenCountLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
                hiddenCountLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
                layer.Add(hiddenCountLabel)
            End If
        End Sub

        ''' <summary>
        ''' Lays out eight caption and value cells in one row at y 132. Their x offsets are chosen
        ''' so each cell ends before the next starts.
        ''' </summary>
        Private Shared Sub AddResponsiveSummaryRow(layer As ControlsLayer, report As DRAVOLIOResponsiveLayoutConsumptionReport, modeLabel As String)
            Dim x As Single = 44.0F
            AddResponsiveSummaryCell(layer, "Mode", modeLabel, x, 132.0F, 126.0F)
            AddResponsiveSummaryCell(layer, "Tracked", report.TotalItems.ToString(CultureInfo.InvariantCulture), x + 140.0F, 132.0F, 86.0F)
            AddResponsiveSummaryCell(layer, "Locked", report.LockedItems.ToString(CultureInfo.InvariantCulture), x + 238.0F, 132.0F, 86.0F)
            AddResponsiveSummaryCell(layer, "Proof", report.ProofOnlyItems.ToString(CultureInfo.InvariantCulture), x + 336.0F, 132.0F, 78.0F)
            ' "Review" is the sum of partial and pending items, so for example 3 partial and 2
            ' pending show as 5.
            AddResponsiveSummaryCell(layer, "Review", (report.PartialItems + report.PendingItems).ToString(CultureInfo.InvariantCulture), x + 426.0F, 132.0F, 82.0F)
            AddResponsiveSummaryCell(layer, "Profile", report.ProfileConsumerItems.ToString(CultureInfo.InvariantCulture), x + 520.0F, 132.0F, 82.0F)
            AddResponsiveSummaryCell(layer, "Tiny", report.TinyProtectedItems.ToString(CultureInfo.InvariantCulture), x + 614.0F, 132.0F, 68.0F)
            ' The gate shows "closed" only when the report says the lockdown is closed, and
            ' "review" otherwise.
            Dim gateText As String = If(report.IsClosedForResponsiveLockdown, "closed", "review")
            AddResponsiveSummaryCell(layer, "Gate", gateText, x + 694.0F, 132.0F, 84.0F)
        End Sub

        ''' <summary>
        ''' Adds a caption and a bold Subtitle value 18 px below it, both the given width.
        ''' </summary>
        Private Shared Sub AddResponsiveSummaryCell(layer As ControlsLayer, caption As String, value As String, x As Single, y As Single, width As Single)
            Dim captionLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(caption).WithBounds(x, y, width, 18.0F)
            captionLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            captionLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(captionLabel)

            Dim valueLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(value).WithBounds(x, y + 18.0F, width, 26.0F)
            valueLabel.LabelVariant = DRAVOLIOLabelVariant.Subtitle
            valueLabel.TextRole = DRAVOLIOLabelTextRole.Primary
            valueLabel.FontWeight = 700
            layer.Add(valueLabel)
        End Sub

        ''' <summary>
        ''' The header x positions match those of AddResponsiveMatrixRow when it is called with x =
        ''' 44. For example 44 + 178 = 222 for Family and 44 + 570 = 614 for Evidence.
        ''' </summary>
        Private Shared Sub AddResponsiveMatrixHeader(layer As ControlsLayer)
            AddResponsiveHeaderLabel(layer, "Component", 44.0F, 164.0F, 166.0F)
            AddResponsiveHeaderLabel(layer, "Family", 222.0F, 164.0F, 96.0F)
            AddResponsiveHeaderLabel(layer, "Status", 330.0F, 164.0F, 70.0F)
            AddResponsiveHeaderLabel(layer, "Plan", 412.0F, 164.0F, 56.0F)
            AddResponsiveHeaderLabel(layer, "Profile", 480.0F, 164.0F, 62.0F)
            AddResponsiveHeaderLabel(layer, "Tiny", 554.0F, 164.0F, 48.0F)
            AddResponsiveHeaderLabel(layer, "Evidence", 614.0F, 164.0F, 290.0F)
        End Sub

        ''' <summary>
        ''' Adds one bold caption label, 20 px tall, for a column header.
        ''' </summary>
        Private Shared Sub AddResponsiveHeaderLabel(layer As ControlsLayer, text As String, x As Single, y As Single, width As Single)
            Dim label As DRAVOLIOLabel = DRAVOLIOLabel.Create(text).WithBounds(x, y, width, 20.0F)
            label.LabelVariant = DRAVOLIOLabelVariant.Caption
            label.TextRole = DRAVOLIOLabelTextRole.Secondary
            label.FontWeight = 700
            layer.Add(label)
        End Sub

        ''' <summary>
        ''' Lays out one audit item across seven cells, with offsets relative to x so the columns
        ''' line up with the header. Only the component name is drawn in the strong style.
        ''' </summary>
        Private Shared Sub AddResponsiveMatrixRow(layer As ControlsLayer, item As DRAVOLIOResponsiveLayoutConsumptionItem, x As Single, y As Single, index As Integer)
            AddResponsiveCell(layer, item.ComponentName, x, y, 166.0F, True)
            AddResponsiveCell(layer, item.Kind.ToString(), x + 178.0F, y, 96.0F, False)
            AddResponsiveCell(layer, item.Status.ToString(), x + 286.0F, y, 70.0F, False)
            AddResponsiveCell(layer, If(item.HasLayoutPlan, "yes", "inline"), x + 368.0F, y, 56.0F, False)
            AddResponsiveCell(layer, If(item.UsesResponsiveProfile, "yes", "no"), x + 436.0F, y, 62.0F, False)
            AddResponsiveCell(layer, If(item.ProtectsTinyBounds, "yes", "no"), x + 510.0F, y, 48.0F, False)
            AddResponsiveCell(layer, ShortenResponsiveEvidence(item.Evidence), x + 570.0F, y, 290.0F, False)
        End Sub

        ''' <summary>
        ''' A null text becomes empty. Strong cells use the CardTitle variant, the Primary role and
        ''' weight 700, and the others use SectionTitle with Secondary.
        ''' </summary>
        Private Shared Sub AddResponsiveCell(layer As ControlsLayer, text As String, x As Single, y As Single, width As Single, strong As Boolean)
            Dim label As DRAVOLIOLabel = DRAVOLIOLabel.Create(If(text, String.Empty)).WithBounds(x, y, width, 22.0F)
            label.LabelVariant = If(strong, DRAVOLIOLabelVariant.CardTitle, DRAVOLIOLabelVariant.SectionTitle)
            label.TextRole = If(strong, DRAVOLIOLabelTextRole.Primary, DRAVOLIOLabelTextRole.Secondary)
            If strong Then label.FontWeight = 700
            layer.Add(label)
        End Sub

        ''' <summary>
        ''' Maps a trimmed, lowercased state key to the mode label. Any other key, including null or
        ''' empty, gives the generic "Responsive matrix".
        ''' </summary>
        Private Shared Function ResolveResponsiveMatrixModeLabel(stateKey As String) As String
            Select Case (If(stateKey, String.Empty)).Trim().ToLowerInvariant()
                Case "full"
                    Return "Full / default profile"
                Case "compact"
                    Return "Compact profile"
                Case "minimal"
                    Return "Minimal available bounds"
                Case "collapsed"
                    Return "Collapsed / tiny guard"
                Case Else
                    Return "Responsive matrix"
            End Select
        End Function

        ''' <summary>
        ''' Trims the evidence text and caps it at 58 characters by ending it with a single
        ''' ellipsis.
        ''' </summary>
        Private Shared Function ShortenResponsiveEvidence(value As String) As String
            Dim normalized As String = (If(value, String.Empty)).Trim()
            ' Text of 58 characters or fewer is returned trimmed but otherwise unchanged.
            If normalized.Length <= 58 Then Return normalized
            ' Longer text keeps 57 characters plus the ellipsis, so a 70-character string becomes
            ' exactly 58 characters.
            Return normalized.Substring(0, 57) & "…"
        End Function

        ''' <summary>
        ''' Adds the scene title at y 74 and its caption subtitle at y 100. These sit directly below
        ''' the page header rule at y 66, and most scenes call this first.
        ''' </summary>
        Private Shared Sub AddTitle(layer As ControlsLayer, title As String, subtitle As String)
            Dim titleLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(title).WithBounds(44.0F, 74.0F, 760.0F, 28.0F)
            titleLabel.LabelVariant = DRAVOLIOLabelVariant.Heading
            titleLabel.TextRole = DRAVOLIOLabelTextRole.Primary
            layer.Add(titleLabel)

            Dim subtitleLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(subtitle).WithBounds(44.0F, 100.0F, 790.0F, 22.0F)
            subtitleLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            subtitleLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(subtitleLabel)
        End Sub

        ''' <summary>
        ''' Picks a system name by index mod 7, so values repeat every seven indexes. For example 9
        ''' and 16 both give "DataGrid".
        ''' </summary>
        Private Shared Function ResolveSystemName(index As Integer) As String
            ' Visual Basic Mod keeps the sign of the dividend, so a negative index gives a
            ' negative remainder and falls to Case Else ("TopBar"). Callers here pass 1 or more.
            Select Case index Mod 7
                Case 0 : Return "Render Verification"
                Case 1 : Return "Virtualization"
                Case 2 : Return "DataGrid"
                Case 3 : Return "Theme Studio"
                Case 4 : Return "Localization"
                Case 5 : Return "FileExplorer"
                Case Else : Return "TopBar"
            End Select
        End Function

        Private Shared Function CreateTinyPreviewBitmap() As SkiaSharp.SKBitmap
            Dim bitmap As New SkiaSharp.SKBitmap(240, 140, False)
            Using canvas As New SkiaSharp.SKCanvas(bitmap)
                canvas.Clear(New SkiaSharp.SKColor(248, 251, 255))
                Using paint As New SkiaSharp.SKPaint() With {.IsAntialias = True}
                    paint.Color = New SkiaSharp.SKColor(54, 104, 224)
                    paint.Style = SkiaSharp.SKPaintStyle.Fill
                    canvas.DrawRoundRect(New SkiaSharp.SKRect(24.0F, 24.0F, 216.0F, 116.0F), 18.0F, 18.0F, paint)
                    paint.Color = SkiaSharp.SKColors.White
                    paint.TextSize = 22.0F
                    paint.Typeface = SkiaSharp.SKTypeface.FromFamilyName("Segoe UI", New SkiaSharp.SKFontStyle(700, 5, SkiaSharp.SKFontStyleSlant.Upright))
                    canvas.DrawText("DRAVOLIO", 92.0F, 80.0F, paint)
                End Using
            End Using
            Return bitmap
        End Function

        ''' <summary>
        ''' Draws a 96 x 72 tile image: a light background, a rounded block in the given color, and
        ''' a translucent white disc centered on that block.
        ''' </summary>
        Private Shared Function CreateTileBitmap(color As SkiaSharp.SKColor) As SkiaSharp.SKBitmap
            Dim bitmap As New SkiaSharp.SKBitmap(96, 72, False)
            Using canvas As New SkiaSharp.SKCanvas(bitmap)
                canvas.Clear(New SkiaSharp.SKColor(247, 250, 254))
                Using paint As New SkiaSharp.SKPaint() With {.IsAntialias = True}
                    paint.Color = color
                    paint.Style = SkiaSharp.SKPaintStyle.Fill
                    ' The rectangle from 14 to 82 across and 12 to 60 down has its center at (48,
                    ' 36), the same point where the circle is drawn.
                    canvas.DrawRoundRect(New SkiaSharp.SKRect(14.0F, 12.0F, 82.0F, 60.0F), 14.0F, 14.0F, paint)
                    paint.Color = New SkiaSharp.SKColor(255, 255, 255, 180)
                    ' The alpha of 180 lets the tile color show through the disc.
                    canvas.DrawCircle(48.0F, 36.0F, 14.0F, paint)
                End Using
            End Using
            Return bitmap
        End Function

        ''' <summary>
        ''' Reads descriptor fields from the scenario's "Key=value" tags with fallbacks, then shows
        ''' them as a title, badges and labelled rows. Nothing is added if either argument is
        ''' Nothing.
        ''' </summary>
        Private Shared Sub BuildComponentDescriptorProofScene(layer As ControlsLayer, scenario As DRAVOLIORenderVerificationScenario)
            If layer Is Nothing OrElse scenario Is Nothing Then Return

            ' The fallback type name is the DisplayName with "Component proof:" removed and
            ' trimmed. Replace is case-sensitive, so "Component proof: DRAVOLIOButton" becomes
            ' "DRAVOLIOButton".
            Dim typeName As String = ResolveScenarioTag(scenario, "Type", scenario.DisplayName.Replace("Component proof:", String.Empty).Trim())
            Dim categoryName As String = ResolveScenarioTag(scenario, "Category", "Component")
            Dim routeName As String = ResolveScenarioTag(scenario, "Route", "DescriptorProof")
            ' Without a VisualRoute tag, the route shows as the component key and the state key
            ' joined by " / ".
            Dim visualRoute As String = ResolveScenarioTag(scenario, "VisualRoute", scenario.ComponentKey & " / " & scenario.StateKey)
            Dim controlKind As String = ResolveScenarioTag(scenario, "ControlKind", "not declared")
            Dim surfaceFamily As String = ResolveScenarioTag(scenario, "SurfaceFamily", "None")
            Dim materialRole As String = ResolveScenarioTag(scenario, "MaterialRole", "None")
            Dim interactionRole As String = ResolveScenarioTag(scenario, "InteractionRole", "Passive")
            Dim inputRole As String = ResolveScenarioTag(scenario, "InputRole", "Passive")
            Dim focusRole As String = ResolveScenarioTag(scenario, "FocusRole", "NotFocusable")

            ' FullName falls back to the resolved type name, so without that tag the full-name
            ' line repeats the title.
            Dim fullName As String = ResolveScenarioTag(scenario, "FullName", typeName)
            AddTitle(layer, "Component descriptor proof", "One official PNG row per DRAVOLIOComponentRegistry descriptor; Showcase only consumes this generated evidence.")

            Dim titleLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(typeName).WithBounds(44.0F, 138.0F, 560.0F, 34.0F)
            titleLabel.LabelVariant = DRAVOLIOLabelVariant.Heading
            titleLabel.TextRole = DRAVOLIOLabelTextRole.Primary
            layer.Add(titleLabel)

            Dim fullNameLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(TrimForDisplay(fullName, 118)).WithBounds(44.0F, 172.0F, 792.0F, 24.0F)
            fullNameLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            fullNameLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(fullNameLabel)

            ' Only the category badge's tone comes from its text. The route badge is always Info
            ' and the fixed "scenario" badge is always Neutral.
            AddDescriptorBadge(layer, categoryName, ResolveDescriptorBadgeTone(categoryName), 44.0F, 210.0F, 158.0F, 30.0F)
            AddDescriptorBadge(layer, routeName, DRAVOLIOToastTone.Info, 214.0F, 210.0F, 184.0F, 30.0F)
            AddDescriptorBadge(layer, "scenario", DRAVOLIOToastTone.Neutral, 410.0F, 210.0F, 116.0F, 30.0F)

            AddDescriptorProofRow(layer, "Representative visual route", visualRoute, 44.0F, 262.0F, 792.0F)
            AddDescriptorProofRow(layer, "Control kind", controlKind, 44.0F, 300.0F, 358.0F)
            AddDescriptorProofRow(layer, "Surface family", surfaceFamily, 444.0F, 300.0F, 392.0F)
            AddDescriptorProofRow(layer, "Material role", materialRole, 44.0F, 338.0F, 244.0F)
            AddDescriptorProofRow(layer, "Interaction", interactionRole, 316.0F, 338.0F, 244.0F)
            AddDescriptorProofRow(layer, "Input / focus", inputRole & " / " & focusRole, 588.0F, 338.0F, 248.0F)
        End Sub

        ''' <summary>
        ''' Converts x, y, width and height into the left, top, right, bottom rectangle that
        ''' BoundsLogical takes. For example 44, 210, 158, 30 gives 44, 210, 202, 240.
        ''' </summary>
        Private Shared Sub AddDescriptorBadge(layer As ControlsLayer, text As String, tone As DRAVOLIOToastTone, x As Single, y As Single, width As Single, height As Single)
            Dim badge As DRAVOLIOBadge = DRAVOLIOBadge.Create(text, tone)
            ' The bounds are assigned directly to the property here, not set through a chained
            ' WithBounds call.
            badge.BoundsLogical = New SkiaSharp.SKRect(x, y, x + width, y + height)
            layer.Add(badge)
        End Sub

        ''' <summary>
        ''' Adds a caption and, 17 px below it, a value label cut to 96 characters. Together they
        ''' form one row of the descriptor sheet.
        ''' </summary>
        Private Shared Sub AddDescriptorProofRow(layer As ControlsLayer, labelText As String, valueText As String, x As Single, y As Single, width As Single)
            Dim captionLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(labelText).WithBounds(x, y, width, 18.0F)
            captionLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            captionLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(captionLabel)

            ' TrimForDisplay caps the value at 96 characters, so long routes or names end with an
            ' ellipsis instead of running past the row.
            Dim valueLabel As DRAVOLIOLabel = DRAVOLIOLabel.Create(TrimForDisplay(valueText, 96)).WithBounds(x, y + 17.0F, width, 24.0F)
            valueLabel.LabelVariant = DRAVOLIOLabelVariant.Body
            valueLabel.TextRole = DRAVOLIOLabelTextRole.Primary
            layer.Add(valueLabel)
        End Sub

        ''' <summary>
        ''' Chooses a badge tone from words in the category, ignoring case. The checks run in order,
        ''' so a category containing both "Control" and "Surface" gets Success.
        ''' </summary>
        Private Shared Function ResolveDescriptorBadgeTone(categoryName As String) As DRAVOLIOToastTone
            Dim normalized As String = If(categoryName, String.Empty)
            ' A null category becomes empty and matches no check, so it ends at Neutral.
            If normalized.IndexOf("Control", StringComparison.OrdinalIgnoreCase) >= 0 Then Return DRAVOLIOToastTone.Success
            If normalized.IndexOf("Surface", StringComparison.OrdinalIgnoreCase) >= 0 Then Return DRAVOLIOToastTone.Info
            If normalized.IndexOf("Float", StringComparison.OrdinalIgnoreCase) >= 0 OrElse normalized.IndexOf("Popup", StringComparison.OrdinalIgnoreCase) >= 0 OrElse normalized.IndexOf("Overlay", StringComparison.OrdinalIgnoreCase) >= 0 Then Return DRAVOLIOToastTone.Warning
            Return DRAVOLIOToastTone.Neutral
        End Function

        ''' <summary>
        ''' Returns the trimmed value of the first tag of the form "key=value" whose value is not
        ''' empty, ignoring case. If no tag qualifies, it returns the fallback, with null turned
        ''' into an empty string.
        ''' </summary>
        Private Shared Function ResolveScenarioTag(scenario As DRAVOLIORenderVerificationScenario, key As String, fallback As String) As String
            ' A missing scenario or Tags collection skips the search and goes straight to the
            ' fallback.
            If scenario Is Nothing OrElse scenario.Tags Is Nothing Then Return If(fallback, String.Empty)

            ' The "=" is part of the prefix, so key "Type" matches "type=Foo" but not
            ' "TypeName=Foo".
            Dim prefix As String = (If(key, String.Empty)).Trim() & "="
            For Each tag As String In scenario.Tags
                If Not String.IsNullOrWhiteSpace(tag) AndAlso tag.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                    ' Surrounding spaces are removed from the value, so "Category= Control " gives
                    ' "Control".
                    Dim value As String = tag.Substring(prefix.Length).Trim()
                    ' A tag with an empty value, such as "Route=", is passed over, and the loop
                    ' keeps looking in later tags.
                    If value.Length > 0 Then Return value
                End If
            Next

            Return If(fallback, String.Empty)
        End Function

        ''' <summary>
        ''' Trims the value and caps it at maxLength, adding an ellipsis when there is room for one.
        ''' </summary>
        Private Shared Function TrimForDisplay(value As String, maxLength As Integer) As String
            Dim normalized As String = (If(value, String.Empty)).Trim()
            ' A zero or negative maxLength turns the cap off, and the trimmed text is returned
            ' whole.
            If maxLength <= 0 OrElse normalized.Length <= maxLength Then Return normalized
            ' For limits of 1 to 3 the text is cut without an ellipsis.
            If maxLength <= 3 Then Return normalized.Substring(0, maxLength)
            ' Keeps maxLength - 1 characters, removes trailing spaces, then adds the ellipsis, so
            ' the result is never longer than maxLength. With 96, a 120-character value becomes 95
            ' characters plus the ellipsis.
            Return normalized.Substring(0, maxLength - 1).TrimEnd() & "…"
        End Function


        ''' <summary>
        ''' Paints the page header: a bold fixed title, the scenario's display name beneath it, and
        ''' a separator rule. One paint is reused, with its color, size and typeface changed between
        ''' draws.
        ''' </summary>
        Private Shared Sub DrawSceneHeader(canvas As SkiaSharp.SKCanvas, scenario As DRAVOLIORenderVerificationScenario)
            Using paint As New SkiaSharp.SKPaint() With {.IsAntialias = True}
                paint.Color = HeaderInk
                paint.TextSize = 20.0F
                paint.Typeface = SkiaSharp.SKTypeface.FromFamilyName("Segoe UI", New SkiaSharp.SKFontStyle(700, 5, SkiaSharp.SKFontStyleSlant.Upright))
                ' The bold title baseline is at y 36, the display name at 58 and the rule at 66.
                ' Scene content starts at y 74.
                canvas.DrawText("ZenleNor Render Verification", 32.0F, 36.0F, paint)
                paint.Color = CaptionInk
                paint.TextSize = 12.0F
                paint.Typeface = SkiaSharp.SKTypeface.FromFamilyName("Segoe UI")
                canvas.DrawText(scenario.DisplayName, 32.0F, 58.0F, paint)
                paint.Color = RuleColor
                paint.StrokeWidth = 1.0F
                ' The rule runs from x 32 to WidthPx - 32, the same margins used by the top bar
                ' and by the right end of the footer.
                canvas.DrawLine(32.0F, 66.0F, CSng(scenario.WidthPx - 32), 66.0F, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Checks for a tag equal to value as a whole, ignoring case. This differs from
        ''' ResolveScenarioTag, which matches a "key=" prefix.
        ''' </summary>
        Private Shared Function HasScenarioTag(scenario As DRAVOLIORenderVerificationScenario, value As String) As Boolean
            If scenario Is Nothing OrElse scenario.Tags Is Nothing Then Return False

            For Each tag As String In scenario.Tags
                If String.Equals(tag, value, StringComparison.OrdinalIgnoreCase) Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Paints the footer on the after-layer canvas: the scenario Id on the left and a source
        ''' line right-aligned on the same baseline, 20 px above the bottom edge.
        ''' </summary>
        Private Shared Sub DrawSceneFooter(canvas As SkiaSharp.SKCanvas, scenario As DRAVOLIORenderVerificationScenario)
            Using paint As New SkiaSharp.SKPaint() With {.IsAntialias = True}
                paint.Color = CaptionInk
                paint.TextSize = 11.0F
                paint.Typeface = SkiaSharp.SKTypeface.FromFamilyName("Segoe UI")
                ' The baseline is HeightPx - 20, so for a 600 px tall scenario both footer texts
                ' sit at y 580.
                canvas.DrawText(scenario.Id, 32.0F, CSng(scenario.HeightPx - 20), paint)
                ' Scenarios tagged "DescriptorProof" get the descriptor wording. Every other
                ' scenario gets the control-capture wording.
                Dim source As String = If(HasScenarioTag(scenario, "DescriptorProof"), "DRAVOLIOComponentRegistry descriptor proof", "real ZenleNor control capture")
                Dim width As Single = paint.MeasureText(source)
                ' The text is right-aligned by measuring it first. For a 1000 px wide scenario and
                ' a 200 px wide text it starts at 968 - 200 = 768 and ends at the header rule's
                ' right edge.
                canvas.DrawText(source, CSng(scenario.WidthPx - 32) - width, CSng(scenario.HeightPx - 20), paint)
            End Using
        End Sub
    End Class

End Namespace
