Imports JalriRex.Controls

Namespace JalriRex.Composition

    ''' <summary>
    ''' Page/form helper facade owned by a composition host.
    ''' This keeps DRAVOLIOPage-backed authoring on the cleaner composition surface without
    ''' forcing every form screen to drop down into the full low-level layout engine.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOHostPageFacade

        ''' <summary>
        ''' Builders use the runtime only to build the scroll key. Show and ShowFactory are the only
        ''' members that hand a layout to it.
        ''' </summary>
        Private ReadOnly _runtime As DRAVOLIOCompositionHostRuntime

        ''' <summary>
        ''' Created only inside the assembly. A null runtime fails here instead of later, at the
        ''' first scroll key or Show call.
        ''' </summary>
        Friend Sub New(runtime As DRAVOLIOCompositionHostRuntime)
            ' The check runs before the ReadOnly field is set, and the constructor is the only
            ' place that assigns _runtime. So for any instance that exists, BuildHostScrollKey,
            ' Show and ShowFactory can use it without checking it again. NameOf ties the
            ' exception's parameter name to the argument, so renaming the parameter keeps the
            ' message in step.
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            ' This reference is the facade's only state. No builder writes to it or keeps its
            ' results, so one facade can build any number of pages and nothing from one build
            ' carries into the next. The host is reached only through this runtime, for scroll
            ' keys and for showing a layout.
            _runtime = runtime
        End Sub

        ''' <summary>
        ''' Optional defaults in Visual Basic are compiled into each caller, so changing any default
        ''' below only takes effect once calling code is rebuilt. Here every slot may be Nothing,
        ''' and maxContentWidth defaults to 0 rather than the 760 used by the settings, editor,
        ''' wizard and details pages.
        ''' </summary>
        Public Function Vertical(Optional title As ControlsBase = Nothing,
                                 Optional description As ControlsBase = Nothing,
                                 Optional content As ControlsBase = Nothing,
                                 Optional actions As ControlsBase = Nothing,
                                 Optional spacing As Single = 12.0F,
                                 Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                 Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                 Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                 Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                 Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
                                 Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                 Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                 Optional maxContentWidth As Single = 0.0F) As IMASLayoutNode
            ' Every parameter is passed explicitly and in declaration order, so
            ' DRAVOLIOPage.Vertical gets the facade's defaults and its own never apply. For
            ' example, a call with only content passes spacing 12 and maxContentWidth 0, whatever
            ' DRAVOLIOPage declares. Building a node here shows nothing; it reaches the host only
            ' when passed to Show.
            Return DRAVOLIOPage.Vertical(title, description, content, actions, spacing, padding, alignment, titleHeight, descriptionHeight, contentHeight, actionsWidth, actionsHeight, maxContentWidth)
        End Function

        ''' <summary>
        ''' This overload takes ready-made layout items and has no scroll parameters, so nothing it
        ''' builds is tied to the host.
        ''' </summary>
        Public Function VerticalItems(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                      Optional spacing As Single = 12.0F,
                                      Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                      Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                      Optional maxContentWidth As Single = 0.0F) As IMASLayoutNode
            ' Unlike Vertical, this takes a prebuilt sequence of layout items, such as results of
            ' Item or Actions, instead of four fixed slots. Only spacing, padding, alignment and
            ' maxContentWidth go with it. The sequence is handed over without being enumerated
            ' here, so a lazy query is evaluated inside DRAVOLIOPage, not in the facade.
            Return DRAVOLIOPage.Vertical(children, spacing, padding, alignment, maxContentWidth)
        End Function

        ''' <summary>
        ''' Unlike Vertical, this passes the scroll key through BuildHostScrollKey, so DRAVOLIOPage
        ''' receives the runtime's form of the caller's string. Scrolling is off by default here,
        ''' while the settings, editor, wizard and details pages default it to on.
        ''' </summary>
        Public Function Form(fields As IEnumerable(Of DRAVOLIOLayoutItem),
                             Optional title As ControlsBase = Nothing,
                             Optional description As ControlsBase = Nothing,
                             Optional submitArea As ControlsBase = Nothing,
                             Optional spacing As Single = 16.0F,
                             Optional padding As DRAVOLIOLayoutThickness = Nothing,
                             Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
                             Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional maxContentWidth As Single = 0.0F,
                             Optional scrollEnabled As Boolean = False,
                             Optional scrollKey As String = "",
                             Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' BuildHostScrollKey runs while the arguments are evaluated, before DRAVOLIOPage.Form
            ' is entered. It runs even when scrollEnabled is False, so the runtime is asked for a
            ' key on every call. The default empty key is not special-cased here; whatever the
            ' runtime makes of it is what DRAVOLIOPage gets. If the runtime throws, no form is
            ' built.
            Return DRAVOLIOPage.Form(
                fields,
                title,
                description,
                submitArea,
                spacing,
                padding,
                titleHeight,
                descriptionHeight,
                submitAreaWidth,
                submitAreaHeight,
                maxContentWidth,
                scrollEnabled,
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' The parameter list is kept identical to the item overload, so callers switch between
        ''' them by changing only the type of the first argument.
        ''' </summary>
        Public Function Form(fields As IEnumerable(Of DRAVOLIOFormField),
                             Optional title As ControlsBase = Nothing,
                             Optional description As ControlsBase = Nothing,
                             Optional submitArea As ControlsBase = Nothing,
                             Optional spacing As Single = 16.0F,
                             Optional padding As DRAVOLIOLayoutThickness = Nothing,
                             Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
                             Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional maxContentWidth As Single = 0.0F,
                             Optional scrollEnabled As Boolean = False,
                             Optional scrollKey As String = "",
                             Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The element type of the first argument picks the overload at compile time. A list of
            ' DRAVOLIOFormField from Field calls comes here, and a list of layout items from Item
            ' goes to the item overload. Apart from that type, DRAVOLIOPage.Form gets the same
            ' argument list as the item overload, including the host scroll key.
            Return DRAVOLIOPage.Form(
                fields,
                title,
                description,
                submitArea,
                spacing,
                padding,
                titleHeight,
                descriptionHeight,
                submitAreaWidth,
                submitAreaHeight,
                maxContentWidth,
                scrollEnabled,
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' With sections, the bottom area is a layout node named actions, such as one from
        ''' ActionsRow, instead of a single control named submitArea. Its size policies are renamed
        ''' to match.
        ''' </summary>
        Public Function Form(sections As IEnumerable(Of DRAVOLIOFormSection),
                             Optional title As ControlsBase = Nothing,
                             Optional description As ControlsBase = Nothing,
                             Optional actions As IMASLayoutNode = Nothing,
                             Optional spacing As Single = 16.0F,
                             Optional padding As DRAVOLIOLayoutThickness = Nothing,
                             Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                             Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional maxContentWidth As Single = 0.0F,
                             Optional scrollEnabled As Boolean = False,
                             Optional scrollKey As String = "",
                             Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' actions takes the argument position that submitArea holds in the other two
            ' overloads, so all three DRAVOLIOPage.Form calls have the same shape and differ only
            ' in the type of the fourth argument. A node from either ActionsRow overload or from
            ' WizardActionsRow fits here, since all three return IMASLayoutNode.
            Return DRAVOLIOPage.Form(
                sections,
                title,
                description,
                actions,
                spacing,
                padding,
                titleHeight,
                descriptionHeight,
                actionsWidth,
                actionsHeight,
                maxContentWidth,
                scrollEnabled,
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' The key is forwarded unchanged, unlike page scroll keys, so section keys are not scoped
        ''' to this host.
        ''' </summary>
        Public Function Section(title As ControlsBase,
                                fields As IEnumerable(Of DRAVOLIOFormField),
                                Optional description As ControlsBase = Nothing,
                                Optional spacing As Single = 14.0F,
                                Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                Optional key As String = "",
                                Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOFormSection
            ' Nothing is checked in the facade. A Nothing title or fields goes to
            ' DRAVOLIOPage.Section as is, so any failure on such input comes from there. The
            ' result is a DRAVOLIOFormSection, the element type that the sections overloads of
            ' Form and EditorPage take.
            Return DRAVOLIOPage.Section(title, fields, description, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' The string overload takes descriptionText and passes it on unchanged. The default
        ''' spacing of 14 matches the control overload.
        ''' </summary>
        Public Function Section(titleText As String,
                                fields As IEnumerable(Of DRAVOLIOFormField),
                                Optional descriptionText As String = "",
                                Optional spacing As Single = 14.0F,
                                Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                Optional key As String = "",
                                Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOFormSection
            ' A string literal as the first argument resolves here, since String is not a
            ' ControlsBase. Section(Nothing, fields) matches both overloads and does not compile,
            ' so a caller whose title may be Nothing must pass a typed variable to choose one.
            Return DRAVOLIOPage.Section(titleText, fields, descriptionText, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' The key is forwarded unchanged and is not scoped to the host.
        ''' </summary>
        Public Function Field(label As ControlsBase,
                              fieldControl As ControlsBase,
                              Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
                              Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
                              Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
                              Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                              Optional spacing As Single = 12.0F,
                              Optional margin As DRAVOLIOLayoutThickness = Nothing,
                              Optional key As String = "") As DRAVOLIOFormField
            ' Field builds a DRAVOLIOFormField, the element type taken by the fields overloads of
            ' Form and EditorPage and by both Section overloads. So one list of fields can feed
            ' either a flat form or a section. The default spacing of 12 is passed explicitly, so
            ' DRAVOLIOPage's own default never applies.
            Return DRAVOLIOPage.Field(label, fieldControl, labelWidth, fieldWidth, fieldHeight, rowHeight, spacing, margin, key)
        End Function

        ''' <summary>
        ''' A string literal as the label resolves here, and a control resolves to the overload
        ''' above. Every other parameter, its position and its default match, so switching from text
        ''' to a label control changes only the first argument.
        ''' </summary>
        Public Function Field(labelText As String,
                              fieldControl As ControlsBase,
                              Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
                              Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
                              Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
                              Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                              Optional spacing As Single = 12.0F,
                              Optional margin As DRAVOLIOLayoutThickness = Nothing,
                              Optional key As String = "") As DRAVOLIOFormField
            ' labelText is forwarded as given, with no trimming or check here. What label
            ' DRAVOLIOPage.Field builds from the text, and what it does with Nothing, is decided
            ' there.
            Return DRAVOLIOPage.Field(labelText, fieldControl, labelWidth, fieldWidth, fieldHeight, rowHeight, spacing, margin, key)
        End Function

        ''' <summary>
        ''' Height comes before width here, while Actions takes width before height. Positional
        ''' callers must watch the order.
        ''' </summary>
        Public Function Item(control As ControlsBase,
                             Optional height As DRAVOLIOSizePolicy = Nothing,
                             Optional width As DRAVOLIOSizePolicy = Nothing,
                             Optional margin As DRAVOLIOLayoutThickness = Nothing,
                             Optional key As String = "") As DRAVOLIOLayoutItem
            ' height and width are both DRAVOLIOSizePolicy, so the compiler cannot catch a swap.
            ' This call passes them in the order the facade declares them. A reordering of either
            ' list must be matched in the other, or the two dimensions trade places silently.
            ' Callers can avoid the risk by using named arguments.
            Return DRAVOLIOPage.Item(control, height, width, margin, key)
        End Function

        ''' <summary>
        ''' Only primary is required. Secondary may be Nothing.
        ''' </summary>
        Public Function ActionsRow(primary As ControlsBase,
                                   Optional secondary As ControlsBase = Nothing,
                                   Optional spacing As Single = 10.0F,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional key As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' A Nothing secondary is passed on, not dropped, so how a missing second control is
            ' laid out is decided by DRAVOLIOPage.ActionsRow. The default spacing of 10 matches
            ' the list overload and WizardActionsRow.
            Return DRAVOLIOPage.ActionsRow(primary, secondary, spacing, padding, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' This overload takes any number of controls in one sequence instead of a primary and a
        ''' secondary. The facade does not enumerate the sequence, so its order and contents at the
        ''' time DRAVOLIOPage reads it are what count.
        ''' </summary>
        Public Function ActionsRow(controls As IEnumerable(Of ControlsBase),
                                   Optional spacing As Single = 10.0F,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional key As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' Both ActionsRow overloads return IMASLayoutNode. So either result can fill the
            ' actions parameter of the sections Form, SettingsPage, both EditorPage and WizardPage
            ' overloads where it is a node, DetailsPage and EmptyStatePage.
            Return DRAVOLIOPage.ActionsRow(controls, spacing, padding, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Width comes before height, the reverse of Item.
        ''' </summary>
        Public Function Actions(control As ControlsBase,
                                Optional width As DRAVOLIOSizePolicy = Nothing,
                                Optional height As DRAVOLIOSizePolicy = Nothing,
                                Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                Optional key As String = "") As DRAVOLIOLayoutItem
            ' Actions returns a DRAVOLIOLayoutItem, the same type as Item. Its result therefore
            ' goes into VerticalItems or the item overload of Form, not into the actions
            ' parameters that take an IMASLayoutNode; ActionsRow builds those. Width and height
            ' are forwarded in the facade's own order.
            Return DRAVOLIOPage.Actions(control, width, height, margin, key)
        End Function

        ''' <summary>
        ''' The defaults differ from Form: spacing is 18, maxContentWidth is 760, and scrolling is
        ''' on.
        ''' </summary>
        Public Function SettingsPage(sections As IEnumerable(Of DRAVOLIOSettingsSection),
                                     Optional title As ControlsBase = Nothing,
                                     Optional description As ControlsBase = Nothing,
                                     Optional actions As IMASLayoutNode = Nothing,
                                     Optional spacing As Single = 18.0F,
                                     Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                     Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                     Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional maxContentWidth As Single = 760.0F,
                                     Optional scrollEnabled As Boolean = True,
                                     Optional scrollKey As String = "",
                                     Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' Each argument is explicit, so with no optional arguments the settings page gets
            ' spacing 18, maxContentWidth 760 and scrolling on from here, whatever DRAVOLIOPage
            ' declares. The sections must be DRAVOLIOSettingsSection values from SettingsSection;
            ' form sections from Section do not fit.
            Return DRAVOLIOPage.SettingsPage(
                sections,
                title,
                description,
                actions,
                spacing,
                padding,
                titleHeight,
                descriptionHeight,
                actionsWidth,
                actionsHeight,
                maxContentWidth,
                scrollEnabled,
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' This groups DRAVOLIOSettingsRow values from SettingRow into the section type
        ''' SettingsPage takes. Its default spacing of 12 is smaller than the 18 that SettingRow and
        ''' SettingsPage use.
        ''' </summary>
        Public Function SettingsSection(title As ControlsBase,
                                        rows As IEnumerable(Of DRAVOLIOSettingsRow),
                                        Optional description As ControlsBase = Nothing,
                                        Optional spacing As Single = 12.0F,
                                        Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "",
                                        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection
            ' rows is not enumerated here, and a Nothing title or rows is not caught by the
            ' facade. All eight arguments go to DRAVOLIOPage.SettingsSection in declaration order.
            Return DRAVOLIOPage.SettingsSection(title, rows, description, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' A literal title resolves to this overload and a control to the one above. All later
        ''' parameters keep the same order and defaults, so callers switch overloads by changing
        ''' only the types of the first and third arguments.
        ''' </summary>
        Public Function SettingsSection(titleText As String,
                                        rows As IEnumerable(Of DRAVOLIOSettingsRow),
                                        Optional descriptionText As String = "",
                                        Optional spacing As Single = 12.0F,
                                        Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "",
                                        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection
            ' descriptionText defaults to an empty string and is passed on as given. Whether a
            ' description is shown is not decided by the facade.
            Return DRAVOLIOPage.SettingsSection(titleText, rows, descriptionText, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Both row overloads default spacing to 18, larger than the 12 used by Field.
        ''' </summary>
        Public Function SettingRow(label As ControlsBase,
                                   editor As ControlsBase,
                                   Optional description As ControlsBase = Nothing,
                                   Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional editorWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional editorHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional spacing As Single = 18.0F,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                   Optional key As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsRow
            ' Twelve arguments are forwarded in declared order. labelColumnWidth, editorWidth,
            ' editorHeight and rowHeight share one type, so a reordering in either list would
            ' compile and silently move sizes between slots. Within this facade, only
            ' SettingsSection takes the row this returns.
            Return DRAVOLIOPage.SettingRow(label, editor, description, labelColumnWidth, editorWidth, editorHeight, rowHeight, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' The label and description are strings here, while editor is a control in both overloads.
        ''' A literal label resolves to this overload, and a label control to the one above.
        ''' </summary>
        Public Function SettingRow(labelText As String,
                                   editor As ControlsBase,
                                   Optional descriptionText As String = "",
                                   Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional editorWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional editorHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional spacing As Single = 18.0F,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                   Optional key As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsRow
            ' The arguments keep the same positions as in the control overload, so DRAVOLIOPage
            ' receives the same argument list shape with strings in the first and third places.
            Return DRAVOLIOPage.SettingRow(labelText, editor, descriptionText, labelColumnWidth, editorWidth, editorHeight, rowHeight, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' This mirrors the sections Form overload, but with scrolling on and a 760 maxContentWidth
        ''' by default.
        ''' </summary>
        Public Function EditorPage(sections As IEnumerable(Of DRAVOLIOFormSection),
                                   Optional title As ControlsBase = Nothing,
                                   Optional description As ControlsBase = Nothing,
                                   Optional actions As IMASLayoutNode = Nothing,
                                   Optional spacing As Single = 16.0F,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional maxContentWidth As Single = 760.0F,
                                   Optional scrollEnabled As Boolean = True,
                                   Optional scrollKey As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' With only sections given, this differs from the sections Form in two values:
            ' maxContentWidth 760 instead of 0, and scrollEnabled True instead of False. Spacing
            ' 16 and the rest are equal. The caller's key passes through the same runtime call
            ' that Form uses.
            Return DRAVOLIOPage.EditorPage(
                sections,
                title,
                description,
                actions,
                spacing,
                padding,
                titleHeight,
                descriptionHeight,
                actionsWidth,
                actionsHeight,
                maxContentWidth,
                scrollEnabled,
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' This mirrors the fields Form overload, with the same editor defaults as the sections
        ''' overload.
        ''' </summary>
        Public Function EditorPage(fields As IEnumerable(Of DRAVOLIOFormField),
                                   Optional title As ControlsBase = Nothing,
                                   Optional description As ControlsBase = Nothing,
                                   Optional submitArea As ControlsBase = Nothing,
                                   Optional spacing As Single = 16.0F,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional maxContentWidth As Single = 760.0F,
                                   Optional scrollEnabled As Boolean = True,
                                   Optional scrollKey As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' Like the fields Form, this overload keeps submitArea as a single control, while the
            ' sections overload above takes an IMASLayoutNode named actions. So a node from
            ' ActionsRow fits only the sections form of EditorPage.
            Return DRAVOLIOPage.EditorPage(
                fields,
                title,
                description,
                submitArea,
                spacing,
                padding,
                titleHeight,
                descriptionHeight,
                submitAreaWidth,
                submitAreaHeight,
                maxContentWidth,
                scrollEnabled,
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Only stepTitle is required, and content is a layout node that may be Nothing.
        ''' </summary>
        Public Function WizardPage(stepTitle As ControlsBase,
                                   Optional stepDescription As ControlsBase = Nothing,
                                   Optional content As IMASLayoutNode = Nothing,
                                   Optional actions As IMASLayoutNode = Nothing,
                                   Optional progress As ControlsBase = Nothing,
                                   Optional spacing As Single = 16.0F,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional maxContentWidth As Single = 760.0F,
                                   Optional scrollEnabled As Boolean = True,
                                   Optional scrollKey As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' A call with only stepTitle, or with stepTitle and stepDescription, can only reach
            ' this overload, because the other needs content as a third argument. progress is the
            ' fifth parameter in both overloads, so the forwarded order is identical across them.
            Return DRAVOLIOPage.WizardPage(
                stepTitle,
                stepDescription,
                content,
                actions,
                progress,
                spacing,
                padding,
                titleHeight,
                descriptionHeight,
                contentHeight,
                actionsWidth,
                actionsHeight,
                maxContentWidth,
                scrollEnabled,
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Here stepDescription and content are required, and content is a single control rather
        ''' than a layout node.
        ''' </summary>
        Public Function WizardPage(stepTitle As ControlsBase,
                                   stepDescription As ControlsBase,
                                   content As ControlsBase,
                                   Optional actions As IMASLayoutNode = Nothing,
                                   Optional progress As ControlsBase = Nothing,
                                   Optional spacing As Single = 16.0F,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional maxContentWidth As Single = 760.0F,
                                   Optional scrollEnabled As Boolean = True,
                                   Optional scrollKey As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' content is a ControlsBase here and an IMASLayoutNode above, so the type of the third
            ' argument picks the overload. A node built with VerticalItems goes to the first, and
            ' a single control comes here. Both overloads send the key through the host runtime
            ' the same way.
            Return DRAVOLIOPage.WizardPage(
                stepTitle,
                stepDescription,
                content,
                actions,
                progress,
                spacing,
                padding,
                titleHeight,
                descriptionHeight,
                contentHeight,
                actionsWidth,
                actionsHeight,
                maxContentWidth,
                scrollEnabled,
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Only nextButton is required. Back and cancel may each be Nothing.
        ''' </summary>
        Public Function WizardActionsRow(nextButton As ControlsBase,
                                         Optional backButton As ControlsBase = Nothing,
                                         Optional cancelButton As ControlsBase = Nothing,
                                         Optional spacing As Single = 10.0F,
                                         Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                         Optional key As String = "",
                                         Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The result is an IMASLayoutNode, so it fits the actions parameter of either
            ' WizardPage overload. nextButton is first, and the optional buttons follow with back
            ' before cancel, which positional callers must keep in mind. The spacing default of 10
            ' matches ActionsRow.
            Return DRAVOLIOPage.WizardActionsRow(nextButton, backButton, cancelButton, spacing, padding, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' The defaults match SettingsPage: spacing 18, maxContentWidth 760, and scrolling on.
        ''' </summary>
        Public Function DetailsPage(sections As IEnumerable(Of DRAVOLIODetailsSection),
                                    Optional title As ControlsBase = Nothing,
                                    Optional description As ControlsBase = Nothing,
                                    Optional actions As IMASLayoutNode = Nothing,
                                    Optional spacing As Single = 18.0F,
                                    Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                    Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                    Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                    Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                    Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                    Optional maxContentWidth As Single = 760.0F,
                                    Optional scrollEnabled As Boolean = True,
                                    Optional scrollKey As String = "",
                                    Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The sections must be DRAVOLIODetailsSection values, so sections from Section or
            ' SettingsSection cannot be reused here even though the page signatures look alike.
            ' The host scroll key is built through the runtime, as on the other page builders that
            ' take a scroll key.
            Return DRAVOLIOPage.DetailsPage(
                sections,
                title,
                description,
                actions,
                spacing,
                padding,
                titleHeight,
                descriptionHeight,
                actionsWidth,
                actionsHeight,
                maxContentWidth,
                scrollEnabled,
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' This groups DRAVOLIODetailsRow values from DetailsRow into the section type DetailsPage
        ''' takes, with the same default spacing of 12 as SettingsSection.
        ''' </summary>
        Public Function DetailsSection(title As ControlsBase,
                                       rows As IEnumerable(Of DRAVOLIODetailsRow),
                                       Optional description As ControlsBase = Nothing,
                                       Optional spacing As Single = 12.0F,
                                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                       Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                       Optional key As String = "",
                                       Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection
            ' Neither title nor rows is checked here, and rows is not enumerated, so a Nothing
            ' goes straight to DRAVOLIOPage.DetailsSection.
            Return DRAVOLIOPage.DetailsSection(title, rows, description, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' DetailsSection(Nothing, rows) matches both overloads and does not compile, so a caller
        ''' whose title may be Nothing must pass a typed variable to choose one.
        ''' </summary>
        Public Function DetailsSection(titleText As String,
                                       rows As IEnumerable(Of DRAVOLIODetailsRow),
                                       Optional descriptionText As String = "",
                                       Optional spacing As Single = 12.0F,
                                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                       Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                       Optional key As String = "",
                                       Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection
            ' descriptionText defaults to an empty string and goes in the third position, the slot
            ' the control overload uses for description.
            Return DRAVOLIOPage.DetailsSection(titleText, rows, descriptionText, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' This has the same shape as SettingRow, with valueControl in place of editor and
        ''' valueWidth and valueHeight in place of the editor sizes. Its defaults, including spacing
        ''' 18, match SettingRow's.
        ''' </summary>
        Public Function DetailsRow(label As ControlsBase,
                                   valueControl As ControlsBase,
                                   Optional description As ControlsBase = Nothing,
                                   Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional valueWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional valueHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional spacing As Single = 18.0F,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                   Optional key As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsRow
            ' labelColumnWidth, valueWidth, valueHeight and rowHeight share one type, so their
            ' order here must stay in step with DRAVOLIOPage.DetailsRow; the compiler would not
            ' catch a swap.
            Return DRAVOLIOPage.DetailsRow(label, valueControl, description, labelColumnWidth, valueWidth, valueHeight, rowHeight, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' In this overload the value is text as well, not a control.
        ''' </summary>
        Public Function DetailsRow(labelText As String,
                                   valueText As String,
                                   Optional descriptionText As String = "",
                                   Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional valueWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional valueHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional spacing As Single = 18.0F,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                   Optional key As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsRow
            ' A call with two string literals resolves here, and a control as the value selects
            ' the overload above. How the value text is displayed is left to DRAVOLIOPage.
            Return DRAVOLIOPage.DetailsRow(labelText, valueText, descriptionText, labelColumnWidth, valueWidth, valueHeight, rowHeight, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' This has no scroll parameters, so no host scroll key is built. It defaults to a 560
        ''' maxContentWidth and vertical centring.
        ''' </summary>
        Public Function EmptyStatePage(title As ControlsBase,
                                       Optional message As ControlsBase = Nothing,
                                       Optional actions As IMASLayoutNode = Nothing,
                                       Optional illustration As ControlsBase = Nothing,
                                       Optional spacing As Single = 12.0F,
                                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                       Optional maxContentWidth As Single = 560.0F,
                                       Optional centerVertically As Boolean = True,
                                       Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' Unlike the row, section and actions builders, this takes no key. title is required
            ' but not checked here, and illustration and actions default to Nothing and are
            ' forwarded that way.
            Return DRAVOLIOPage.EmptyStatePage(title, message, actions, illustration, spacing, padding, maxContentWidth, centerVertically, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Only the title and message have string forms; actions stays a node and illustration a
        ''' control. EmptyStatePage(Nothing) matches both overloads and does not compile.
        ''' </summary>
        Public Function EmptyStatePage(titleText As String,
                                       Optional messageText As String = "",
                                       Optional actions As IMASLayoutNode = Nothing,
                                       Optional illustration As ControlsBase = Nothing,
                                       Optional spacing As Single = 12.0F,
                                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                       Optional maxContentWidth As Single = 560.0F,
                                       Optional centerVertically As Boolean = True,
                                       Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The argument order matches the control overload, so switching overloads changes only
            ' the types of the first two arguments.
            Return DRAVOLIOPage.EmptyStatePage(titleText, messageText, actions, illustration, spacing, padding, maxContentWidth, centerVertically, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Only page-level builders with a scroll parameter route their key through here. Section,
        ''' field, item, row and action keys go to DRAVOLIOPage exactly as the caller gave them,
        ''' with no host involvement.
        ''' </summary>
        Private Function BuildHostScrollKey(scrollKey As String) As String
            ' This runs once per page build, and its result is not cached, so building the same
            ' page twice asks the runtime twice. The facade adds nothing to the key, so the form
            ' it takes comes entirely from BuildScrollKey.
            Return _runtime.BuildScrollKey(scrollKey)
        End Function

        ''' <summary>
        ''' Pages and screens both end in SetLayout on their runtime, and this returns whatever that
        ''' call reports.
        ''' </summary>
        Public Function Show(page As IMASLayoutNode) As Boolean
            ' Builders only return nodes. Nothing reaches the host until this is called, so the
            ' needed order is to build the page, then call Show. The node is passed as given, with
            ' no null check here.
            Return _runtime.SetLayout(page)
        End Function

        ''' <summary>
        ''' The factory and the applyImmediately flag are passed to the runtime unchanged. Nothing
        ''' is checked here.
        ''' </summary>
        Public Function ShowFactory(factory As Func(Of IMASLayoutNode),
                                    Optional applyImmediately As Boolean = True) As Boolean
            ' The facade never invokes the factory; when and how often it runs is up to
            ' SetLayoutFactory. Unlike Show, this hands over a way to build the page rather than a
            ' built node, so builder calls inside the factory, including BuildHostScrollKey, run
            ' whenever the runtime invokes it.
            Return _runtime.SetLayoutFactory(factory, applyImmediately)
        End Function

    End Class

End Namespace
