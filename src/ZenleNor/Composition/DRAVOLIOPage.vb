' Builds layout-node trees for stock page shapes (forms, editor, settings, details, empty-state,
' wizard and selection-dialog pages) by stacking controls and nodes with
' DRAVOLIOComposition.Vertical, and action buttons with DRAVOLIOComposition.Horizontal. Overloads
' that take strings turn them into labels through DRAVOLIOPageLabelRecipeFactory and then call the
' overload that takes controls, so both paths share one layout. The section-based pages all go
' through BuildSectionTemplatePage, which appends the header, then the sections, then actions,
' then wraps the stack for scrolling or width capping. With useDefaultVisualPolish on, empty
' padding and every margin come from DRAVOLIOCompositionPageSizeTokens; with it off, margins are
' None and padding passes through as given. No state is kept between calls.
Option Strict On
Option Explicit On
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Namespace ZenleNor.Composition
    ''' <summary>
    ''' The class holds only shared members, and its constructor is private, so it serves as a
    ''' static factory and is never instantiated.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOPage
        ''' <summary>
        ''' Spacing defaults for the optional spacing parameters: page spacing feeds the generic
        ''' Vertical overloads, form spacing the Form and EditorPage builders, section and field
        ''' spacing the Section and Field factories, and actions spacing the action rows.
        ''' </summary>
        Private Const DEFAULT_PAGE_SPACING As Single = 12.0!
        Private Const DEFAULT_FORM_SPACING As Single = 16.0!
        Private Const DEFAULT_FORM_SECTION_SPACING As Single = 14.0!
        Private Const DEFAULT_FORM_FIELD_SPACING As Single = 14.0!
        Private Const DEFAULT_FORM_ACTIONS_SPACING As Single = 10.0!
        Private Const DEFAULT_HEADER_HEIGHT As Single = 44.0!
        Private Const DEFAULT_DESCRIPTION_HEIGHT As Single = 44.0!
        Private Const DEFAULT_ACTIONS_HEIGHT As Single = 44.0!
        Private Const DEFAULT_ACTIONS_WIDTH As Single = 220.0!
        Private Const DEFAULT_FIELD_HEIGHT As Single = 44.0!
        ''' <summary>
        ''' Order of the stack is title, description, the given field items, then the submit area.
        ''' Title and description span the full width (Fill 1) with Auto height unless a policy is
        ''' given. The submit area is aligned End and sized Auto by default, so it sits at the end
        ''' of its row instead of stretching.
        ''' </summary>
        Public Shared Function Form(
            fields As IEnumerable(Of DRAVOLIOLayoutItem),
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional submitArea As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DEFAULT_FORM_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
            Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = 0.0!,
            Optional scrollEnabled As Boolean = False,
            Optional scrollKey As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' The items are collected in a list first, because each optional part is added only
            ' when present, and the final count is not known in advance.
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            ' A missing title adds no row at all, rather than an empty row, so it leaves no
            ' spacing gap behind.
            If title IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(title, DRAVOLIOSizePolicy.Fill(1.0!), If(titleHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.Stretch, ResolveFormTitleMargin(useDefaultVisualPolish), ""))
            End If

            If description IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(description, DRAVOLIOSizePolicy.Fill(1.0!), If(descriptionHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.Stretch, ResolveFormDescriptionMargin(useDefaultVisualPolish), ""))
            End If

            ' Field items are appended in the order they are enumerated, as they come, with no
            ' re-sizing; a Nothing collection just yields a page without fields.
            If fields IsNot Nothing Then
                For Each field As DRAVOLIOLayoutItem In fields
                    items.Add(field)
                Next
            End If

            ' The submit area is added after every field, which keeps it last in the vertical
            ' stack.
            If submitArea IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(submitArea, If(submitAreaWidth, DRAVOLIOSizePolicy.Auto()), If(submitAreaHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.End, ResolveFormActionsMargin(useDefaultVisualPolish), ""))
            End If

            ' Spacing goes through SafeSpacing and padding through ResolveFormPadding, so an empty
            ' padding becomes the form-page token when polish is on.
            Dim layout As IMASLayoutNode = DRAVOLIOComposition.Vertical(
                items.ToArray(),
                SafeSpacing(spacing),
                ResolveFormPadding(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Stretch)

            ' Scrolling takes precedence over the width cap: maxContentWidth is handed to the
            ' scroll node's constructor, and WrapMaxContentWidth is not applied. A Nothing
            ' scrollKey is turned into String.Empty first.
            If scrollEnabled Then
                Return New DRAVOLIOVerticalScrollLayoutNode(layout, If(scrollKey, String.Empty), maxContentWidth, Nothing)
            End If

            ' Without scrolling, a maxContentWidth of 0 (the default) returns the stack unwrapped;
            ' a finite positive value centers it in a fixed-width column.
            Return WrapMaxContentWidth(layout, maxContentWidth)
        End Function
        ''' <summary>
        ''' Overload for typed form fields: each field turns itself into a layout item through
        ''' ToLayoutItem, and the result feeds the item-based Form, so both overloads produce the
        ''' same structure.
        ''' </summary>
        Public Shared Function Form(
            fields As IEnumerable(Of DRAVOLIOFormField),
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional submitArea As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DEFAULT_FORM_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
            Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = 0.0!,
            Optional scrollEnabled As Boolean = False,
            Optional scrollKey As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' Null fields are skipped. The converted items are passed as DRAVOLIOLayoutItem(), which
            ' selects the item overload of Form rather than this one.
            Dim layoutFields As New List(Of DRAVOLIOLayoutItem)()

            ' The fields are converted eagerly into a list, so the source sequence is enumerated
            ' exactly once, here.
            If fields IsNot Nothing Then
                For Each formField As DRAVOLIOFormField In fields
                    If formField IsNot Nothing Then
                        layoutFields.Add(formField.ToLayoutItem())
                    End If
                Next
            End If

            ' Every optional argument is forwarded unchanged, so the EditorPage defaults (760
            ' width and scrolling) survive the hop through this overload.
            Return Form(layoutFields.ToArray(), title, description, submitArea, spacing, padding, titleHeight, descriptionHeight, submitAreaWidth, submitAreaHeight, maxContentWidth, scrollEnabled, scrollKey, useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Section-based form: each section becomes one layout item, placed between the header and
        ''' the actions. Actions are a ready-made node here, such as the result of ActionsRow,
        ''' rather than a single control as in the field overloads.
        ''' </summary>
        Public Shared Function Form(
            sections As IEnumerable(Of DRAVOLIOFormSection),
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional actions As IMASLayoutNode = Nothing,
            Optional spacing As Single = DEFAULT_FORM_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
            Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = 0.0!,
            Optional scrollEnabled As Boolean = False,
            Optional scrollKey As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' The lambda and the padding resolver are the only parts that differ between the form,
            ' settings and details pages. Passing ResolveFormPadding gives form pages the same
            ' empty-padding default as the field-based Form.
            Return BuildSectionTemplatePage(
                sections,
                Function(section) section.ToLayoutItem(),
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
                scrollKey,
                useDefaultVisualPolish,
                AddressOf ResolveFormPadding)
        End Function
        ''' <summary>
        ''' Thin factory over the DRAVOLIOFormSection constructor, with every argument passed
        ''' positionally in the same order, so the constructor's parameter order must stay in step
        ''' with this call.
        ''' </summary>
        Public Shared Function Section(
            title As DRAVOLIOControlBase,
            fields As IEnumerable(Of DRAVOLIOFormField),
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DEFAULT_FORM_SECTION_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOFormSection

            Return New DRAVOLIOFormSection(title, fields, description, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' A title label is always created from titleText, even when it is blank, while a
        ''' description label is made only for non-whitespace text. This differs from
        ''' SettingsSection and DetailsSection, which drop a blank title.
        ''' </summary>
        Public Shared Function Section(
            titleText As String,
            fields As IEnumerable(Of DRAVOLIOFormField),
            Optional descriptionText As String = "",
            Optional spacing As Single = DEFAULT_FORM_SECTION_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOFormSection

            ' The label recipe chooses the section-title styling, so callers of this overload get
            ' the same look without building a label themselves.
            Dim titleLabel As DRAVOLIOLabel = DRAVOLIOPageLabelRecipeFactory.CreateSectionTitle(titleText)
            Dim descriptionLabel As DRAVOLIOLabel = Nothing
            ' A blank or whitespace description becomes Nothing, which the section constructor
            ' receives as the absent description.
            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                descriptionLabel = DRAVOLIOPageLabelRecipeFactory.CreateSectionDescription(descriptionText)
            End If

            Return Section(
                titleLabel,
                fields,
                descriptionLabel,
                spacing,
                padding,
                margin,
                key,
                useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Thin factory over the DRAVOLIOFormField constructor. Width, height and row policies left
        ''' as Nothing are passed on as Nothing, so whatever defaults apply are decided by
        ''' DRAVOLIOFormField, not here.
        ''' </summary>
        Public Shared Function Field(
            labelControl As DRAVOLIOControlBase,
            fieldControl As DRAVOLIOControlBase,
            Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
            Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
            Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
            Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
            Optional spacing As Single = DEFAULT_FORM_FIELD_SPACING,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "") As DRAVOLIOFormField
            Return New DRAVOLIOFormField(labelControl, fieldControl, labelWidth, fieldWidth, fieldHeight, rowHeight, spacing, margin, key)
        End Function
        ''' <summary>
        ''' The label text is always turned into a form-field label through the recipe factory, even
        ''' when it is empty, and then the control-based overload builds the field.
        ''' </summary>
        Public Shared Function Field(
            labelText As String,
            fieldControl As DRAVOLIOControlBase,
            Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
            Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
            Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
            Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
            Optional spacing As Single = DEFAULT_FORM_FIELD_SPACING,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "") As DRAVOLIOFormField
            Return Field(
                DRAVOLIOPageLabelRecipeFactory.CreateFormFieldLabel(labelText),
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
        ''' Unlike Actions, which defaults to Auto width and End alignment, this helper fills the
        ''' width and stretches, which suits the full-row content in a Vertical stack.
        ''' </summary>
        Public Shared Function Item(
            control As DRAVOLIOControlBase,
            Optional height As DRAVOLIOSizePolicy = Nothing,
            Optional width As DRAVOLIOSizePolicy = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "") As DRAVOLIOLayoutItem
            ' The parameters come height first, but DRAVOLIOComposition.Item takes width first, so the
            ' two are passed in swapped order. By default the item takes full width and Auto
            ' height, with no margin.
            Return DRAVOLIOComposition.Item(control, If(width, DRAVOLIOSizePolicy.Fill(1.0!)), If(height, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.Stretch, margin, key)
        End Function
        ''' <summary>
        ''' The secondary control is added before the primary, so in the resulting horizontal row
        ''' the primary action comes last. Either one may be Nothing and is then left out; with both
        ''' missing, the row has no children.
        ''' </summary>
        Public Shared Function ActionsRow(
            primary As DRAVOLIOControlBase,
            Optional secondary As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DEFAULT_FORM_ACTIONS_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' A fresh list is built so that the optional controls can be filtered and ordered
            ' before they reach the collection overload.
            Dim controls As New List(Of DRAVOLIOControlBase)()
            If secondary IsNot Nothing Then
                controls.Add(secondary)
            End If
            If primary IsNot Nothing Then
                controls.Add(primary)
            End If
            ' The ordered controls go to the collection overload, which assigns keys by position,
            ' so the secondary gets suffix 0 and the primary suffix 1 when both are present.
            Return ActionsRow(controls.ToArray(), spacing, padding, key, useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Lays the given controls out in one horizontal row, each sized Auto in both directions
        ''' and centered on the cross axis with no margin. Nothing entries are skipped.
        ''' </summary>
        Public Shared Function ActionsRow(
            controls As IEnumerable(Of DRAVOLIOControlBase),
            Optional spacing As Single = DEFAULT_FORM_ACTIONS_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            Dim items As New List(Of DRAVOLIOLayoutItem)()
            If controls IsNot Nothing Then
                ' i counts only the controls actually added, so skipped Nothing entries leave no
                ' gaps in the key suffixes.
                Dim i As Integer = 0
                For Each c In controls
                    If c IsNot Nothing Then
                        ' With key "save" and controls {a, Nothing, b}, the children get "save.0"
                        ' and "save.1". An empty or Nothing key gives every child String.Empty.
                        ' InvariantCulture keeps the digits the same under any thread culture.
                        Dim childKey As String = If(String.IsNullOrEmpty(key), String.Empty, key & "." & i.ToString(System.Globalization.CultureInfo.InvariantCulture))
                        ' Auto on both axes lets each button keep its own size. Center alignment
                        ' lines buttons of different heights up on the same middle line.
                        items.Add(DRAVOLIOComposition.Item(c, DRAVOLIOSizePolicy.Auto(), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Center, Nothing, childKey))
                        i += 1
                    End If
                Next
            End If
            ' Row spacing goes through SafeSpacing, and padding through ResolveActionsPadding, so
            ' an empty padding picks up the actions token when polish is on.
            Return DRAVOLIOComposition.Horizontal(items.ToArray(), SafeSpacing(spacing), ResolveActionsPadding(padding, useDefaultVisualPolish), DRAVOLIOLayoutAlignment.Center)
        End Function
        ''' <summary>
        ''' Wraps a single control as an actions item: Auto width and height by default and End
        ''' alignment, so it keeps its natural size at the far end. Parameters here come width
        ''' first, which matches DRAVOLIOComposition.Item directly, unlike Item above.
        ''' </summary>
        Public Shared Function Actions(
            control As DRAVOLIOControlBase,
            Optional width As DRAVOLIOSizePolicy = Nothing,
            Optional height As DRAVOLIOSizePolicy = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "") As DRAVOLIOLayoutItem
            ' A margin left as Nothing reaches the item as Nothing; no polish margin is applied by
            ' this helper.
            Return DRAVOLIOComposition.Item(control, If(width, DRAVOLIOSizePolicy.Auto()), If(height, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.End, margin, key)
        End Function
        ''' <summary>
        ''' Same as the section-based Form, but with different defaults: content is capped at 760
        ''' wide and scrolling is on. Every argument is forwarded in order.
        ''' </summary>
        Public Shared Function EditorPage(
            sections As IEnumerable(Of DRAVOLIOFormSection),
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional actions As IMASLayoutNode = Nothing,
            Optional spacing As Single = DEFAULT_FORM_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
            Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = 760.0!,
            Optional scrollEnabled As Boolean = True,
            Optional scrollKey As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            Return Form(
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
                scrollKey,
                useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Field-based counterpart of the section EditorPage: the same 760 width cap and scrolling
        ''' defaults, forwarded to the field-based Form.
        ''' </summary>
        Public Shared Function EditorPage(
            fields As IEnumerable(Of DRAVOLIOFormField),
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional submitArea As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DEFAULT_FORM_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
            Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = 760.0!,
            Optional scrollEnabled As Boolean = True,
            Optional scrollKey As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            Return Form(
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
                scrollKey,
                useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Settings page built from settings sections through the shared template. Spacing and max
        ''' width default to the settings tokens, scrolling is on, and empty padding resolves to the
        ''' settings-page padding token.
        ''' </summary>
        Public Shared Function SettingsPage(
            sections As IEnumerable(Of DRAVOLIOSettingsSection),
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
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

            ' The lambda binds to DRAVOLIOSettingsSection.ToLayoutItem through type inference on
            ' TSection. ResolveSettingsPagePadding is the only settings-specific choice made here.
            Return BuildSectionTemplatePage(
                sections,
                Function(section) section.ToLayoutItem(),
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
                scrollKey,
                useDefaultVisualPolish,
                AddressOf ResolveSettingsPagePadding)
        End Function
        ''' <summary>
        ''' Thin factory over the DRAVOLIOSettingsSection constructor, with the arguments in
        ''' constructor order and spacing defaulting to the settings section token.
        ''' </summary>
        Public Shared Function SettingsSection(
            title As DRAVOLIOControlBase,
            rows As IEnumerable(Of DRAVOLIOSettingsRow),
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DRAVOLIOCompositionSectionSizeTokens.SettingsSpacing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection

            Return New DRAVOLIOSettingsSection(title, rows, description, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Both the title and the description labels are created only for non-whitespace text, so a
        ''' blank titleText passes Nothing as the title to the control-based overload.
        ''' </summary>
        Public Shared Function SettingsSection(
            titleText As String,
            rows As IEnumerable(Of DRAVOLIOSettingsRow),
            Optional descriptionText As String = "",
            Optional spacing As Single = DRAVOLIOCompositionSectionSizeTokens.SettingsSpacing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection

            Dim titleLabel As DRAVOLIOLabel = Nothing
            Dim descriptionLabel As DRAVOLIOLabel = Nothing

            ' IsNullOrWhiteSpace also covers Nothing, so a missing title string takes the same
            ' path as a blank one.
            If Not String.IsNullOrWhiteSpace(titleText) Then
                titleLabel = DRAVOLIOPageLabelRecipeFactory.CreateSettingsTitle(titleText)
            End If

            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                descriptionLabel = DRAVOLIOPageLabelRecipeFactory.CreateSettingsDescription(descriptionText)
            End If

            Return SettingsSection(
                titleLabel,
                rows,
                descriptionLabel,
                spacing,
                padding,
                margin,
                key,
                useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Thin factory over the DRAVOLIOSettingsRow constructor. Column, editor and row sizing
        ''' left as Nothing are passed on for the row type to resolve.
        ''' </summary>
        Public Shared Function SettingRow(
            label As DRAVOLIOControlBase,
            editor As DRAVOLIOControlBase,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
            Optional editorWidth As DRAVOLIOSizePolicy = Nothing,
            Optional editorHeight As DRAVOLIOSizePolicy = Nothing,
            Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
            Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.SettingsRowSpacing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsRow

            Return New DRAVOLIOSettingsRow(
                label,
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
        ''' The row label is created unconditionally from labelText, while the description label
        ''' exists only for non-whitespace text. The editor control passes through untouched.
        ''' </summary>
        Public Shared Function SettingRow(
            labelText As String,
            editor As DRAVOLIOControlBase,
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

            ' The settings-row label recipe is used here, not the form-field one, so settings rows
            ' keep their own label styling.
            Dim labelControl As DRAVOLIOLabel = DRAVOLIOPageLabelRecipeFactory.CreateSettingsRowLabel(labelText)
            Dim descriptionLabel As DRAVOLIOLabel = Nothing

            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                descriptionLabel = DRAVOLIOPageLabelRecipeFactory.CreateSettingsRowDescription(descriptionText)
            End If

            Return SettingRow(
                labelControl,
                editor,
                descriptionLabel,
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
        ''' Details page built like the settings page, but with the details spacing token and the
        ''' details padding resolver. The max content width token is shared with settings pages.
        ''' </summary>
        Public Shared Function DetailsPage(
            sections As IEnumerable(Of DRAVOLIODetailsSection),
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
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

            Return BuildSectionTemplatePage(
                sections,
                Function(section) section.ToLayoutItem(),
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
                scrollKey,
                useDefaultVisualPolish,
                AddressOf ResolveDetailsPagePadding)
        End Function
        ''' <summary>
        ''' Thin factory over the DRAVOLIODetailsSection constructor, with the arguments in
        ''' constructor order.
        ''' </summary>
        Public Shared Function DetailsSection(
            title As DRAVOLIOControlBase,
            rows As IEnumerable(Of DRAVOLIODetailsRow),
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DRAVOLIOCompositionSectionSizeTokens.DetailsSpacing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection

            Return New DRAVOLIODetailsSection(title, rows, description, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' As with SettingsSection, a blank title or description becomes Nothing rather than an
        ''' empty label.
        ''' </summary>
        Public Shared Function DetailsSection(
            titleText As String,
            rows As IEnumerable(Of DRAVOLIODetailsRow),
            Optional descriptionText As String = "",
            Optional spacing As Single = DRAVOLIOCompositionSectionSizeTokens.DetailsSpacing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection

            Dim titleLabel As DRAVOLIOLabel = Nothing
            Dim descriptionLabel As DRAVOLIOLabel = Nothing

            If Not String.IsNullOrWhiteSpace(titleText) Then
                titleLabel = DRAVOLIOPageLabelRecipeFactory.CreateDetailsTitle(titleText)
            End If

            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                descriptionLabel = DRAVOLIOPageLabelRecipeFactory.CreateDetailsDescription(descriptionText)
            End If

            Return DetailsSection(
                titleLabel,
                rows,
                descriptionLabel,
                spacing,
                padding,
                margin,
                key,
                useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Thin factory over the DRAVOLIODetailsRow constructor. The value is any control, not only
        ''' text.
        ''' </summary>
        Public Shared Function DetailsRow(
            label As DRAVOLIOControlBase,
            valueControl As DRAVOLIOControlBase,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
            Optional valueWidth As DRAVOLIOSizePolicy = Nothing,
            Optional valueHeight As DRAVOLIOSizePolicy = Nothing,
            Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
            Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.DetailsRowSpacing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsRow

            Return New DRAVOLIODetailsRow(
                label,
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
        ''' Text overload: both the label and the value are turned into labels unconditionally, so a
        ''' blank valueText still yields a value label. Only the description is optional.
        ''' </summary>
        Public Shared Function DetailsRow(
            labelText As String,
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

            ' Label and value use separate recipes, so the two columns can be styled differently
            ' by the factory.
            Dim labelControl As DRAVOLIOLabel = DRAVOLIOPageLabelRecipeFactory.CreateDetailsRowLabel(labelText)
            Dim valueControl As DRAVOLIOLabel = DRAVOLIOPageLabelRecipeFactory.CreateDetailsValue(valueText)
            Dim descriptionLabel As DRAVOLIOLabel = Nothing

            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                descriptionLabel = DRAVOLIOPageLabelRecipeFactory.CreateDetailsRowDescription(descriptionText)
            End If

            Return DetailsRow(
                labelControl,
                valueControl,
                descriptionLabel,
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
        ''' Builds a centered empty-state block of illustration, title, message and actions, in that
        ''' order, each aligned Center. The title and message fill the width while the illustration
        ''' and actions keep their Auto size. Any of them may be Nothing and is then left out.
        ''' </summary>
        Public Shared Function EmptyStatePage(
            title As DRAVOLIOControlBase,
            Optional message As DRAVOLIOControlBase = Nothing,
            Optional actions As IMASLayoutNode = Nothing,
            Optional illustration As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.EmptyStateSpacing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional maxContentWidth As Single = DRAVOLIOCompositionPageSizeTokens.EmptyStateMaxContentWidth,
            Optional centerVertically As Boolean = True,
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            Dim items As New List(Of DRAVOLIOLayoutItem)()

            ' The illustration comes first so that it sits above the text. Its margin comes from
            ' the empty-illustration token only when polish is on.
            If illustration IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(illustration, DRAVOLIOSizePolicy.Auto(), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Center, ResolveEmptyIllustrationMargin(useDefaultVisualPolish), ""))
            End If

            If title IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(title, DRAVOLIOSizePolicy.Fill(1.0!), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Center, ResolveEmptyTitleMargin(useDefaultVisualPolish), ""))
            End If

            If message IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(message, DRAVOLIOSizePolicy.Fill(1.0!), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Center, ResolveEmptyMessageMargin(useDefaultVisualPolish), ""))
            End If

            ' Actions are a layout node, so they are added through NodeItem rather than Item. The
            ' Auto sizes keep a button row at its natural width, centered.
            If actions IsNot Nothing Then
                items.Add(DRAVOLIOComposition.NodeItem(actions, DRAVOLIOSizePolicy.Auto(), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Center, ResolveEmptyActionsMargin(useDefaultVisualPolish), ""))
            End If

            ' The width cap is applied to the inner stack before any vertical centering, so the
            ' capped block is what gets centered.
            Dim content As IMASLayoutNode = WrapMaxContentWidth(
                DRAVOLIOComposition.Vertical(
                    items.ToArray(),
                    SafeSpacing(spacing),
                    ResolveEmptyStatePadding(padding, useDefaultVisualPolish),
                    DRAVOLIOLayoutAlignment.Center),
                maxContentWidth)

            ' Without vertical centering, the capped block is returned as is and sits where the
            ' parent places it.
            If Not centerVertically Then
                Return content
            End If

            ' Centering works by putting the Auto-height content between two zero-size spacers
            ' that each fill with weight 1. Both spacers carry equal weight, so they split
            ' whatever height the content leaves equally above and below it. Zero spacing and None
            ' padding keep the spacers from adding an offset.
            Return DRAVOLIOComposition.Vertical(
            New DRAVOLIOLayoutItem() {
            DRAVOLIOComposition.NodeItem(
                New DRAVOLIOSpacerLayoutNode(0.0!, 0.0!),
                Nothing,
                DRAVOLIOSizePolicy.Fill(1.0!),
                DRAVOLIOLayoutAlignment.Stretch,
                Nothing,
                ""),
            DRAVOLIOComposition.NodeItem(
                content,
                Nothing,
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Stretch,
                Nothing,
                ""),
            DRAVOLIOComposition.NodeItem(
                New DRAVOLIOSpacerLayoutNode(0.0!, 0.0!),
                Nothing,
                DRAVOLIOSizePolicy.Fill(1.0!),
                DRAVOLIOLayoutAlignment.Stretch,
                Nothing,
                "")
            },
            0.0!,
            DRAVOLIOLayoutThickness.None(),
            DRAVOLIOLayoutAlignment.Stretch)
        End Function
        ''' <summary>
        ''' The title label is always created from titleText, while the message label is created
        ''' only for non-whitespace text. All other arguments pass through to the control-based
        ''' overload.
        ''' </summary>
        Public Shared Function EmptyStatePage(
            titleText As String,
            Optional messageText As String = "",
            Optional actions As IMASLayoutNode = Nothing,
            Optional illustration As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.EmptyStateSpacing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional maxContentWidth As Single = DRAVOLIOCompositionPageSizeTokens.EmptyStateMaxContentWidth,
            Optional centerVertically As Boolean = True,
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' Even a blank title produces a label here, so this overload never passes Nothing as
            ' the title.
            Dim titleLabel As DRAVOLIOLabel = DRAVOLIOPageLabelRecipeFactory.CreateEmptyStateTitle(titleText)
            Dim messageLabel As DRAVOLIOLabel = Nothing

            If Not String.IsNullOrWhiteSpace(messageText) Then
                messageLabel = DRAVOLIOPageLabelRecipeFactory.CreateEmptyStateMessage(messageText)
            End If

            Return EmptyStatePage(
                titleLabel,
                messageLabel,
                actions,
                illustration,
                spacing,
                padding,
                maxContentWidth,
                centerVertically,
                useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Wizard step layout, in order: progress, step title, step description, content, actions.
        ''' Content fills both axes by default, so it takes the leftover height and pushes the
        ''' actions to the bottom. The stack then gets the wizard padding and is wrapped for
        ''' scrolling or capped in width.
        ''' </summary>
        Public Shared Function WizardPage(
            stepTitle As DRAVOLIOControlBase,
            Optional stepDescription As DRAVOLIOControlBase = Nothing,
            Optional content As IMASLayoutNode = Nothing,
            Optional actions As IMASLayoutNode = Nothing,
            Optional progress As DRAVOLIOControlBase = Nothing,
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

            ' Each optional part is skipped when Nothing, so a step without progress or
            ' description leaves no empty slot or extra spacing.
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            If progress IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(progress, DRAVOLIOSizePolicy.Fill(1.0!), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, ResolveWizardProgressMargin(useDefaultVisualPolish), ""))
            End If

            If stepTitle IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(stepTitle, DRAVOLIOSizePolicy.Fill(1.0!), If(titleHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.Stretch, ResolveFormTitleMargin(useDefaultVisualPolish), ""))
            End If

            If stepDescription IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(stepDescription, DRAVOLIOSizePolicy.Fill(1.0!), If(descriptionHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.Stretch, ResolveFormDescriptionMargin(useDefaultVisualPolish), ""))
            End If

            If content IsNot Nothing Then
                ' Content has no margin, and its height defaults to Fill. A caller who passes an
                ' Auto contentHeight lets the actions move up directly under the content.
                items.Add(DRAVOLIOComposition.NodeItem(content, DRAVOLIOSizePolicy.Fill(1.0!), If(contentHeight, DRAVOLIOSizePolicy.Fill(1.0!)), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
            End If

            If actions IsNot Nothing Then
                ' Actions reuse the form actions margin and End alignment, so wizard buttons line
                ' up like the form submit areas.
                items.Add(DRAVOLIOComposition.NodeItem(actions, If(actionsWidth, DRAVOLIOSizePolicy.Auto()), If(actionsHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.End, ResolveFormActionsMargin(useDefaultVisualPolish), ""))
            End If

            Dim layout As IMASLayoutNode = DRAVOLIOComposition.Vertical(
                items.ToArray(),
                SafeSpacing(spacing),
                ResolveWizardPagePadding(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Stretch)

            ' Same final wrapping as the template pages: with scrolling on, maxContentWidth goes
            ' to the scroll node; otherwise it caps and centers the width.
            Return WrapScrollableOrMaxContentWidth(layout, maxContentWidth, scrollEnabled, scrollKey)
        End Function
        ''' <summary>
        ''' Control-content overload: the content control is wrapped into a one-item vertical node,
        ''' so the node-based overload can treat it like any other content. stepDescription and
        ''' content are required parameters here, which separates this overload from the one that
        ''' takes a node.
        ''' </summary>
        Public Shared Function WizardPage(
            stepTitle As DRAVOLIOControlBase,
            stepDescription As DRAVOLIOControlBase,
            content As DRAVOLIOControlBase,
            Optional actions As IMASLayoutNode = Nothing,
            Optional progress As DRAVOLIOControlBase = Nothing,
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

            Dim contentNode As IMASLayoutNode = Nothing

            ' The wrapper has no spacing and no padding, so the control fills it exactly.
            ' contentHeight is applied inside the wrapper and again by the outer overload to the
            ' wrapper node itself.
            If content IsNot Nothing Then
                contentNode = DRAVOLIOComposition.Vertical(
                New DRAVOLIOLayoutItem() {
                    DRAVOLIOComposition.Item(content, DRAVOLIOSizePolicy.Fill(1.0!), If(contentHeight, DRAVOLIOSizePolicy.Fill(1.0!)), DRAVOLIOLayoutAlignment.Stretch, Nothing, "")
                }, 0.0!, DRAVOLIOLayoutThickness.None(), DRAVOLIOLayoutAlignment.Stretch)
            End If

            ' contentNode is typed IMASLayoutNode, so this call binds to the node overload; when
            ' content was Nothing, contentNode is Nothing and the content row is omitted.
            Return WizardPage(
                stepTitle,
                stepDescription,
                contentNode,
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
                scrollKey,
                useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Orders the wizard buttons as cancel, back, next, so the next button comes last in the
        ''' row. Missing buttons are skipped, and the rest keep that relative order.
        ''' </summary>
        Public Shared Function WizardActionsRow(
            nextButton As DRAVOLIOControlBase,
            Optional backButton As DRAVOLIOControlBase = Nothing,
            Optional cancelButton As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DEFAULT_FORM_ACTIONS_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' The list order decides the order of the row, so changing the order of the Add calls
            ' below rearranges the buttons on screen.
            Dim controls As New List(Of DRAVOLIOControlBase)()

            If cancelButton IsNot Nothing Then
                controls.Add(cancelButton)
            End If

            If backButton IsNot Nothing Then
                controls.Add(backButton)
            End If

            If nextButton IsNot Nothing Then
                controls.Add(nextButton)
            End If

            ' The collection overload of ActionsRow numbers the keys by position among the buttons
            ' present; with only back and next, they get suffixes 0 and 1.
            Return ActionsRow(controls.ToArray(), spacing, padding, key, useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Pure pass-through to DRAVOLIOSelectionDialogPage.Create. Scrolling is off and the width
        ''' is uncapped by default, unlike the editor and wizard pages.
        ''' </summary>
        Public Shared Function SelectionDialogPage(
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional toolbar As IMASLayoutNode = Nothing,
            Optional content As IMASLayoutNode = Nothing,
            Optional actions As IMASLayoutNode = Nothing,
            Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.SelectionDialogSpacing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional toolbarHeight As DRAVOLIOSizePolicy = Nothing,
            Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
            Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
            Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = 0.0!,
            Optional scrollEnabled As Boolean = False,
            Optional scrollKey As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' The arguments are forwarded positionally, so Create must keep the same parameter
            ' order for the values to land correctly.
            Return DRAVOLIOSelectionDialogPage.Create(
                title,
                description,
                toolbar,
                content,
                actions,
                spacing,
                padding,
                titleHeight,
                descriptionHeight,
                toolbarHeight,
                contentHeight,
                actionsWidth,
                actionsHeight,
                maxContentWidth,
                scrollEnabled,
                scrollKey,
                useDefaultVisualPolish)
        End Function
        ''' <summary>
        ''' Shared body of the section-based pages. The Class constraint on TSection is what allows
        ''' the IsNot Nothing check on each section. The converter turns a section into its layout
        ''' item, and the padding resolver picks the page-type default for empty padding.
        ''' </summary>
        Private Shared Function BuildSectionTemplatePage(Of TSection As Class)(
            sections As IEnumerable(Of TSection),
            sectionToItem As Func(Of TSection, DRAVOLIOLayoutItem),
            title As DRAVOLIOControlBase,
            description As DRAVOLIOControlBase,
            actions As IMASLayoutNode,
            spacing As Single,
            padding As DRAVOLIOLayoutThickness,
            titleHeight As DRAVOLIOSizePolicy,
            descriptionHeight As DRAVOLIOSizePolicy,
            actionsWidth As DRAVOLIOSizePolicy,
            actionsHeight As DRAVOLIOSizePolicy,
            maxContentWidth As Single,
            scrollEnabled As Boolean,
            scrollKey As String,
            useDefaultVisualPolish As Boolean,
            paddingResolver As Func(Of DRAVOLIOLayoutThickness, Boolean, DRAVOLIOLayoutThickness)) As IMASLayoutNode

            ' Both delegates are checked before any item is built, so a missing delegate fails
            ' fast with ArgumentNullException, and the label or section work is not done.
            If sectionToItem Is Nothing Then
                Throw New ArgumentNullException("sectionToItem")
            End If

            If paddingResolver Is Nothing Then
                Throw New ArgumentNullException("paddingResolver")
            End If

            Dim items As New List(Of DRAVOLIOLayoutItem)()

            AddTemplateHeaderItems(
                items,
                title,
                description,
                titleHeight,
                descriptionHeight,
                useDefaultVisualPolish)

            ' A Nothing sections collection gives a page with only a header and actions.
            If sections IsNot Nothing Then
                For Each section As TSection In sections
                    If section IsNot Nothing Then
                        ' Nothing sections are skipped before conversion, and a converter that
                        ' returns Nothing is tolerated by skipping its result too.
                        Dim item As DRAVOLIOLayoutItem = sectionToItem(section)
                        If item IsNot Nothing Then
                            items.Add(item)
                        End If
                    End If
                Next
            End If

            ' Actions are appended after every section, which keeps them at the bottom of the
            ' stack.
            AddTemplateActionsItem(
                items,
                actions,
                actionsWidth,
                actionsHeight,
                useDefaultVisualPolish)

            ' The page-specific resolver receives both the padding and the polish flag, so each
            ' page type can apply its own token only when the padding is empty and polish is on.
            Dim layout As IMASLayoutNode = DRAVOLIOComposition.Vertical(
            items.ToArray(),
            SafeSpacing(spacing),
            paddingResolver(padding, useDefaultVisualPolish),
            DRAVOLIOLayoutAlignment.Stretch)

            ' Scrolling versus width capping is decided in one place for all the template pages.
            Return WrapScrollableOrMaxContentWidth(
            layout,
            maxContentWidth,
            scrollEnabled,
            scrollKey)
        End Function
        ''' <summary>
        ''' Appends the title, then the description, to the shared list: each fills the width, with
        ''' Auto height unless given, and form margins when polish is on. Passing Nothing for either
        ''' simply skips it.
        ''' </summary>
        Private Shared Sub AddTemplateHeaderItems(
            items As IList(Of DRAVOLIOLayoutItem),
            title As DRAVOLIOControlBase,
            description As DRAVOLIOControlBase,
            titleHeight As DRAVOLIOSizePolicy,
            descriptionHeight As DRAVOLIOSizePolicy,
            useDefaultVisualPolish As Boolean)

            ' The list is mutated in place, so a Nothing list fails with ArgumentNullException
            ' instead of losing items silently.
            If items Is Nothing Then
                Throw New ArgumentNullException("items")
            End If

            If title IsNot Nothing Then
                items.Add(
                DRAVOLIOComposition.Item(
                    title,
                    DRAVOLIOSizePolicy.Fill(1.0!),
                    If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveFormTitleMargin(useDefaultVisualPolish),
                    ""))
            End If

            If description IsNot Nothing Then
                items.Add(
                DRAVOLIOComposition.Item(
                    description,
                    DRAVOLIOSizePolicy.Fill(1.0!),
                    If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveFormDescriptionMargin(useDefaultVisualPolish),
                    ""))
            End If
        End Sub
        ''' <summary>
        ''' Appends the actions node at the end of the list with End alignment, Auto sizing by
        ''' default and the form actions margin. A Nothing actions node adds nothing.
        ''' </summary>
        Private Shared Sub AddTemplateActionsItem(
            items As IList(Of DRAVOLIOLayoutItem),
            actions As IMASLayoutNode,
            actionsWidth As DRAVOLIOSizePolicy,
            actionsHeight As DRAVOLIOSizePolicy,
            useDefaultVisualPolish As Boolean)

            If items Is Nothing Then
                Throw New ArgumentNullException("items")
            End If

            If actions IsNot Nothing Then
                items.Add(
                DRAVOLIOComposition.NodeItem(
                    actions,
                    If(actionsWidth, DRAVOLIOSizePolicy.Auto()),
                    If(actionsHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.End,
                    ResolveFormActionsMargin(useDefaultVisualPolish),
                    ""))
            End If
        End Sub
        ''' <summary>
        ''' Returns Nothing for a Nothing node. With scrolling on, it wraps the node in a vertical
        ''' scroll node keyed by scrollKey (Nothing becomes String.Empty) and hands it
        ''' maxContentWidth. Otherwise it falls back to the fixed-width centering of
        ''' WrapMaxContentWidth.
        ''' </summary>
        Private Shared Function WrapScrollableOrMaxContentWidth(
            node As IMASLayoutNode,
            maxContentWidth As Single,
            scrollEnabled As Boolean,
            scrollKey As String) As IMASLayoutNode

            ' The early Nothing return lets callers chain this without their own null check.
            If node Is Nothing Then
                Return Nothing
            End If

            ' When scrolling, WrapMaxContentWidth is not applied, so the width cap depends
            ' entirely on what the scroll node does with the value it receives.
            If scrollEnabled Then
                Return New DRAVOLIOVerticalScrollLayoutNode(
                node,
                If(scrollKey, String.Empty),
                maxContentWidth,
                Nothing)
            End If

            ' A maxContentWidth of 0 or less leaves the node unwrapped on this path.
            Return WrapMaxContentWidth(
            node,
            maxContentWidth)
        End Function
        ''' <summary>
        ''' Explicit padding wins. The wizard token replaces it only when polish is on and the value
        ''' counts as empty to IsEmptyThickness. With polish off, the value comes back unchanged,
        ''' whatever it is.
        ''' </summary>
        Private Shared Function ResolveWizardPagePadding(value As DRAVOLIOLayoutThickness,
                                 useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.WizardPagePadding()
            End If

            Return value
        End Function
        ''' <summary>
        ''' Margin resolvers all follow one rule: None when polish is off, the matching token when
        ''' it is on. Caller-given margins are not consulted.
        ''' </summary>
        Private Shared Function ResolveWizardProgressMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.WizardProgressMargin()
        End Function
        ''' <summary>
        ''' Same empty-padding rule as the other resolvers, using the details-page token. It is
        ''' passed to BuildSectionTemplatePage as the padding resolver.
        ''' </summary>
        Private Shared Function ResolveDetailsPagePadding(value As DRAVOLIOLayoutThickness,
                                 useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.DetailsPagePadding()
            End If

            Return value
        End Function
        ''' <summary>
        ''' Empty-state padding follows the same rule; it is applied to the inner block before the
        ''' width cap and the vertical centering.
        ''' </summary>
        Private Shared Function ResolveEmptyStatePadding(value As DRAVOLIOLayoutThickness,
                                                        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.EmptyStatePadding()
            End If

            Return value
        End Function
        ''' <summary>
        ''' With polish on, the illustration margin token sets the gap between the illustration and
        ''' the title, on top of the stack spacing.
        ''' </summary>
        Private Shared Function ResolveEmptyIllustrationMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.EmptyIllustrationMargin()
        End Function
        Private Shared Function ResolveEmptyTitleMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.EmptyTitleMargin()
        End Function
        Private Shared Function ResolveEmptyMessageMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.EmptyMessageMargin()
        End Function

        Private Shared Function ResolveEmptyActionsMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.EmptyActionsMargin()
        End Function
        ''' <summary>
        ''' Settings-page padding resolver; an explicit non-empty padding is returned untouched,
        ''' even with polish on.
        ''' </summary>
        Private Shared Function ResolveSettingsPagePadding(value As DRAVOLIOLayoutThickness,
                                                                   useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.SettingsPagePadding()
            End If

            Return value
        End Function
        ''' <summary>
        ''' Used both directly by the field-based Form and as the resolver for the section-based
        ''' Form, so both form paths share the same default padding.
        ''' </summary>
        Private Shared Function ResolveFormPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.FormPagePadding()
            End If
            Return value
        End Function
        ''' <summary>
        ''' Applies to the row built by ActionsRow itself, not to the margin the row gets when
        ''' placed on a page.
        ''' </summary>
        Private Shared Function ResolveActionsPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.ActionsPadding()
            End If
            Return value
        End Function
        ''' <summary>
        ''' Shared by the forms, the template header and the wizard step title, so changing this
        ''' token moves all their titles at once.
        ''' </summary>
        Private Shared Function ResolveFormTitleMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.FormTitleMargin()
        End Function

        Private Shared Function ResolveFormDescriptionMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.FormDescriptionMargin()
        End Function
        Private Shared Function ResolveFormActionsMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.FormActionsMargin()
        End Function
        ''' <summary>
        ''' Emptiness is decided by the tokens class, so every resolver here agrees on what counts
        ''' as empty padding.
        ''' </summary>
        Private Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
            Return DRAVOLIOCompositionPageSizeTokens.IsEmptyThickness(value)
        End Function
        ''' <summary>
        ''' Every page builder passes its spacing through here before layout; the public Vertical
        ''' overloads do not.
        ''' </summary>
        Private Shared Function SafeSpacing(value As Single) As Single
            Return DRAVOLIOCompositionPageSizeTokens.SafeSpacing(value)
        End Function
        ''' <summary>
        ''' Centers the node in a column of fixed width. The node gets width Fixed(maxContentWidth)
        ''' and height Fill(1), inside a single-item vertical with Center alignment, no spacing and
        ''' no padding. For example, maxContentWidth 760 lays the node out 760 wide, centered.
        ''' </summary>
        Private Shared Function WrapMaxContentWidth(
            node As IMASLayoutNode,
            maxContentWidth As Single) As IMASLayoutNode
            ' Nothing passes through as Nothing, so callers need not guard before wrapping.
            If node Is Nothing Then
                Return Nothing
            End If
            ' Widths that fail IsFinitePositive, such as the default 0 or a negative value, return
            ' the node as it is, with no wrapper at all.
            If Not IsFinitePositive(maxContentWidth) Then
                Return node
            End If
            ' Fill height keeps the wrapper from shrinking the content vertically, so only the
            ' width is constrained.
            Return DRAVOLIOComposition.Vertical(
            New DRAVOLIOLayoutItem() {
            DRAVOLIOComposition.NodeItem(
                node,
                DRAVOLIOSizePolicy.Fixed(maxContentWidth),
                DRAVOLIOSizePolicy.Fill(1.0!),
                DRAVOLIOLayoutAlignment.Center,
                Nothing,
                "")
            },
            0.0!,
            DRAVOLIOLayoutThickness.None(),
            DRAVOLIOLayoutAlignment.Center)
        End Function
        ''' <summary>
        ''' Delegates to the tokens class, so the rule for which widths activate the cap is shared
        ''' with other users of those tokens.
        ''' </summary>
        Private Shared Function IsFinitePositive(value As Single) As Boolean
            Return DRAVOLIOCompositionPageSizeTokens.IsFinitePositive(value)
        End Function

        ''' <summary>
        ''' The private constructor together with NotInheritable keeps this type used only through
        ''' its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' maxContentWidth defaults to 0, which leaves the stack unwrapped; a finite positive value
        ''' centers it at that fixed width through WrapMaxContentWidth.
        ''' </summary>
        Public Shared Function Vertical(
            children As IEnumerable(Of DRAVOLIOLayoutItem),
            Optional spacing As Single = DEFAULT_PAGE_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
            Optional maxContentWidth As Single = 0.0!) As IMASLayoutNode
            ' Spacing and padding reach DRAVOLIOComposition.Vertical unchanged; neither SafeSpacing nor
            ' the padding tokens are applied on this path.
            Return WrapMaxContentWidth(
        DRAVOLIOComposition.Vertical(
            children,
            spacing,
            padding,
            alignment),
        maxContentWidth)
        End Function

        ''' <summary>
        ''' General four-slot page: title, description, content, actions. It applies no margins and
        ''' no polish tokens. Spacing and padding reach the layout unchanged through the item-based
        ''' Vertical.
        ''' </summary>
        Public Shared Function Vertical(
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional content As DRAVOLIOControlBase = Nothing,
            Optional actions As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DEFAULT_PAGE_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
            Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
            Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = 0.0!) As IMASLayoutNode

            ' Parts left as Nothing add no item, so the stack holds only the slots supplied.
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            If title IsNot Nothing Then
                ' Width is passed as Nothing here, unlike the page builders, which use Fill(1), so
                ' the horizontal size of title, description and content is left to
                ' DRAVOLIOComposition.Item.
                items.Add(DRAVOLIOComposition.Item(title, Nothing, If(titleHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
            End If

            If description IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(description, Nothing, If(descriptionHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
            End If

            If content IsNot Nothing Then
                ' Content takes Fill height by default, so it absorbs the leftover height and
                ' pushes the actions to the end of the stack.
                items.Add(DRAVOLIOComposition.Item(content, Nothing, If(contentHeight, DRAVOLIOSizePolicy.Fill(1.0!)), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
            End If

            If actions IsNot Nothing Then
                ' Actions are aligned End and sized Auto by default, so they keep their natural
                ' width at the end of the row.
                items.Add(DRAVOLIOComposition.Item(actions, If(actionsWidth, DRAVOLIOSizePolicy.Auto()), If(actionsHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.End, Nothing, ""))
            End If

            Return Vertical(items.ToArray(), spacing, padding, alignment, maxContentWidth)
        End Function
        ''' <summary>
        ''' Same slots and defaults as the control-based Vertical, but each slot is an existing
        ''' layout node wrapped through NodeItem. This is how ready-made rows such as ActionsRow
        ''' results get placed.
        ''' </summary>
        Public Shared Function VerticalNodes(
            Optional title As IMASLayoutNode = Nothing,
            Optional description As IMASLayoutNode = Nothing,
            Optional content As IMASLayoutNode = Nothing,
            Optional actions As IMASLayoutNode = Nothing,
            Optional spacing As Single = DEFAULT_PAGE_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
            Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
            Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = 0.0!) As IMASLayoutNode

            Dim items As New List(Of DRAVOLIOLayoutItem)()

            If title IsNot Nothing Then
                items.Add(DRAVOLIOComposition.NodeItem(title, Nothing, If(titleHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
            End If

            If description IsNot Nothing Then
                items.Add(DRAVOLIOComposition.NodeItem(description, Nothing, If(descriptionHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
            End If

            If content IsNot Nothing Then
                ' As in the control overload, content fills the remaining height unless a
                ' contentHeight is given.
                items.Add(DRAVOLIOComposition.NodeItem(content, Nothing, If(contentHeight, DRAVOLIOSizePolicy.Fill(1.0!)), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
            End If

            If actions IsNot Nothing Then
                items.Add(DRAVOLIOComposition.NodeItem(actions, If(actionsWidth, DRAVOLIOSizePolicy.Auto()), If(actionsHeight, DRAVOLIOSizePolicy.Auto()), DRAVOLIOLayoutAlignment.End, Nothing, ""))
            End If

            Return Vertical(items.ToArray(), spacing, padding, alignment, maxContentWidth)
        End Function

    End Class
End Namespace
