' Turns a component descriptor into a capture plan and then into a render-verification scenario.
' CreatePlan sorts the type name into a visual family through ordered substring matches and
' records that family and the descriptor's roles as tags. It then gives every plan the same
' descriptor-proof key, "descriptor" state and 900 by 420 size. The scenario id joins a cleaned
' type name with a hash of the full name, so it stays the same across runs.
Option Explicit On
Option Strict On

Namespace ZenleNor.Verification
''' <summary>
''' Creates complete render-proof capture plans for module component descriptors.
''' </summary>
Friend NotInheritable Class DRAVOLIORenderVerificationDescriptorScenarioPlanner

    Friend Const TargetId As String = "component-descriptor-visual-proof"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing whenever CreatePlan does; otherwise the plan's fields go in with the fixed
    ''' literals "default" and 1.0F, so every scenario built here carries that same pair.
    ''' </summary>
    Friend Shared Function CreateScenario(descriptor As Architecture.DRAVOLIOComponentDescriptor) As DRAVOLIORenderVerificationScenario
        Dim plan = CreatePlan(descriptor)
        If plan Is Nothing Then Return Nothing

        Return New DRAVOLIORenderVerificationScenario(
            plan.ScenarioId,
            plan.ComponentKey,
            plan.DisplayName,
            plan.StateKey,
            "default",
            1.0F,
            plan.WidthPx,
            plan.HeightPx,
            plan.Tags)
    End Function

    ''' <summary>
    ''' Matching uses only the short type name, case-insensitively, and the first branch that
    ''' matches wins, so branch order decides the route.
    ''' </summary>
    Friend Shared Function CreatePlan(descriptor As Architecture.DRAVOLIOComponentDescriptor) As DRAVOLIORenderVerificationDescriptorScenarioPlan
        If descriptor Is Nothing OrElse descriptor.ComponentType Is Nothing Then Return Nothing

        Dim typeName = descriptor.ComponentType.Name
        ' FullName is Nothing for generic type parameters, and the short name then stands in for
        ' it in the tag and the hash.
        Dim typeFullName = If(descriptor.ComponentType.FullName, typeName)
        Dim controlKind = If(descriptor.ControlKind.HasValue, descriptor.ControlKind.Value.ToString(), String.Empty)
        Dim surfaceFamily = descriptor.SurfaceFamily.ToString()
        Dim categoryName = descriptor.Category.ToString()

        ' These defaults stay for a name that no branch matches; the sizes set inside the branches
        ' are overwritten after the chain.
        Dim routeKey = "DescriptorProof"
        Dim visualComponentKey = "DRAVOLIOProductSystems"
        Dim visualStateKey = "snapshot"
        Dim defaultWidth = 900
        Dim defaultHeight = 420

        ' Excluding "RadioButton" sends radio buttons on to the choice branch; "SplitButton" stops
        ' here, before the later "Split" layout test can see it.
        If ContainsAny(typeName, "Button", "SplitButton", "GlyphButton") AndAlso Not ContainsAny(typeName, "RadioButton") Then
            visualComponentKey = "DRAVOLIOButton" : visualStateKey = "variants" : routeKey = "ButtonFamily" : defaultWidth = 900 : defaultHeight = 380

        ElseIf ContainsAny(typeName, "CheckBox", "RadioButton", "ToggleSwitch") Then
            visualComponentKey = "DRAVOLIOChoiceControls" : visualStateKey = "choice" : routeKey = "ChoiceFamily" : defaultWidth = 900 : defaultHeight = 380

        ElseIf ContainsAny(typeName, "TextBox", "PasswordTextBox", "SearchTextBox", "NumericTextBox", "MultilineTextBox") AndAlso Not ContainsAny(typeName, "PathTextBox") Then
            visualComponentKey = "DRAVOLIOTextInputs" : visualStateKey = "inputs" : routeKey = "TextInputFamily" : defaultWidth = 900 : defaultHeight = 420

        ElseIf ContainsAny(typeName, "PathTextBox", "ColorPicker", "Validation", "DatePicker", "TimePicker", "Calendar") Then
            visualComponentKey = "DRAVOLIOAdvancedInputs" : visualStateKey = "advanced-inputs" : routeKey = "AdvancedInputFamily" : defaultWidth = 940 : defaultHeight = 440

        ElseIf ContainsAny(typeName, "Segmented", "SelectorItem", "TabControl") Then
            visualComponentKey = "DRAVOLIOSelectors" : visualStateKey = "selectors" : routeKey = "SelectorFamily" : defaultWidth = 900 : defaultHeight = 360

        ElseIf ContainsAny(typeName, "ProgressBar", "OperationProgress") Then
            visualComponentKey = "DRAVOLIOProgress" : visualStateKey = "feedback" : routeKey = "ProgressFamily" : defaultWidth = 900 : defaultHeight = 360

        ElseIf ContainsAny(typeName, "Toolbar", "PathDisplay") Then
            visualComponentKey = "DRAVOLIOToolbar" : visualStateKey = "navigation" : routeKey = "ToolbarFamily" : defaultWidth = 900 : defaultHeight = 340

        ElseIf ContainsAny(typeName, "TopBar") Then
            visualComponentKey = "DRAVOLIOTopBar" : visualStateKey = "standard" : routeKey = "ShellFamily" : defaultWidth = 900 : defaultHeight = 320

        ElseIf ContainsAny(typeName, "ListRow", "ListView") Then
            visualComponentKey = "DRAVOLIOListView" : visualStateKey = "details" : routeKey = "ListViewFamily" : defaultWidth = 900 : defaultHeight = 380

        ElseIf ContainsAny(typeName, "ListBox") Then
            visualComponentKey = "DRAVOLIOListBox" : visualStateKey = "listbox" : routeKey = "ListBoxFamily" : defaultWidth = 900 : defaultHeight = 380

        ElseIf ContainsAny(typeName, "TreeRow", "TreeView") Then
            visualComponentKey = "DRAVOLIOTreeView" : visualStateKey = "tree" : routeKey = "TreeFamily" : defaultWidth = 900 : defaultHeight = 380

        ElseIf ContainsAny(typeName, "TileItem", "TileBox") Then
            visualComponentKey = "DRAVOLIOTileBox" : visualStateKey = "tiles" : routeKey = "TileFamily" : defaultWidth = 900 : defaultHeight = 420

        ElseIf ContainsAny(typeName, "FileExplorer", "FileBrowser") Then
            visualComponentKey = "DRAVOLIOFileExplorer" : visualStateKey = "details" : routeKey = "FileExplorerFamily" : defaultWidth = 980 : defaultHeight = 520

        ElseIf ContainsAny(typeName, "FilePicker") Then
            visualComponentKey = "DRAVOLIOFilePicker" : visualStateKey = "open-file" : routeKey = "FilePickerFamily" : defaultWidth = 980 : defaultHeight = 560

        ElseIf ContainsAny(typeName, "Tooltip") Then
            visualComponentKey = "DRAVOLIOTooltip" : visualStateKey = "hover" : routeKey = "TooltipFamily" : defaultWidth = 900 : defaultHeight = 360

        ElseIf ContainsAny(typeName, "GroupBox") Then
            visualComponentKey = "DRAVOLIOSurfaceMaterialProof" : visualStateKey = "groupbox-crystal" : routeKey = "SurfaceMaterialFamily" : defaultWidth = 980 : defaultHeight = 430

        ElseIf ContainsAny(typeName, "PanelShell") Then
            visualComponentKey = "DRAVOLIOSurfaceMaterialProof" : visualStateKey = "panel-shell-crystal" : routeKey = "SurfaceMaterialFamily" : defaultWidth = 980 : defaultHeight = 430

        ElseIf ContainsAny(typeName, "Card") Then
            visualComponentKey = "DRAVOLIOSurfaceMaterialProof" : visualStateKey = "card-crystal" : routeKey = "SurfaceMaterialFamily" : defaultWidth = 980 : defaultHeight = 430

        ElseIf ContainsAny(typeName, "Surface") OrElse descriptor.Category = Architecture.DRAVOLIOComponentCategory.InternalSurface Then
            visualComponentKey = "DRAVOLIOSurfaceMaterialProof" : visualStateKey = ResolveSurfaceMaterialState(surfaceFamily, typeName) : routeKey = "SurfaceMaterialFamily" : defaultWidth = 980 : defaultHeight = 430

        ElseIf ContainsAny(typeName, "DataGrid") Then
            visualComponentKey = "DRAVOLIODataGrid" : visualStateKey = "core" : routeKey = "DataGridFamily" : defaultWidth = 900 : defaultHeight = 430

        ElseIf ContainsAny(typeName, "Scroll", "Layout", "Split") Then
            visualComponentKey = "DRAVOLIOResponsiveLayoutMatrix" : visualStateKey = "full" : routeKey = "ResponsiveLayoutFamily" : defaultWidth = 940 : defaultHeight = 560

        ElseIf ContainsAny(typeName,
                           "DropDown", "ContextMenu", "MessageBox", "Toast", "Popover",
                           "Drawer", "Float", "Contract") Then
            visualComponentKey = "DRAVOLIOProductSystems" : visualStateKey = "snapshot" : routeKey = "ProductSystemsFamily" : defaultWidth = 900 : defaultHeight = 380

        ElseIf ContainsAny(typeName,
                           "Badge", "StatusBanner", "Notification", "Callout", "EmptyState", "Skeleton",
                           "Avatar", "Timeline", "Rating", "Title", "Label") Then
            visualComponentKey = "MelneZaStates" : visualStateKey = "states" : routeKey = "InteractionStateFamily" : defaultWidth = 900 : defaultHeight = 380

        ElseIf ContainsAny(typeName,
                           "Chart", "PropertyGrid", "MetricCard", "Pivot", "TreeGrid", "Menu", "CommandPalette",
                           "Navigation", "Breadcrumb", "Pagination", "Rail", "AppLayout", "Dashboard",
                           "MasterDetail", "Carousel", "Kanban", "Agenda", "TransferList", "Filter",
                           "ImageViewer", "FileDropZone", "DataForm", "AppliedFilters", "TagInput",
                           "Slider", "Expander", "Accordion", "Stepper", "Wizard", "SidePanel") Then
            visualComponentKey = "DRAVOLIOProductSystems" : visualStateKey = "snapshot" : routeKey = "ProductSystemFamily" : defaultWidth = 900 : defaultHeight = 420
        End If

        ' The family key, state and size chosen above survive only in the Route and VisualRoute
        ' tags; the plan itself always gets the descriptor-proof key, "descriptor" state and 900
        ' by 420.
        Dim componentId = visualComponentKey
        Dim stateId = visualStateKey
        visualComponentKey = "DRAVOLIOComponentDescriptorProof"
        visualStateKey = "descriptor"
        defaultWidth = 900
        defaultHeight = 420

        ' For example, a type named "My_Button" gives "component-proof-my-button-" followed by the
        ' eight-hex-digit hash of its full name, so the namespace also shapes the id.
        Dim scenarioId = "component-proof-" & SanitizeId(typeName, 52) & "-" & StableHash(typeFullName)
        ' The last two entries are the bare descriptor-proof key and state, with no "Name="
        ' prefix.
        Dim tags = New List(Of String) From {
            "DescriptorProof",
            "Category=" & categoryName,
            "Route=" & routeKey,
            "Type=" & typeName,
            "FullName=" & typeFullName,
            "VisualRoute=" & componentId & " / " & stateId,
            "MaterialRole=" & descriptor.MaterialRole.ToString(),
            "InteractionRole=" & descriptor.InteractionRole.ToString(),
            "InputRole=" & descriptor.InputRole.ToString(),
            "FocusRole=" & descriptor.FocusRole.ToString(),
            visualComponentKey, visualStateKey
        }

        ' A missing ControlKind became an empty string above, so its tag is left out rather than
        ' written as "ControlKind=".
        If Not String.IsNullOrWhiteSpace(controlKind) Then tags.Add("ControlKind=" & controlKind)
        If Not String.IsNullOrWhiteSpace(surfaceFamily) Then tags.Add("SurfaceFamily=" & surfaceFamily)

        Return New DRAVOLIORenderVerificationDescriptorScenarioPlan(
            TargetId,
            scenarioId,
            visualComponentKey,
            visualStateKey,
            "Component proof: " & typeName,
            defaultWidth,
            defaultHeight,
            tags)
    End Function


    ''' <summary>
    ''' Tests the surface family and the type name in a fixed order and returns the first state that
    ''' matches, so "ApplicationPanel" gives "application-chrome-crystal". The last test looks for
    ''' "Group" in the family but the full "GroupBox" in the name. Anything left unmatched gets
    ''' "background-crystal".
    ''' </summary>
    Private Shared Function ResolveSurfaceMaterialState(surfaceFamily As String, typeName As String) As String
        If ContainsAny(surfaceFamily, "Application") OrElse ContainsAny(typeName, "Application") Then Return "application-chrome-crystal"
        If ContainsAny(surfaceFamily, "Panel") OrElse ContainsAny(typeName, "Panel") Then Return "panel-shell-crystal"
        If ContainsAny(surfaceFamily, "Progress") OrElse ContainsAny(typeName, "Progress") Then Return "progress-crystal"
        If ContainsAny(surfaceFamily, "Card") OrElse ContainsAny(typeName, "Card") Then Return "card-crystal"
        If ContainsAny(surfaceFamily, "Toast") OrElse ContainsAny(typeName, "Toast") Then Return "toast-crystal"
        If ContainsAny(surfaceFamily, "Tooltip") OrElse ContainsAny(typeName, "Tooltip") Then Return "tooltip-crystal"
        If ContainsAny(surfaceFamily, "TopBar") OrElse ContainsAny(typeName, "TopBar") Then Return "topbar-crystal"
        If ContainsAny(surfaceFamily, "Toolbar") OrElse ContainsAny(typeName, "Toolbar") Then Return "toolbar-crystal"
        If ContainsAny(surfaceFamily, "Group") OrElse ContainsAny(typeName, "GroupBox") Then Return "groupbox-crystal"
        Return "background-crystal"
    End Function

    ''' <summary>
    ''' Case-insensitive substring test with a null value treated as empty. Blank fragments are
    ''' skipped because IndexOf with an empty fragment would return 0 and make every value match.
    ''' </summary>
    Private Shared Function ContainsAny(value As String, ParamArray fragments() As String) As Boolean
        Dim text = If(value, String.Empty)
        If fragments Is Nothing Then Return False

        For Each fragment As String In fragments
            If Not String.IsNullOrWhiteSpace(fragment) AndAlso
               text.IndexOf(fragment, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Keeps letters and digits in lower case, turns "_", "-" and "." into "-", and drops every
    ''' other character, so "My_Ctrl.V2" becomes "my-ctrl-v2" and "List`1" becomes "list1".
    ''' </summary>
    Private Shared Function SanitizeId(value As String, maxLength As Integer) As String
        Dim source = If(value, String.Empty).Trim()
        Dim chars = New List(Of Char)()

        For Each c As Char In source
            If Char.IsLetterOrDigit(c) Then
                chars.Add(Char.ToLowerInvariant(c))
            ElseIf c = "_"c OrElse c = "-"c OrElse c = "."c Then
                chars.Add("-"c)
            End If
        Next

        ' Dashes are trimmed before and again after clipping, since a cut can end on a dash. An
        ' empty result, such as from "__", falls back to "component", and a maxLength of zero or
        ' less means no clipping.
        Dim result = New String(chars.ToArray()).Trim("-"c)
        If result.Length = 0 Then result = "component"
        If maxLength > 0 AndAlso result.Length > maxLength Then
            result = result.Substring(0, maxLength).Trim("-"c)
        End If
        If result.Length = 0 Then result = "component"
        Return result
    End Function

    ''' <summary>
    ''' Multiplies by 33 and adds each UTF-16 code unit, taking Mod 2147483647 at every step, so the
    ''' Long never overflows and the result fits eight hex digits. The empty string gives "00001505"
    ''' and "A" gives "0002b5e6".
    ''' </summary>
    Private Shared Function StableHash(value As String) As String
        Dim hash As Long = 5381
        For Each c As Char In If(value, String.Empty)
            hash = ((hash * 33L) + AscW(c)) Mod 2147483647L
        Next
        Return hash.ToString("x8", System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Class

Friend NotInheritable Class DRAVOLIORenderVerificationDescriptorScenarioPlan

    ''' <summary>
    ''' Nothing becomes empty and every string is trimmed, width and height below 1 are raised to 1,
    ''' and the tags are copied so later changes to the caller's sequence do not reach the plan.
    ''' </summary>
    Friend Sub New(targetId As String,
                   scenarioId As String,
                   componentKey As String,
                   stateKey As String,
                   displayName As String,
                   widthPx As Integer,
                   heightPx As Integer,
                   tags As IEnumerable(Of String))
        Me.TargetId = (If(targetId, String.Empty)).Trim()
        Me.ScenarioId = (If(scenarioId, String.Empty)).Trim()
        Me.ComponentKey = (If(componentKey, String.Empty)).Trim()
        Me.StateKey = (If(stateKey, String.Empty)).Trim()
        Me.DisplayName = (If(displayName, String.Empty)).Trim()
        Me.WidthPx = Math.Max(1, widthPx)
        Me.HeightPx = Math.Max(1, heightPx)

        If tags Is Nothing Then
            Me.Tags = Array.Empty(Of String)()
        Else
            Me.Tags = New List(Of String)(tags).AsReadOnly()
        End If
    End Sub

    Friend ReadOnly Property TargetId As String
    Friend ReadOnly Property ScenarioId As String
    Friend ReadOnly Property ComponentKey As String
    Friend ReadOnly Property StateKey As String
    Friend ReadOnly Property DisplayName As String
    Friend ReadOnly Property WidthPx As Integer
    Friend ReadOnly Property HeightPx As Integer
    Friend ReadOnly Property Tags As IReadOnlyList(Of String)

End Class
End Namespace
