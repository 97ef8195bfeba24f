Imports System.ComponentModel
Imports System.Globalization

Namespace ZenleNor.Composition
    ''' <summary>
    ''' Advanced page-level facade over <see cref="DRAVOLIOPage"/>.
    ''' Repeated page text routes through <see cref="DRAVOLIOPageLabelRecipeFactory"/> label recipes.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOHostPageFacade
        ''' <summary>
        ''' The runtime is used only to build scroll keys and to show layouts. The label cache is
        ''' owned entirely by this facade.
        ''' </summary>
        Private ReadOnly _runtime As DRAVOLIOCompositionHostRuntime
        ''' <summary>
        ''' Cached labels keyed as "kind|Key|key" or "kind|Ordinal|n". An entry lives until it is
        ''' pruned by EndLayoutFactoryBuild or removed by ClearTextRecipeCache.
        ''' </summary>
        Private ReadOnly _textRecipeControls As New Dictionary(Of String, ZenleNor.Controls.DRAVOLIOLabel)(StringComparer.Ordinal)
        ''' <summary>
        ''' Cache keys requested since BeginLayoutFactoryBuild. This set is filled only while
        ''' _isInsideLayoutFactoryBuild is True.
        ''' </summary>
        Private ReadOnly _textRecipeUsedKeys As New HashSet(Of String)(StringComparer.Ordinal)
        ''' <summary>
        ''' The next ordinal for a keyless label. It is shared by all kinds and reset only by
        ''' BeginLayoutFactoryBuild and ClearTextRecipeCache.
        ''' </summary>
        Private _textRecipeBuildOrdinal As Integer
        ''' <summary>
        ''' True between BeginLayoutFactoryBuild and EndLayoutFactoryBuild. It decides whether keys
        ''' are recorded and whether EndLayoutFactoryBuild prunes anything.
        ''' </summary>
        Private _isInsideLayoutFactoryBuild As Boolean

        ''' <summary>
        ''' Every member that reaches the runtime (BuildHostScrollKey, Show and ShowFactory) uses
        ''' this one stored reference, so all scroll keys and layouts from one facade go to the same
        ''' runtime. The label cache and build state start empty: no entries, no used keys, ordinal
        ''' 0 and no open build.
        ''' </summary>
        Friend Sub New(runtime As DRAVOLIOCompositionHostRuntime)
            ' The constructor fails here so that scroll-key building and Show never meet a missing
            ' runtime.
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            ' _runtime is ReadOnly and assigned only here, so it cannot be swapped later. Using a
            ' different runtime means creating a new facade, which also starts with an empty label
            ' cache.
            _runtime = runtime
        End Sub

        ''' <summary>
        ''' Overloads that take ready-made controls forward unchanged to DRAVOLIOPage and never touch the
        ''' label cache. Only the string overloads create or reuse cached labels.
        ''' </summary>
        Friend Function Vertical(Optional title As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                 Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                 Optional content As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                 Optional actions As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                 Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.PageSpacing,
                                 Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                 Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                 Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                 Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                 Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
                                 Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                 Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                 Optional maxContentWidth As Single = 0.0F) As IMASLayoutNode
            ' This overload has no scrollKey parameter, so building a vertical page never calls
            ' the runtime, unlike Form and the page builders below. Every argument reaches
            ' DRAVOLIOPage.Vertical as received, including a maxContentWidth of 0 when the caller
            ' gives none. The meaning of 0 is decided there.
            Return DRAVOLIOPage.Vertical(title,
                                    description,
                                    content,
                                    actions,
                                    spacing,
                                    padding,
                                    alignment,
                                    titleHeight,
                                    descriptionHeight,
                                    contentHeight,
                                    actionsWidth,
                                    actionsHeight,
                                    maxContentWidth)
        End Function

        ''' <summary>
        ''' Despite its name, this forwards to DRAVOLIOPage.Vertical. The IEnumerable(Of
        ''' DRAVOLIOLayoutItem) argument selects that method's item overload. The caller's items
        ''' decide order and sizing, and the facade adds no title, description or actions slots.
        ''' </summary>
        Friend Function VerticalItems(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                      Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.PageSpacing,
                                      Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                      Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                      Optional maxContentWidth As Single = 0.0F) As IMASLayoutNode
            ' children is passed as given, with no null check or copy, so any checking or
            ' enumeration happens inside DRAVOLIOPage.
            Return DRAVOLIOPage.Vertical(children, spacing, padding, alignment, maxContentWidth)
        End Function

        ''' <summary>
        ''' This mirrors Vertical slot for slot, but each slot takes an existing layout node, so a
        ''' caller can put a nested layout where Vertical takes a single control. Like Vertical, it
        ''' takes no scroll key and reaches neither the runtime nor the label cache.
        ''' </summary>
        Friend Function VerticalNodes(Optional title As IMASLayoutNode = Nothing,
                                      Optional description As IMASLayoutNode = Nothing,
                                      Optional content As IMASLayoutNode = Nothing,
                                     Optional actions As IMASLayoutNode = Nothing,
                                     Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.PageSpacing,
                                     Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                     Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                     Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                     Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional maxContentWidth As Single = 0.0F) As IMASLayoutNode
            ' The thirteen arguments are passed by position, so their order must match
            ' DRAVOLIOPage.VerticalNodes exactly. Swapping two size policies of the same type,
            ' such as titleHeight and descriptionHeight, would still compile and would quietly
            ' change the layout.
            Return DRAVOLIOPage.VerticalNodes(title,
                                         description,
                                         content,
                                         actions,
                                         spacing,
                                         padding,
                                         alignment,
                                         titleHeight,
                                         descriptionHeight,
                                         contentHeight,
                                         actionsWidth,
                                         actionsHeight,
                                         maxContentWidth)
        End Function

        ''' <summary>
        ''' Forms default to scrollEnabled False and maxContentWidth 0, while settings, editor,
        ''' wizard and details pages default to scrolling with maxContentWidth 760.
        ''' </summary>
        Friend Function Form(fields As IEnumerable(Of DRAVOLIOLayoutItem),
                             Optional title As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional submitArea As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.FormSpacing,
                             Optional padding As DRAVOLIOLayoutThickness = Nothing,
                             Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
                             Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional maxContentWidth As Single = 0.0F,
                             Optional scrollEnabled As Boolean = False,
                             Optional scrollKey As String = "",
                             Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The scroll key goes through BuildHostScrollKey even when scrollEnabled is False, so
            ' the runtime is asked for a key on every Form build, whether or not the page scrolls.
            ' DRAVOLIOPage.Form receives the runtime's result, not the caller's scrollKey.
            Return DRAVOLIOPage.Form(fields,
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
        ''' This has the same parameters and defaults as the item overload above, except that fields
        ''' are DRAVOLIOFormField values such as those Field returns. The element type of fields
        ''' decides which DRAVOLIOPage.Form overload runs.
        ''' </summary>
        Friend Function Form(fields As IEnumerable(Of DRAVOLIOFormField),
                             Optional title As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional submitArea As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.FormSpacing,
                             Optional padding As DRAVOLIOLayoutThickness = Nothing,
                             Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
                             Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional maxContentWidth As Single = 0.0F,
                             Optional scrollEnabled As Boolean = False,
                             Optional scrollKey As String = "",
                             Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The argument order matches the item overload exactly, with submitAreaWidth before
            ' submitAreaHeight. When one overload changes, the other must be kept in step.
            Return DRAVOLIOPage.Form(fields,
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
        ''' This sections overload takes its actions as a layout node, whereas the field overloads
        ''' take a single submit control.
        ''' </summary>
        Friend Function Form(sections As IEnumerable(Of DRAVOLIOFormSection),
                             Optional title As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional actions As IMASLayoutNode = Nothing,
                             Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.FormSpacing,
                             Optional padding As DRAVOLIOLayoutThickness = Nothing,
                             Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                             Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional maxContentWidth As Single = 0.0F,
                             Optional scrollEnabled As Boolean = False,
                             Optional scrollKey As String = "",
                             Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' actions fills the slot the field overloads use for submitArea, and actionsWidth and
            ' actionsHeight fill the submit-area size slots. Sections from either Section overload
            ' arrive already built. Any cached labels inside them were requested when Section ran,
            ' so this call records no keys and takes no ordinals.
            Return DRAVOLIOPage.Form(sections,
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
        ''' In this overload, the title and description controls are used as given, so they take no
        ''' cache entry and no ordinal. Mixing this overload with the string overload in one build
        ''' leaves the ordinals of keyless string calls unchanged.
        ''' </summary>
        Friend Function Section(title As ZenleNor.Controls.DRAVOLIOControlBase,
                                fields As IEnumerable(Of DRAVOLIOFormField),
                                Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.FormSectionSpacing,
                                Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                Optional key As String = "",
                                Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOFormSection
            ' key reaches DRAVOLIOPage.Section untouched. No cache key is built here, so nothing
            ' trims it.
            Return DRAVOLIOPage.Section(title,
                                   fields,
                                   description,
                                   spacing,
                                   padding,
                                   margin,
                                   key,
                                   useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' For a keyless example starting at ordinal 3, Section("General", fields, "Basics")
        ''' produces Form.Section.Title|Ordinal|3 and Form.Section.Description|Ordinal|4, and the
        ''' next keyless label gets 5. With key "general", the same call produces
        ''' Form.Section.Title|Key|general and Form.Section.Description|Key|general, and the ordinal
        ''' stays at 3.
        ''' </summary>
        Friend Function Section(titleText As String,
                                fields As IEnumerable(Of DRAVOLIOFormField),
                                Optional descriptionText As String = "",
                                Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.FormSectionSpacing,
                                Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                Optional key As String = "",
                                Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOFormSection
            ' Unlike SettingsSection and DetailsSection, the title label is created even when
            ' titleText is blank. A blank title therefore still takes a cache entry and, without a
            ' key, an ordinal.
            Dim title As ZenleNor.Controls.DRAVOLIOLabel = GetTextRecipeLabel(
                "Form.Section.Title",
                titleText,
                key,
                AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSectionTitle)
            ' A Nothing description is passed straight to DRAVOLIOPage.Section, the same value the
            ' control overload receives when its description is omitted.
            Dim description As ZenleNor.Controls.DRAVOLIOLabel = Nothing
            ' A blank description produces no label and takes no ordinal. Toggling the description
            ' between builds therefore shifts the ordinal of every later keyless label in that
            ' build, even labels of other kinds.
            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                ' The title is requested before the description, so in a keyless section the
                ' description's ordinal is always one above the title's.
                description = GetTextRecipeLabel(
                    "Form.Section.Description",
                    descriptionText,
                    key,
                    AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSectionDescription)
            End If

            ' The cache used a trimmed copy of key, but DRAVOLIOPage.Section gets key exactly as
            ' the caller wrote it. So " general" and "general" share labels in the cache, yet
            ' reach DRAVOLIOPage as different strings.
            Return DRAVOLIOPage.Section(title,
                                   fields,
                                   description,
                                   spacing,
                                   padding,
                                   margin,
                                   key,
                                   useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' The default spacing is the literal 12, not a size token as in most builders of this
        ''' facade. Changing the page tokens therefore leaves the default field row spacing as it
        ''' is.
        ''' </summary>
        Friend Function Field(label As ZenleNor.Controls.DRAVOLIOControlBase,
                              fieldControl As ZenleNor.Controls.DRAVOLIOControlBase,
                              Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
                              Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
                              Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
                              Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                              Optional spacing As Single = 12.0F,
                              Optional margin As DRAVOLIOLayoutThickness = Nothing,
                              Optional key As String = "") As DRAVOLIOFormField
            ' Nothing in this overload touches the cache, so a control label passed here is never
            ' pruned or given new text by the facade.
            Return DRAVOLIOPage.Field(label,
                                 fieldControl,
                                 labelWidth,
                                 fieldWidth,
                                 fieldHeight,
                                 rowHeight,
                                 spacing,
                                 margin,
                                 key)
        End Function

        ''' <summary>
        ''' The label is built as an argument, so GetTextRecipeLabel runs before DRAVOLIOPage.Field.
        ''' If DRAVOLIOPage.Field throws, the ordinal and cache entry are already taken. Each
        ''' keyless call takes exactly one ordinal, so three keyless fields in a row use three
        ''' consecutive ordinals of kind Form.Field.Label.
        ''' </summary>
        Friend Function Field(labelText As String,
                              fieldControl As ZenleNor.Controls.DRAVOLIOControlBase,
                              Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
                              Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
                              Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
                              Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                              Optional spacing As Single = 12.0F,
                              Optional margin As DRAVOLIOLayoutThickness = Nothing,
                              Optional key As String = "") As DRAVOLIOFormField
            ' The same key names both the cached label and the DRAVOLIOPage field, so a keyed field
            ' keeps its label object across rebuilds regardless of position.
            Return DRAVOLIOPage.Field(GetTextRecipeLabel(
                                     "Form.Field.Label",
                                     labelText,
                                     key,
                                     AddressOf DRAVOLIOPageLabelRecipeFactory.CreateFormFieldLabel),
                                 fieldControl,
                                 labelWidth,
                                 fieldWidth,
                                 fieldHeight,
                                 rowHeight,
                                 spacing,
                                 margin,
                                 key)
        End Function

        ''' <summary>
        ''' This wraps any control as a layout item and involves no labels. Height comes before
        ''' width here, the reverse of Actions below, so positional callers must follow the order of
        ''' the method they call.
        ''' </summary>
        Friend Function Item(control As ZenleNor.Controls.DRAVOLIOControlBase,
                             Optional height As DRAVOLIOSizePolicy = Nothing,
                             Optional width As DRAVOLIOSizePolicy = Nothing,
                             Optional margin As DRAVOLIOLayoutThickness = Nothing,
                             Optional key As String = "") As DRAVOLIOLayoutItem
            ' The key is forwarded as is, with no trim or check, so a blank key reaches
            ' DRAVOLIOPage.Item unchanged.
            Return DRAVOLIOPage.Item(control, height, width, margin, key)
        End Function

        ''' <summary>
        ''' primary is required and secondary is optional. Both are controls the caller owns, so no
        ''' label is created and no ordinal is taken.
        ''' </summary>
        Friend Function ActionsRow(primary As ZenleNor.Controls.DRAVOLIOControlBase,
                                   Optional secondary As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                   Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.FormActionsSpacing,
                                  Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                  Optional key As String = "",
                                  Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The arguments keep the DRAVOLIOPage overload's order. An omitted secondary is passed
            ' on as Nothing.
            Return DRAVOLIOPage.ActionsRow(primary, secondary, spacing, padding, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' This overload takes any number of action controls. DRAVOLIOPage, not the facade, decides
        ''' how they are spaced and whether an empty sequence is accepted.
        ''' </summary>
        Friend Function ActionsRow(controls As IEnumerable(Of ZenleNor.Controls.DRAVOLIOControlBase),
                                   Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.FormActionsSpacing,
                                  Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                  Optional key As String = "",
                                  Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The caller's collection reference is passed along as is. The facade neither copies
            ' nor enumerates it.
            Return DRAVOLIOPage.ActionsRow(controls, spacing, padding, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Actions takes width before height, the opposite of Item, although both return a
        ''' DRAVOLIOLayoutItem.
        ''' </summary>
        Friend Function Actions(control As ZenleNor.Controls.DRAVOLIOControlBase,
                                Optional width As DRAVOLIOSizePolicy = Nothing,
                                Optional height As DRAVOLIOSizePolicy = Nothing,
                                Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                Optional key As String = "") As DRAVOLIOLayoutItem
            ' No scroll key, runtime call or cache access is involved. DRAVOLIOPage.Actions builds
            ' the whole item.
            Return DRAVOLIOPage.Actions(control, width, height, margin, key)
        End Function

        ''' <summary>
        ''' Settings pages scroll by default, and the scroll key still goes through the runtime when
        ''' the caller leaves it empty.
        ''' </summary>
        Friend Function SettingsPage(sections As IEnumerable(Of DRAVOLIOSettingsSection),
                                     Optional title As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                     Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                     Optional actions As IMASLayoutNode = Nothing,
                                     Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.SettingsPageSpacing,
                                     Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                     Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                     Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional maxContentWidth As Single = DRAVOLIOCompositionPageSizeTokens.SettingsDetailsMaxContentWidth,
                                     Optional scrollEnabled As Boolean = True,
                                     Optional scrollKey As String = "",
                                     Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' maxContentWidth defaults to the shared SettingsDetailsMaxContentWidth token, the
            ' same default DetailsPage uses. Changing that token therefore moves the default for
            ' both page kinds together.
            Return DRAVOLIOPage.SettingsPage(sections,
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
        ''' In this overload, title and description go to DRAVOLIOPage as given. A Nothing title is
        ''' passed on just as the string overload passes one for blank text.
        ''' </summary>
        Friend Function SettingsSection(title As ZenleNor.Controls.DRAVOLIOControlBase,
                                        rows As IEnumerable(Of DRAVOLIOSettingsRow),
                                        Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                        Optional spacing As Single = DRAVOLIOCompositionSectionSizeTokens.SettingsSpacing,
                                        Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "",
                                        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection
            ' The default spacing comes from DRAVOLIOCompositionSectionSizeTokens, not from the
            ' page tokens that SettingsPage and SettingRow use.
            Return DRAVOLIOPage.SettingsSection(title,
                                           rows,
                                           description,
                                           spacing,
                                           padding,
                                           margin,
                                           key,
                                           useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' For example, SettingsSection("  ", rows, "") leaves both labels Nothing, adds no cache
        ''' entries and takes no ordinals, so the next keyless label keeps its number.
        ''' SettingsSection("Display", rows) without a key takes one ordinal, for
        ''' Settings.Section.Title.
        ''' </summary>
        Friend Function SettingsSection(titleText As String,
                                        rows As IEnumerable(Of DRAVOLIOSettingsRow),
                                        Optional descriptionText As String = "",
                                        Optional spacing As Single = DRAVOLIOCompositionSectionSizeTokens.SettingsSpacing,
                                        Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "",
                                        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection
            ' Both labels start as Nothing and stay so unless their text is non-blank, which is
            ' how an absent part reaches DRAVOLIOPage.SettingsSection.
            Dim title As ZenleNor.Controls.DRAVOLIOLabel = Nothing
            Dim description As ZenleNor.Controls.DRAVOLIOLabel = Nothing

            ' A blank title gives Nothing and takes no ordinal, unlike the title in Section.
            If Not String.IsNullOrWhiteSpace(titleText) Then
                ' Only the blank check ignores whitespace. The label's Text is set to titleText
                ' untrimmed, so surrounding spaces show in the label.
                title = GetTextRecipeLabel(
                    "Settings.Section.Title",
                    titleText,
                    key,
                    AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSettingsTitle)
            End If

            ' The title and description are checked separately, so a section may have a
            ' description without a title. In a keyless build, that description then takes the
            ' ordinal the title would have used.
            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                ' With a key such as "display", this entry is
                ' Settings.Section.Description|Key|display. It is separate from the title's
                ' Settings.Section.Title|Key|display, even though both use the same key.
                description = GetTextRecipeLabel(
                    "Settings.Section.Description",
                    descriptionText,
                    key,
                    AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSettingsDescription)
            End If

            ' key goes to DRAVOLIOPage.SettingsSection untrimmed, while the cache used its trimmed
            ' form.
            Return DRAVOLIOPage.SettingsSection(title,
                                           rows,
                                           description,
                                           spacing,
                                           padding,
                                           margin,
                                           key,
                                           useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' In this overload, label, editor and description pass straight through, so no cached
        ''' label is created or given new text and the ordinal does not move.
        ''' </summary>
        Friend Function SettingRow(label As ZenleNor.Controls.DRAVOLIOControlBase,
                                   editor As ZenleNor.Controls.DRAVOLIOControlBase,
                                   Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                   Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional editorWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional editorHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.SettingsRowSpacing,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                   Optional key As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsRow
            ' Twelve arguments pass by position in parameter order. labelColumnWidth, editorWidth,
            ' editorHeight and rowHeight are all size policies, so a misordered pair would still
            ' compile.
            Return DRAVOLIOPage.SettingRow(label,
                                      editor,
                                      description,
                                      labelColumnWidth,
                                      editorWidth,
                                      editorHeight,
                                      rowHeight,
                                      spacing,
                                      padding,
                                      margin,
                                      key,
                                      useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' For example, starting from ordinal 0, SettingRow("Theme", a) then SettingRow("Font", b,
        ''' "Applies everywhere") produce Settings.Row.Label|Ordinal|0, Settings.Row.Label|Ordinal|1
        ''' and Settings.Row.Description|Ordinal|2. If the Theme row later gains a description, the
        ''' Font label moves to Settings.Row.Label|Ordinal|2. That key was never cached, so a new
        ''' label is created for it.
        ''' </summary>
        Friend Function SettingRow(labelText As String,
                                   editor As ZenleNor.Controls.DRAVOLIOControlBase,
                                   Optional descriptionText As String = "",
                                   Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional editorWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional editorHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.SettingsRowSpacing,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                   Optional key As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsRow
            ' The row label is created even for blank text. A keyless row always takes one
            ' ordinal, plus a second one when it has a description.
            Dim label As ZenleNor.Controls.DRAVOLIOLabel = GetTextRecipeLabel(
                "Settings.Row.Label",
                labelText,
                key,
                AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSettingsRowLabel)
            Dim description As ZenleNor.Controls.DRAVOLIOLabel = Nothing
            ' A whitespace-only description counts as blank and adds no label. Text with any
            ' visible character is kept, untrimmed.
            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                ' The description is requested after the label. With a key k, both entries live
                ' under Settings.Row.Label|Key|k and Settings.Row.Description|Key|k, and neither
                ' depends on call order.
                description = GetTextRecipeLabel(
                    "Settings.Row.Description",
                    descriptionText,
                    key,
                    AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSettingsRowDescription)
            End If

            ' The editor control passes through without caching. Only the label and the
            ' description come from the cache.
            Return DRAVOLIOPage.SettingRow(label,
                                      editor,
                                      description,
                                      labelColumnWidth,
                                      editorWidth,
                                      editorHeight,
                                      rowHeight,
                                      spacing,
                                      padding,
                                      margin,
                                      key,
                                      useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' The defaults here are literals, 16 for spacing and 760 for maxContentWidth, not size
        ''' tokens, so changing the page tokens does not change the editor page defaults. Scrolling
        ''' is on by default.
        ''' </summary>
        Friend Function EditorPage(sections As IEnumerable(Of DRAVOLIOFormSection),
                                   Optional title As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                   Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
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
            ' The sections go through unchanged. Any cached labels inside them were requested when
            ' the sections were built, so EditorPage itself records no keys and takes no ordinals.
            Return DRAVOLIOPage.EditorPage(sections,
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
        ''' This overload takes submitArea as one control, like the field overloads of Form, while
        ''' the sections overload above takes actions as a node. Its defaults match the sections
        ''' overload.
        ''' </summary>
        Friend Function EditorPage(fields As IEnumerable(Of DRAVOLIOFormField),
                                   Optional title As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                   Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                   Optional submitArea As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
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
            ' submitAreaWidth and submitAreaHeight take the positions that actionsWidth and
            ' actionsHeight fill in the sections overload, so both DRAVOLIOPage.EditorPage calls
            ' have the same argument shape.
            Return DRAVOLIOPage.EditorPage(fields,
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
        ''' stepTitle is the only required argument. content and actions are layout nodes, and
        ''' progress is its own control slot. By default, scrolling is on and maxContentWidth comes
        ''' from the WizardMaxContentWidth token.
        ''' </summary>
        Friend Function WizardPage(stepTitle As ZenleNor.Controls.DRAVOLIOControlBase,
                                   Optional stepDescription As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                   Optional content As IMASLayoutNode = Nothing,
                                   Optional actions As IMASLayoutNode = Nothing,
                                   Optional progress As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                   Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.WizardPageSpacing,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional maxContentWidth As Single = DRAVOLIOCompositionPageSizeTokens.WizardMaxContentWidth,
                                   Optional scrollEnabled As Boolean = True,
                                   Optional scrollKey As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' Sixteen arguments pass by position. progress sits between actions and spacing, a
            ' slot the other page builders do not have.
            Return DRAVOLIOPage.WizardPage(stepTitle,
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
        ''' This overload takes content as a control, and stepDescription and content are required
        ''' here. The node-content overload keeps both optional.
        ''' </summary>
        Friend Function WizardPage(stepTitle As ZenleNor.Controls.DRAVOLIOControlBase,
                                   stepDescription As ZenleNor.Controls.DRAVOLIOControlBase,
                                   content As ZenleNor.Controls.DRAVOLIOControlBase,
                                   Optional actions As IMASLayoutNode = Nothing,
                                   Optional progress As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                   Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.WizardPageSpacing,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional maxContentWidth As Single = DRAVOLIOCompositionPageSizeTokens.WizardMaxContentWidth,
                                   Optional scrollEnabled As Boolean = True,
                                   Optional scrollKey As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The type of content selects DRAVOLIOPage.WizardPage's control-content overload.
            ' stepDescription and content have no defaults here, so a call with only a title
            ' always resolves to the node overload above.
            Return DRAVOLIOPage.WizardPage(stepTitle,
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
        ''' nextButton is required, and the back and cancel buttons are optional. The default
        ''' spacing is the literal 10, not the FormActionsSpacing token that ActionsRow uses.
        ''' </summary>
        Friend Function WizardActionsRow(nextButton As ZenleNor.Controls.DRAVOLIOControlBase,
                                         Optional backButton As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                         Optional cancelButton As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                         Optional spacing As Single = 10.0F,
                                        Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "",
                                        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The buttons pass in next, back, cancel order, exactly as received. The facade
            ' neither reorders nor checks them.
            Return DRAVOLIOPage.WizardActionsRow(nextButton,
                                           backButton,
                                           cancelButton,
                                           spacing,
                                           padding,
                                           key,
                                           useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Details pages share the settings default for maxContentWidth and scroll by default.
        ''' Their own spacing default is the DetailsPageSpacing token.
        ''' </summary>
        Friend Function DetailsPage(sections As IEnumerable(Of DRAVOLIODetailsSection),
                                    Optional title As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                    Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                    Optional actions As IMASLayoutNode = Nothing,
                                    Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.DetailsPageSpacing,
                                    Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                    Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                    Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                    Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                    Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                    Optional maxContentWidth As Single = DRAVOLIOCompositionPageSizeTokens.SettingsDetailsMaxContentWidth,
                                    Optional scrollEnabled As Boolean = True,
                                    Optional scrollKey As String = "",
                                    Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The sections arrive already built, so any labels inside them were cached by
            ' DetailsSection and DetailsRow, not here.
            Return DRAVOLIOPage.DetailsPage(sections,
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
        ''' In this overload nothing is cached, and the title may be any control, not only a label.
        ''' </summary>
        Friend Function DetailsSection(title As ZenleNor.Controls.DRAVOLIOControlBase,
                                       rows As IEnumerable(Of DRAVOLIODetailsRow),
                                       Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                       Optional spacing As Single = DRAVOLIOCompositionSectionSizeTokens.DetailsSpacing,
                                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                       Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                       Optional key As String = "",
                                       Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection
            ' key passes unchanged. No cache key is built, so nothing trims it.
            Return DRAVOLIOPage.DetailsSection(title,
                                          rows,
                                          description,
                                          spacing,
                                          padding,
                                          margin,
                                          key,
                                          useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' For example, DetailsSection("Info", rows, "More", key:="info") uses
        ''' Details.Section.Title|Key|info and Details.Section.Description|Key|info and takes no
        ''' ordinal. A DetailsRow with the same key does not collide with these, because its kinds
        ''' are Details.Row.Label, Details.Row.Value and Details.Row.Description.
        ''' </summary>
        Friend Function DetailsSection(titleText As String,
                                       rows As IEnumerable(Of DRAVOLIODetailsRow),
                                       Optional descriptionText As String = "",
                                       Optional spacing As Single = DRAVOLIOCompositionSectionSizeTokens.DetailsSpacing,
                                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                       Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                       Optional key As String = "",
                                       Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection
            ' Both labels start as Nothing and stay so for blank text, which is how an absent
            ' title or description reaches DRAVOLIOPage.DetailsSection.
            Dim title As ZenleNor.Controls.DRAVOLIOLabel = Nothing
            Dim description As ZenleNor.Controls.DRAVOLIOLabel = Nothing

            ' A blank title gives Nothing and takes no ordinal, the same rule as SettingsSection.
            If Not String.IsNullOrWhiteSpace(titleText) Then
                ' On a cache hit, this returns the label from an earlier call and only its Text
                ' changes, so CreateDetailsTitle does not run again for it.
                title = GetTextRecipeLabel(
                    "Details.Section.Title",
                    titleText,
                    key,
                    AddressOf DRAVOLIOPageLabelRecipeFactory.CreateDetailsTitle)
            End If

            ' This check is separate from the title check. In a keyless section with only a
            ' description, the description takes the next ordinal.
            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                description = GetTextRecipeLabel(
                    "Details.Section.Description",
                    descriptionText,
                    key,
                    AddressOf DRAVOLIOPageLabelRecipeFactory.CreateDetailsDescription)
            End If

            ' key reaches DRAVOLIOPage.DetailsSection as written, even though the cache entries
            ' above used its trimmed form.
            Return DRAVOLIOPage.DetailsSection(title,
                                          rows,
                                          description,
                                          spacing,
                                          padding,
                                          margin,
                                          key,
                                          useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' In this overload, label, valueControl and description go straight through, so the value
        ''' can be any control, not the text label the string overload builds.
        ''' </summary>
        Friend Function DetailsRow(label As ZenleNor.Controls.DRAVOLIOControlBase,
                                   valueControl As ZenleNor.Controls.DRAVOLIOControlBase,
                                   Optional description As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                   Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional valueWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional valueHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.DetailsRowSpacing,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                   Optional key As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsRow
            ' Twelve positional arguments follow parameter order. valueWidth, valueHeight and
            ' rowHeight are size policies that would still compile if swapped.
            Return DRAVOLIOPage.DetailsRow(label,
                                      valueControl,
                                      description,
                                      labelColumnWidth,
                                      valueWidth,
                                      valueHeight,
                                      rowHeight,
                                      spacing,
                                      padding,
                                      margin,
                                      key,
                                      useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' For a keyless example starting at ordinal 7, DetailsRow("Size", "12 MB") takes
        ''' Details.Row.Label|Ordinal|7 and Details.Row.Value|Ordinal|8. Adding a description takes
        ''' Details.Row.Description|Ordinal|9. Each keyless DetailsRow advances the ordinal by two,
        ''' or by three with a description.
        ''' </summary>
        Friend Function DetailsRow(labelText As String,
                                   valueText As String,
                                   Optional descriptionText As String = "",
                                   Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional valueWidth As DRAVOLIOSizePolicy = Nothing,
                                   Optional valueHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                                   Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.DetailsRowSpacing,
                                   Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                   Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                   Optional key As String = "",
                                   Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsRow
            ' The label and the value are both created even for blank text. Each always takes a
            ' cache entry, and without a key each takes an ordinal.
            Dim label As ZenleNor.Controls.DRAVOLIOLabel = GetTextRecipeLabel(
                "Details.Row.Label",
                labelText,
                key,
                AddressOf DRAVOLIOPageLabelRecipeFactory.CreateDetailsRowLabel)
            ' The value is cached under its own kind, so the label and value for one key are
            ' separate label objects.
            Dim value As ZenleNor.Controls.DRAVOLIOLabel = GetTextRecipeLabel(
                "Details.Row.Value",
                valueText,
                key,
                AddressOf DRAVOLIOPageLabelRecipeFactory.CreateDetailsValue)
            Dim description As ZenleNor.Controls.DRAVOLIOLabel = Nothing
            ' A whitespace-only description adds nothing. The label and value are requested first,
            ' so a keyless description always has the highest of the row's ordinals.
            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                description = GetTextRecipeLabel(
                    "Details.Row.Description",
                    descriptionText,
                    key,
                    AddressOf DRAVOLIOPageLabelRecipeFactory.CreateDetailsRowDescription)
            End If

            ' value, a cached label, fills the valueControl slot of DRAVOLIOPage.DetailsRow.
            Return DRAVOLIOPage.DetailsRow(label,
                                      value,
                                      description,
                                      labelColumnWidth,
                                      valueWidth,
                                      valueHeight,
                                      rowHeight,
                                      spacing,
                                      padding,
                                      margin,
                                      key,
                                      useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' The control overload forwards without caching. The string overload below routes its text
        ''' through cached labels.
        ''' </summary>
        Friend Function EmptyStatePage(title As ZenleNor.Controls.DRAVOLIOControlBase,
                                       Optional message As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                       Optional actions As IMASLayoutNode = Nothing,
                                       Optional illustration As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                       Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.EmptyStateSpacing,
                                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                       Optional maxContentWidth As Single = DRAVOLIOCompositionPageSizeTokens.EmptyStateMaxContentWidth,
                                       Optional centerVertically As Boolean = True,
                                       Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The empty-state builders take no scrollKey and no key, so this overload touches
            ' neither the runtime nor the label cache.
            Return DRAVOLIOPage.EmptyStatePage(title,
                                          message,
                                          actions,
                                          illustration,
                                          spacing,
                                          padding,
                                          maxContentWidth,
                                          centerVertically,
                                          useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' For example, if this is the first keyless label of a build, EmptyStatePage("Nothing
        ''' here", "Add an item") produces EmptyState.Title|Ordinal|0 and
        ''' EmptyState.Message|Ordinal|1. There is no key parameter, so two empty states in one
        ''' build are told apart only by their order.
        ''' </summary>
        Friend Function EmptyStatePage(titleText As String,
                                       Optional messageText As String = "",
                                       Optional actions As IMASLayoutNode = Nothing,
                                       Optional illustration As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                       Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.EmptyStateSpacing,
                                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                       Optional maxContentWidth As Single = DRAVOLIOCompositionPageSizeTokens.EmptyStateMaxContentWidth,
                                       Optional centerVertically As Boolean = True,
                                       Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' No key is passed, so empty-state labels are always positional. The title takes an
            ' ordinal even when titleText is blank.
            Dim title As ZenleNor.Controls.DRAVOLIOLabel = GetTextRecipeLabel(
                "EmptyState.Title",
                titleText,
                String.Empty,
                AddressOf DRAVOLIOPageLabelRecipeFactory.CreateEmptyStateTitle)
            ' For an absent message, Nothing goes to DRAVOLIOPage, the same value the control
            ' overload passes when its message is omitted.
            Dim message As ZenleNor.Controls.DRAVOLIOLabel = Nothing
            ' A blank message adds no label and takes no ordinal, so the title's ordinal is the
            ' same with or without a message.
            If Not String.IsNullOrWhiteSpace(messageText) Then
                ' String.Empty as the explicit key is treated as no key by
                ' BuildTextRecipeCacheKey, so this call always takes an ordinal.
                message = GetTextRecipeLabel(
                    "EmptyState.Message",
                    messageText,
                    String.Empty,
                    AddressOf DRAVOLIOPageLabelRecipeFactory.CreateEmptyStateMessage)
            End If

            ' actions and illustration pass through without caching. Only the title and the
            ' message come from the label cache.
            Return DRAVOLIOPage.EmptyStatePage(title,
                                          message,
                                          actions,
                                          illustration,
                                          spacing,
                                          padding,
                                          maxContentWidth,
                                          centerVertically,
                                          useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Resetting the ordinal lets keyless labels line up with the previous build. Used keys are
        ''' cleared here, but nothing is removed until EndLayoutFactoryBuild. Calling this again
        ''' mid-build restarts the numbering while labels already handed out stay cached.
        ''' </summary>
        Friend Sub BeginLayoutFactoryBuild()
            ' Resetting to 0 makes the first keyless label of this build map to the same cache key
            ' as the first keyless label of the previous build, for example
            ' Form.Field.Label|Ordinal|0 in both.
            _textRecipeBuildOrdinal = 0
            ' Clearing drops the record of earlier requests. If Begin is called twice without End,
            ' labels requested between the two calls are forgotten, and End removes them unless
            ' they are requested again after the second Begin.
            _textRecipeUsedKeys.Clear()
            ' The flag is set last. From here on, each GetTextRecipeLabel call records its cache
            ' key.
            _isInsideLayoutFactoryBuild = True
        End Sub

        ''' <summary>
        ''' For example, build one requests A, B and C. Build two, after Begin, requests only A and
        ''' C. End then removes B, keeps A and C, clears the used-key set and closes the build. If
        ''' build three asks for B again, the factory creates a new label for it.
        ''' </summary>
        Friend Sub EndLayoutFactoryBuild()
            ' Pruning happens only while a build is open. Calling this without
            ' BeginLayoutFactoryBuild, calling it twice in a row, or calling it after
            ' ClearTextRecipeCache does nothing. Any cached label not requested since the last
            ' BeginLayoutFactoryBuild is dropped, including labels created by calls made outside a
            ' build.
            If _isInsideLayoutFactoryBuild Then
                ' The keys are copied first because the .NET Framework Dictionary throws
                ' InvalidOperationException when an entry is removed while its Keys collection is
                ' being enumerated.
                For Each cacheKey As String In New List(Of String)(_textRecipeControls.Keys)
                    ' Contains uses the set's ordinal comparer, the same comparison as the cache
                    ' dictionary, so keys match exactly as stored.
                    If Not _textRecipeUsedKeys.Contains(cacheKey) Then
                        ' This only removes the label from the cache and nothing here disposes it.
                        ' The next build that asks for this key gets a new label from the factory.
                        _textRecipeControls.Remove(cacheKey)
                    End If
                Next

                ' After this, calls still create and reuse labels but are not recorded, and the
                ' ordinal keeps climbing until the next BeginLayoutFactoryBuild.
                _textRecipeUsedKeys.Clear()
                _isInsideLayoutFactoryBuild = False
            End If
        End Sub

        ''' <summary>
        ''' This drops every cached label and closes any open build. A following
        ''' EndLayoutFactoryBuild does nothing, and the next keyless label starts again at ordinal
        ''' 0.
        ''' </summary>
        Friend Sub ClearTextRecipeCache()
            ' Entries are dropped without disposing the labels. A caller still holding a label
            ' keeps its reference, but the cache will not return that label again.
            _textRecipeControls.Clear()
            _textRecipeUsedKeys.Clear()
            ' With the ordinal at 0 and the flag False, calls made before the next Begin number
            ' from 0 again but are not recorded.
            _textRecipeBuildOrdinal = 0
            _isInsideLayoutFactoryBuild = False
        End Sub

        ''' <summary>
        ''' Every string overload uses this method. It returns the cached label for the kind plus a
        ''' key or position, creates it through factory on a miss, then sets its Text. Each of the
        ''' fourteen kinds used in this file is paired with exactly one factory, so a cache hit
        ''' returns a label built by that kind's factory. AddressOf always yields a delegate, so the
        ''' null check never fires for these callers.
        ''' </summary>
        Private Function GetTextRecipeLabel(kind As String,
                                            text As String,
                                            explicitKey As String,
                                            factory As Func(Of String, ZenleNor.Controls.DRAVOLIOLabel)) As ZenleNor.Controls.DRAVOLIOLabel
            ' This check runs before the cache key is built, so a missing factory throws without
            ' taking an ordinal.
            If factory Is Nothing Then Throw New ArgumentNullException(NameOf(factory))

            ' The cache key is built on every call, hit or miss, so a keyless call takes an
            ' ordinal even when it reuses a cached label.
            Dim cacheKey As String = BuildTextRecipeCacheKey(kind, explicitKey)
            Dim label As ZenleNor.Controls.DRAVOLIOLabel = Nothing
            ' An entry holding Nothing counts as a miss and is replaced. The factory must return a
            ' label, because a Nothing result fails at the Text assignment below.
            If Not _textRecipeControls.TryGetValue(cacheKey, label) OrElse label Is Nothing Then
                ' The factory receives the text only when the label is first created. Whatever the
                ' factory sets on the label at that point stays for every later reuse; only Text
                ' is refreshed.
                label = factory(If(text, String.Empty))
                ' The indexer is used, not Add, because in the Nothing-entry case the key already
                ' exists and Add would throw.
                _textRecipeControls(cacheKey) = label
            End If

            ' Text is set on every call, not just on creation, because a reused label still holds
            ' the text from the call that last used it. Null text becomes an empty string.
            label.Text = If(text, String.Empty)
            ' Keys are recorded only during a build. Outside a build the ordinal is not reset, so
            ' each keyless call gets a new key and a new label.
            If _isInsideLayoutFactoryBuild Then
                ' HashSet.Add ignores a key that is already present, so asking for the same keyed
                ' label twice in one build records it once.
                _textRecipeUsedKeys.Add(cacheKey)
            End If
            ' The caller receives the same object the cache holds, so a later call with the same
            ' cache key changes the Text of this caller's label.
            Return label
        End Function

        ''' <summary>
        ''' This builds the dictionary key as kind|Key|key or kind|Ordinal|n. The fixed Key and
        ''' Ordinal segments keep keyed and positional entries apart, since no kind used here
        ''' contains a pipe: key "0" gives Form.Field.Label|Key|0, never Form.Field.Label|Ordinal|0.
        ''' </summary>
        Private Function BuildTextRecipeCacheKey(kind As String,
                                                 explicitKey As String) As String
            ' A null or blank kind falls back to "Label". Every caller here passes a fixed,
            ' non-blank kind.
            Dim normalizedKind As String = If(kind, String.Empty).Trim()
            ' The fallback applies only to a blank kind. A kind with surrounding spaces is trimmed
            ' first, so " Details.Row.Label " maps to the same entries as Details.Row.Label.
            If normalizedKind.Length = 0 Then normalizedKind = "Label"

            ' Trimming Nothing gives an empty string, so Nothing, "" and "   " all take the
            ' positional path below.
            Dim normalizedKey As String = If(explicitKey, String.Empty).Trim()
            ' A non-blank explicit key ties the label to kind plus key, whatever the call order,
            ' and it does not take an ordinal. Keys are trimmed and compared ordinally, so " name"
            ' and "name" share a label while "Name" and "name" do not. Two calls of the same kind
            ' with the same key in one build receive the same label object, and the later text
            ' replaces the earlier.
            If normalizedKey.Length > 0 Then
                ' For example, kind Settings.Row.Label with key "theme" gives
                ' Settings.Row.Label|Key|theme, and the counter keeps its value.
                Return normalizedKind & "|Key|" & normalizedKey
            End If

            ' Keyless labels are matched across rebuilds by call position alone. The counter is
            ' shared by all kinds. For example, a build that calls Field("Name"), Field("Email")
            ' and then SettingRow("Theme"), all without keys, produces Form.Field.Label|Ordinal|0,
            ' Form.Field.Label|Ordinal|1 and Settings.Row.Label|Ordinal|2. A later build reuses
            ' those labels only if the same keyless calls happen in the same order. Inserting one
            ' keyless call earlier shifts every later ordinal by one. The later labels are then
            ' either newly created or taken from a different call of the same kind.
            Dim ordinal As Integer = _textRecipeBuildOrdinal
            ' The counter is read before it is increased, so the first keyless label after a reset
            ' gets 0, and the current value equals the number of keyless labels handed out since
            ' that reset.
            _textRecipeBuildOrdinal += 1
            ' InvariantCulture keeps the number's text independent of the thread's culture, so the
            ' same ordinal always gives the same key string.
            Return normalizedKind & "|Ordinal|" & ordinal.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Every builder that takes a scrollKey passes it through the runtime here instead of
        ''' handing it to DRAVOLIOPage as given, including the empty default.
        ''' </summary>
        Private Function BuildHostScrollKey(scrollKey As String) As String
            ' scrollKey is not checked here. Whatever the caller passed, including Nothing, goes
            ' to the runtime unchanged.
            Return _runtime.BuildScrollKey(scrollKey)
        End Function

        ''' <summary>
        ''' This returns whatever the runtime's SetLayout reports; the facade adds no handling of
        ''' its own.
        ''' </summary>
        Friend Function Show(page As IMASLayoutNode) As Boolean
            ' page is passed unchanged, cached labels included. The facade does not open or close
            ' a label build around this call.
            Return _runtime.SetLayout(page)
        End Function

        ''' <summary>
        ''' The factory and applyImmediately are handed to the runtime unchanged.
        ''' </summary>
        Friend Function ShowFactory(factory As Func(Of IMASLayoutNode),
                                    Optional applyImmediately As Boolean = True) As Boolean
            ' The facade does not call BeginLayoutFactoryBuild or EndLayoutFactoryBuild around
            ' factory. A factory whose unused labels should be pruned must make those calls
            ' itself.
            Return _runtime.SetLayoutFactory(factory, applyImmediately)
        End Function
    End Class
End Namespace
