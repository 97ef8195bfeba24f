' Assembles ready-made page layouts as trees of layout nodes: plain vertical pages, forms,
' sections, settings, editor, wizard, details and empty-state pages. Each builder collects
' DRAVOLIOLayoutItem entries in a fixed top-to-bottom order and hands them to
' DRAVOLIOComposition.Vertical or Horizontal. Text overloads first build styled DRAVOLIOLabel
' controls and then forward to the control overloads. Section-based pages share
' BuildSectionTemplatePage, which differs per page only in its section converter and padding
' resolver. Finished form, editor, settings, details and wizard pages go through one outer
' wrapper: a vertical scroll node when scrolling is on, otherwise WrapMaxContentWidth. The
' useDefaultVisualPolish flag decides at every step whether built-in margins and fallback padding
' apply or the caller's values pass through unchanged.
Imports System.Globalization
Imports JalriRex.Controls

Namespace JalriRex.Composition
''' <summary>
''' Not inheritable and with a private constructor, so it is reached only through its Shared factory
''' methods. It holds no fields beyond constants, so no state carries over from one call to the
''' next.
''' </summary>
Public NotInheritable Class DRAVOLIOPage
    ''' <summary>
    ''' Default gap for both Vertical page overloads and VerticalNodes. They hand it to
    ''' DRAVOLIOComposition.Vertical without passing it through SafeSpacing.
    ''' </summary>
    Private Const DEFAULT_PAGE_SPACING As Single = 12.0F
    ''' <summary>
    ''' Default gap for Form, EditorPage and both WizardPage overloads. Each of these passes it
    ''' through SafeSpacing before use.
    ''' </summary>
    Private Const DEFAULT_FORM_SPACING As Single = 16.0F
    ''' <summary>
    ''' Default spacing that both Section overloads hand, unchanged, to the DRAVOLIOFormSection
    ''' constructor.
    ''' </summary>
    Private Const DEFAULT_FORM_SECTION_SPACING As Single = 14.0F
    ''' <summary>
    ''' Default spacing that both Field overloads hand, unchanged, to the DRAVOLIOFormField
    ''' constructor.
    ''' </summary>
    Private Const DEFAULT_FORM_FIELD_SPACING As Single = 14.0F
    ''' <summary>
    ''' Default gap between the controls of ActionsRow and WizardActionsRow. It is also the non-zero
    ''' component of the polished description margin in ResolveFormDescriptionMargin, so changing it
    ''' also moves the space under form and template descriptions.
    ''' </summary>
    Private Const DEFAULT_FORM_ACTIONS_SPACING As Single = 10.0F
    Private Const DEFAULT_HEADER_HEIGHT As Single = 44.0F
    Private Const DEFAULT_DESCRIPTION_HEIGHT As Single = 44.0F
    Private Const DEFAULT_ACTIONS_HEIGHT As Single = 44.0F
    Private Const DEFAULT_ACTIONS_WIDTH As Single = 220.0F
    Private Const DEFAULT_FIELD_HEIGHT As Single = 44.0F

    ''' <summary>
    ''' Private, so the class cannot be instantiated and every member is called on the type itself.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Stacks caller-built items exactly as given and then applies only the width cap. Unlike the
    ''' form and template builders, spacing and padding reach DRAVOLIOComposition.Vertical without
    ''' SafeSpacing or polish fallbacks, so a negative spacing or all-zero padding arrives
    ''' unchanged. With maxContentWidth at its default of 0, the composition's own node is returned
    ''' without any wrapper.
    ''' </summary>
    Public Shared Function Vertical(
        children As IEnumerable(Of DRAVOLIOLayoutItem),
        Optional spacing As Single = DEFAULT_PAGE_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
        Optional maxContentWidth As Single = 0.0F) As IMASLayoutNode
        Return WrapMaxContentWidth(
            DRAVOLIOComposition.Vertical(children, spacing, padding, alignment),
            maxContentWidth)
    End Function

    ''' <summary>
    ''' Turns up to four optional controls into a title, description, content, actions stack. Any
    ''' part that is Nothing is skipped, so a call with only content yields a one-item stack. The
    ''' finished list goes through the items-based overload above, so the width cap is applied there
    ''' rather than here.
    ''' </summary>
    Public Shared Function Vertical(
        Optional title As JalriRex.Controls.ControlsBase = Nothing,
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
        Optional content As JalriRex.Controls.ControlsBase = Nothing,
        Optional actions As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = DEFAULT_PAGE_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 0.0F) As IMASLayoutNode
        Dim items As New List(Of DRAVOLIOLayoutItem)()

        If title IsNot Nothing Then
            ' Title and description pass Nothing as their width policy and default to Auto height
            ' with Stretch alignment. How a Nothing width is treated is left to
            ' DRAVOLIOComposition.Item.
            items.Add(DRAVOLIOComposition.Item(title,
                Nothing,
                If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.Stretch))
        End If

        If description IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(description,
                Nothing,
                If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.Stretch))
        End If

        ' Content is the only part whose height defaults to Fill(1.0) instead of Auto, which sets
        ' it apart from the header parts around it.
        If content IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(content,
                Nothing,
                If(contentHeight, DRAVOLIOSizePolicy.Fill(1.0F)),
                DRAVOLIOLayoutAlignment.Stretch))
        End If

        ' Actions are the only part here given an explicit width policy and End alignment. Both
        ' their width and height default to Auto.
        If actions IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(actions,
                If(actionsWidth, DRAVOLIOSizePolicy.Auto()),
                If(actionsHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.End))
        End If

        ' items.ToArray() binds to the IEnumerable(Of DRAVOLIOLayoutItem) overload. That overload
        ' adds the width cap only when maxContentWidth is finite and positive.
        Return Vertical(items.ToArray(),
            spacing,
            padding,
            alignment,
            maxContentWidth)
    End Function

    ''' <summary>
    ''' Same order, defaults and alignments as the control-based Vertical overload. Each part is an
    ''' existing layout node wrapped with NodeItem rather than a control wrapped with Item. Nested
    ''' layouts, such as the node returned by ActionsRow, can therefore be placed directly as the
    ''' actions part.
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
        Optional maxContentWidth As Single = 0.0F) As IMASLayoutNode
        Dim items As New List(Of DRAVOLIOLayoutItem)()

        If title IsNot Nothing Then
            items.Add(DRAVOLIOComposition.NodeItem(title,
                Nothing,
                If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.Stretch))
        End If

        If description IsNot Nothing Then
            items.Add(DRAVOLIOComposition.NodeItem(description,
                Nothing,
                If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.Stretch))
        End If

        If content IsNot Nothing Then
            items.Add(DRAVOLIOComposition.NodeItem(content,
                Nothing,
                If(contentHeight, DRAVOLIOSizePolicy.Fill(1.0F)),
                DRAVOLIOLayoutAlignment.Stretch))
        End If

        If actions IsNot Nothing Then
            items.Add(DRAVOLIOComposition.NodeItem(actions,
                If(actionsWidth, DRAVOLIOSizePolicy.Auto()),
                If(actionsHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.End))
        End If

        Return Vertical(items.ToArray(),
            spacing,
            padding,
            alignment,
            maxContentWidth)
    End Function

    ''' <summary>
    ''' Core form builder that the DRAVOLIOFormField overload and the field-based EditorPage both
    ''' reach. Item order is title, description, the caller's field items, then the submit area.
    ''' fields may be Nothing, which gives a form with only its header and submit area. Spacing is
    ''' passed through SafeSpacing and padding through ResolveFormPadding, so with polish on an
    ''' all-zero padding becomes Symmetric(30, 28).
    ''' </summary>
    Public Shared Function Form(
        fields As IEnumerable(Of DRAVOLIOLayoutItem),
        Optional title As JalriRex.Controls.ControlsBase = Nothing,
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
        Optional submitArea As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 0.0F,
        Optional scrollEnabled As Boolean = False,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
        Dim items As New List(Of DRAVOLIOLayoutItem)()

        ' Unlike the Vertical page, title and description get an explicit Fill(1.0) width and a
        ' margin from the polish resolvers. With polish on, the title margin is 0, 0, 0, 2 and the
        ' description margin is 0, 0, 0, 10; with polish off, both are None().
        If title IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(title,
                DRAVOLIOSizePolicy.Fill(1.0F),
                If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveFormTitleMargin(useDefaultVisualPolish)))
        End If

        If description IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(description,
                DRAVOLIOSizePolicy.Fill(1.0F),
                If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveFormDescriptionMargin(useDefaultVisualPolish)))
        End If

        ' Items are appended in enumeration order with no conversion. Callers can therefore mix
        ' field rows with items made by Item or Actions.
        If fields IsNot Nothing Then
            For Each fieldItem In fields
                items.Add(fieldItem)
            Next
        End If

        If submitArea IsNot Nothing Then
            ' With polish on, the submit area's margin is 0, 8, 0, 0. This is the same thickness
            ' ActionsRow falls back to for its own padding.
            items.Add(DRAVOLIOComposition.Item(submitArea,
                If(submitAreaWidth, DRAVOLIOSizePolicy.Auto()),
                If(submitAreaHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.End,
                ResolveFormActionsMargin(useDefaultVisualPolish)))
        End If

        ' Built with DRAVOLIOComposition.Vertical rather than this class's Vertical, so the width
        ' cap or scroll wrapper is applied only once, below.
        Dim formNode As IMASLayoutNode = DRAVOLIOComposition.Vertical(items.ToArray(),
            SafeSpacing(spacing),
            ResolveFormPadding(padding, useDefaultVisualPolish),
            DRAVOLIOLayoutAlignment.Stretch)

        ' With scrolling on, WrapMaxContentWidth is skipped and maxContentWidth goes to the scroll
        ' node instead. On this path, width capping is up to DRAVOLIOVerticalScrollLayoutNode. A
        ' Nothing scrollKey becomes an empty string.
        If scrollEnabled Then
            Return New DRAVOLIOVerticalScrollLayoutNode(formNode,
                If(scrollKey, String.Empty), maxContentWidth, Nothing)
        End If

        ' With scrolling off, a finite positive maxContentWidth puts the form in a Fixed-width,
        ' Center-aligned wrapper. A value of 0, NaN, infinity or a negative number leaves the form
        ' node unwrapped.
        Return WrapMaxContentWidth(formNode, maxContentWidth)
    End Function

    ''' <summary>
    ''' Converts each non-Nothing field with ToLayoutItem, keeping the enumeration order, then
    ''' forwards every other argument unchanged. A Nothing fields sequence yields an empty array
    ''' rather than an exception, so the page still gets its header and submit area.
    ''' </summary>
    Public Shared Function Form(
        fields As IEnumerable(Of DRAVOLIOFormField),
        Optional title As JalriRex.Controls.ControlsBase = Nothing,
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
        Optional submitArea As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 0.0F,
        Optional scrollEnabled As Boolean = False,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
        Dim items As New List(Of DRAVOLIOLayoutItem)()

        If fields IsNot Nothing Then
            For Each formField In fields
                If formField IsNot Nothing Then
                    items.Add(formField.ToLayoutItem())
                End If
            Next
        End If

        ' items.ToArray() is a DRAVOLIOLayoutItem array, so this call binds to the items-based
        ' Form overload, not back to this one.
        Return Form(items.ToArray(),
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
    ''' Section-based form: header, each section's ToLayoutItem result, then an actions node.
    ''' BuildSectionTemplatePage does the assembly, with ResolveFormPadding as the fallback padding
    ''' rule. Unlike the field overloads, actions here is a layout node, such as an ActionsRow
    ''' result, rather than a single control.
    ''' </summary>
    Public Shared Function Form(
        sections As IEnumerable(Of DRAVOLIOFormSection),
        Optional title As JalriRex.Controls.ControlsBase = Nothing,
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 0.0F,
        Optional scrollEnabled As Boolean = False,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
        Return BuildSectionTemplatePage(
            sections,
            Function(sectionEntry As DRAVOLIOFormSection)
                Return sectionEntry.ToLayoutItem()
            End Function,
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
    ''' Thin factory over the DRAVOLIOFormSection constructor. Every argument, including a Nothing
    ''' description, Nothing padding or empty key, is handed over as is, and the section type
    ''' decides the layout.
    ''' </summary>
    Public Shared Function Section(
        title As JalriRex.Controls.ControlsBase,
        fields As IEnumerable(Of DRAVOLIOFormField),
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SECTION_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOFormSection
        Return New DRAVOLIOFormSection(
            title,
            fields,
            description,
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)
    End Function

    ''' <summary>
    ''' Builds a Heading/Primary title label and, only when descriptionText has non-whitespace
    ''' content, a Body/Secondary description label. It then calls the control overload with the
    ''' same spacing, padding, margin, key and polish flag.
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
        ' The title label is created even when titleText is Nothing, empty or whitespace, giving
        ' an empty heading. SettingsSection and DetailsSection differ here: they pass Nothing for
        ' a blank title.
        Dim titleLabel As JalriRex.Controls.DRAVOLIOLabel = CreateSectionTitleLabel(titleText)
        Dim descriptionLabel As JalriRex.Controls.DRAVOLIOLabel = Nothing

        ' A whitespace-only description such as "  " counts as absent and leaves descriptionLabel
        ' as Nothing, not an empty label.
        If Not String.IsNullOrWhiteSpace(descriptionText) Then
            descriptionLabel = CreateSectionDescriptionLabel(descriptionText)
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
    ''' Passes straight to the DRAVOLIOFormField constructor. Nothing size policies and margin are
    ''' forwarded as Nothing, so their defaults come from the field type, not from this class.
    ''' </summary>
    Public Shared Function Field(
        labelControl As JalriRex.Controls.ControlsBase,
        fieldControl As JalriRex.Controls.ControlsBase,
        Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
        Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
        Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = DEFAULT_FORM_FIELD_SPACING,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "") As DRAVOLIOFormField
        Return New DRAVOLIOFormField(
            labelControl,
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
    ''' Wraps labelText in a Body, Primary, left-aligned and vertically centred label, then calls
    ''' the control overload. A Nothing labelText becomes an empty label, so the row is still
    ''' created.
    ''' </summary>
    Public Shared Function Field(
        labelText As String,
        fieldControl As JalriRex.Controls.ControlsBase,
        Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
        Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
        Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = DEFAULT_FORM_FIELD_SPACING,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "") As DRAVOLIOFormField
        Dim labelControl As New JalriRex.Controls.DRAVOLIOLabel(If(labelText, String.Empty))
        labelControl.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Body
        labelControl.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Primary
        labelControl.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        labelControl.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center

        Return Field(
            labelControl,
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
    ''' Parameter order here is height then width, but DRAVOLIOComposition.Item takes width first,
    ''' so positional callers must pass height second. Width defaults to Fill(1) and height to Auto,
    ''' so a bare call stretches the control across the column at its natural height.
    ''' </summary>
    Public Shared Function Item(
        control As JalriRex.Controls.ControlsBase,
        Optional height As DRAVOLIOSizePolicy = Nothing,
        Optional width As DRAVOLIOSizePolicy = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "") As DRAVOLIOLayoutItem
        ' Alignment is fixed to Stretch here. Actions gives an End-aligned item, and
        ' DRAVOLIOComposition.Item can be called directly for other alignments.
        Return DRAVOLIOComposition.Item(control,
            If(width, DRAVOLIOSizePolicy.Fill(1.0F)),
            If(height, DRAVOLIOSizePolicy.Auto()),
            DRAVOLIOLayoutAlignment.Stretch,
            margin,
            key)
    End Function

    ''' <summary>
    ''' Adds secondary to the list before primary, so primary becomes the last item of the row.
    ''' Either may be Nothing and is then left out; with both Nothing the row has no items.
    ''' </summary>
    Public Shared Function ActionsRow(
        primary As JalriRex.Controls.ControlsBase,
        Optional secondary As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_ACTIONS_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
        Dim controls As New List(Of JalriRex.Controls.ControlsBase)()

        If secondary IsNot Nothing Then
            controls.Add(secondary)
        End If

        If primary IsNot Nothing Then
            controls.Add(primary)
        End If

        ' The list overload assigns keys by position after this reordering. With key "save" and
        ' both controls present, the secondary gets "save.0" and the primary "save.1".
        Return ActionsRow(controls.ToArray(),
            spacing,
            padding,
            key,
            useDefaultVisualPolish)
    End Function

    ''' <summary>
    ''' Places the non-Nothing controls in a DRAVOLIOComposition.Horizontal row in their given
    ''' order. Spacing passes through SafeSpacing and padding through ResolveActionsPadding. A
    ''' Nothing or empty sequence still returns a row node, just with no items.
    ''' </summary>
    Public Shared Function ActionsRow(
        controls As IEnumerable(Of JalriRex.Controls.ControlsBase),
        Optional spacing As Single = DEFAULT_FORM_ACTIONS_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
        Dim items As New List(Of DRAVOLIOLayoutItem)()

        If controls IsNot Nothing Then
            ' index counts only controls actually added, so Nothing entries leave no gaps in the
            ' suffixes. For key "nav" and controls {a, Nothing, b}, a gets "nav.0" and b gets
            ' "nav.1".
            Dim index As Integer = 0
            For Each control In controls
                If control IsNot Nothing Then
                    ' With an empty or Nothing key, every item gets an empty key instead of ".0",
                    ' ".1" and so on. InvariantCulture keeps the numeric suffix independent of the
                    ' current culture.
                    Dim itemKey As String =
                        If(String.IsNullOrEmpty(key),
                           String.Empty,
                           key & "." & index.ToString(CultureInfo.InvariantCulture))

                    ' Every control gets Auto width and height and Center alignment, and this
                    ' overload has no per-control override. To size one button differently, build
                    ' the row with DRAVOLIOComposition directly.
                    items.Add(DRAVOLIOComposition.Item(control,
                        DRAVOLIOSizePolicy.Auto(),
                        DRAVOLIOSizePolicy.Auto(),
                        DRAVOLIOLayoutAlignment.Center,
                        Nothing,
                        itemKey))
                    index += 1
                End If
            Next
        End If

        ' The row itself is also Center aligned. Its padding falls back to 0, 8, 0, 0 only when
        ' polish is on and the given padding is all zero.
        Return DRAVOLIOComposition.Horizontal(items.ToArray(),
            SafeSpacing(spacing),
            ResolveActionsPadding(padding, useDefaultVisualPolish),
            DRAVOLIOLayoutAlignment.Center)
    End Function

    ''' <summary>
    ''' Builds a single End-aligned item, Auto by Auto unless overridden, and passes margin and key
    ''' straight through. The result can be placed among the items given to the items-based Form or
    ''' Vertical.
    ''' </summary>
    Public Shared Function Actions(
        control As JalriRex.Controls.ControlsBase,
        Optional width As DRAVOLIOSizePolicy = Nothing,
        Optional height As DRAVOLIOSizePolicy = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "") As DRAVOLIOLayoutItem
        Return DRAVOLIOComposition.Item(control,
            If(width, DRAVOLIOSizePolicy.Auto()),
            If(height, DRAVOLIOSizePolicy.Auto()),
            DRAVOLIOLayoutAlignment.End,
            margin,
            key)
    End Function

    ''' <summary>
    ''' Uses the same template as the section-based Form but converts DRAVOLIOSettingsSection
    ''' entries and uses ResolveSettingsPagePadding. Its defaults differ from Form: spacing 18,
    ''' maxContentWidth 760 and scrolling on. By default, the 760 therefore goes to the scroll node
    ''' rather than to WrapMaxContentWidth.
    ''' </summary>
    Public Shared Function SettingsPage(
        sections As IEnumerable(Of DRAVOLIOSettingsSection),
        Optional title As JalriRex.Controls.ControlsBase = Nothing,
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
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
        Return BuildSectionTemplatePage(
            sections,
            Function(sectionEntry As DRAVOLIOSettingsSection)
                Return sectionEntry.ToLayoutItem()
            End Function,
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
    ''' Factory over the DRAVOLIOSettingsSection constructor. title and description may be Nothing;
    ''' the text overload passes Nothing for blank text.
    ''' </summary>
    Public Shared Function SettingsSection(
        title As JalriRex.Controls.ControlsBase,
        rows As IEnumerable(Of DRAVOLIOSettingsRow),
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = 12.0F,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection
        Return New DRAVOLIOSettingsSection(
            title,
            rows,
            description,
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)
    End Function

    ''' <summary>
    ''' Unlike Section, a blank titleText produces no title label at all, and Nothing is forwarded.
    ''' Non-blank title and description use the Heading/Primary and Body/Secondary styles
    ''' respectively.
    ''' </summary>
    Public Shared Function SettingsSection(
        titleText As String,
        rows As IEnumerable(Of DRAVOLIOSettingsRow),
        Optional descriptionText As String = "",
        Optional spacing As Single = 12.0F,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection
        Dim titleLabel As JalriRex.Controls.DRAVOLIOLabel = Nothing
        Dim descriptionLabel As JalriRex.Controls.DRAVOLIOLabel = Nothing

        If Not String.IsNullOrWhiteSpace(titleText) Then
            titleLabel = CreateSettingsTitleLabel(titleText)
        End If

        If Not String.IsNullOrWhiteSpace(descriptionText) Then
            descriptionLabel = CreateSettingsDescriptionLabel(descriptionText)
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
    ''' Factory over the DRAVOLIOSettingsRow constructor. Every size policy, spacing, padding and
    ''' margin is forwarded without defaults being filled in here.
    ''' </summary>
    Public Shared Function SettingRow(
        label As JalriRex.Controls.ControlsBase,
        editor As JalriRex.Controls.ControlsBase,
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
        Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
        Optional editorWidth As DRAVOLIOSizePolicy = Nothing,
        Optional editorHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = 18.0F,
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
    ''' The row label is always created, so a blank labelText gives an empty Body/Primary label. The
    ''' description label exists only when descriptionText has non-whitespace content.
    ''' </summary>
    Public Shared Function SettingRow(
        labelText As String,
        editor As JalriRex.Controls.ControlsBase,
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
        Dim labelControl As JalriRex.Controls.DRAVOLIOLabel = CreateSettingsRowLabel(labelText)
        Dim descriptionControl As JalriRex.Controls.DRAVOLIOLabel = Nothing

        If Not String.IsNullOrWhiteSpace(descriptionText) Then
            descriptionControl = CreateSettingsRowDescriptionLabel(descriptionText)
        End If

        Return SettingRow(
            labelControl,
            editor,
            descriptionControl,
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
    ''' Gives the same result as the section-based Form, with page-level defaults of maxContentWidth
    ''' 760 and scrolling on. Every argument is passed unchanged, so explicit values behave exactly
    ''' as they would with Form.
    ''' </summary>
    Public Shared Function EditorPage(
        sections As IEnumerable(Of DRAVOLIOFormSection),
        Optional title As JalriRex.Controls.ControlsBase = Nothing,
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 760.0F,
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
    ''' Field-based counterpart that routes through the DRAVOLIOFormField Form overload, so Nothing
    ''' fields are dropped. It differs from Form only in its defaults: width 760 and scrolling on.
    ''' </summary>
    Public Shared Function EditorPage(
        fields As IEnumerable(Of DRAVOLIOFormField),
        Optional title As JalriRex.Controls.ControlsBase = Nothing,
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
        Optional submitArea As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 760.0F,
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
    ''' Stacks progress, step title, step description, content and actions in that order, so a
    ''' progress control sits above the title. Every part is optional in practice, because each one
    ''' is checked against Nothing. The stack gets wizard padding, with Symmetric(32, 30) as the
    ''' polished fallback, and then goes through WrapScrollableOrMaxContentWidth.
    ''' </summary>
    Public Shared Function WizardPage(
        stepTitle As JalriRex.Controls.ControlsBase,
        Optional stepDescription As JalriRex.Controls.ControlsBase = Nothing,
        Optional content As IMASLayoutNode = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional progress As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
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
        Dim items As New List(Of DRAVOLIOLayoutItem)()

        ' Progress always gets Fill(1.0) width and Auto height, with no override parameter. With
        ' polish on, its margin is 0, 0, 0, 6.
        If progress IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(progress,
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveWizardProgressMargin(useDefaultVisualPolish)))
        End If

        If stepTitle IsNot Nothing Then
            ' Title and description reuse the form header margins, so a wizard header is spaced
            ' like a form or template header.
            items.Add(DRAVOLIOComposition.Item(stepTitle,
                DRAVOLIOSizePolicy.Fill(1.0F),
                If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveFormTitleMargin(useDefaultVisualPolish)))
        End If

        If stepDescription IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(stepDescription,
                DRAVOLIOSizePolicy.Fill(1.0F),
                If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveFormDescriptionMargin(useDefaultVisualPolish)))
        End If

        If content IsNot Nothing Then
            ' Content gets Fill(1.0) width and, unless contentHeight is given, Fill(1.0) height.
            ' Unlike the Vertical page, this overload applies no margin to the content.
            items.Add(DRAVOLIOComposition.NodeItem(content,
                DRAVOLIOSizePolicy.Fill(1.0F),
                If(contentHeight, DRAVOLIOSizePolicy.Fill(1.0F)),
                DRAVOLIOLayoutAlignment.Stretch))
        End If

        If actions IsNot Nothing Then
            ' Actions are End-aligned at Auto size by default and take the same polished margin,
            ' 0, 8, 0, 0, as form submit areas.
            items.Add(DRAVOLIOComposition.NodeItem(actions,
                If(actionsWidth, DRAVOLIOSizePolicy.Auto()),
                If(actionsHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.End,
                ResolveFormActionsMargin(useDefaultVisualPolish)))
        End If

        ' Scrolling defaults to on here, so unless the caller turns it off, the 760 default width
        ' goes to the scroll node.
        Return WrapScrollableOrMaxContentWidth(
            DRAVOLIOComposition.Vertical(items.ToArray(),
                SafeSpacing(spacing),
                ResolveWizardPagePadding(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Stretch),
            maxContentWidth,
            scrollEnabled,
            scrollKey)
    End Function

    ''' <summary>
    ''' stepDescription and content are not Optional here. A call that gives only a step title
    ''' therefore binds to the node-based overload. A non-Nothing content control is first turned
    ''' into a node so that the node-based overload can do all the layout.
    ''' </summary>
    Public Shared Function WizardPage(
        stepTitle As JalriRex.Controls.ControlsBase,
        stepDescription As JalriRex.Controls.ControlsBase,
        content As JalriRex.Controls.ControlsBase,
        Optional actions As IMASLayoutNode = Nothing,
        Optional progress As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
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
        Dim contentNode As IMASLayoutNode = Nothing
        If content IsNot Nothing Then
            ' The inner stack uses zero spacing and no padding, so it adds nothing around the
            ' control. contentHeight is applied twice: to the control inside this stack, and again
            ' by the node-based overload to the stack itself. Both default to Fill(1.0).
            contentNode = DRAVOLIOComposition.Vertical(
                New DRAVOLIOLayoutItem() {
                    DRAVOLIOComposition.Item(content,
                        DRAVOLIOSizePolicy.Fill(1.0F),
                        If(contentHeight, DRAVOLIOSizePolicy.Fill(1.0F)),
                        DRAVOLIOLayoutAlignment.Stretch)
                },
                0.0F,
                DRAVOLIOLayoutThickness.None(),
                DRAVOLIOLayoutAlignment.Stretch)
        End If

        ' A Nothing content is forwarded as a Nothing node, and the wizard then simply has no
        ' content item.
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
    ''' Orders the buttons cancel, back, next, leaving out any that are Nothing, and reuses the list
    ''' ActionsRow. With key "wiz" and all three present, the keys are "wiz.0", "wiz.1" and "wiz.2"
    ''' in that order. Without a cancel button, back becomes "wiz.0".
    ''' </summary>
    Public Shared Function WizardActionsRow(
        nextButton As JalriRex.Controls.ControlsBase,
        Optional backButton As JalriRex.Controls.ControlsBase = Nothing,
        Optional cancelButton As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_ACTIONS_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
        Dim controls As New List(Of JalriRex.Controls.ControlsBase)()

        If cancelButton IsNot Nothing Then
            controls.Add(cancelButton)
        End If

        If backButton IsNot Nothing Then
            controls.Add(backButton)
        End If

        If nextButton IsNot Nothing Then
            controls.Add(nextButton)
        End If

        Return ActionsRow(controls.ToArray(),
            spacing,
            padding,
            key,
            useDefaultVisualPolish)
    End Function

    ''' <summary>
    ''' Same template and defaults as SettingsPage: spacing 18, width 760 and scrolling on. It
    ''' converts DRAVOLIODetailsSection entries and takes its fallback padding from
    ''' ResolveDetailsPagePadding.
    ''' </summary>
    Public Shared Function DetailsPage(
        sections As IEnumerable(Of DRAVOLIODetailsSection),
        Optional title As JalriRex.Controls.ControlsBase = Nothing,
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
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
        Return BuildSectionTemplatePage(
            sections,
            Function(sectionEntry As DRAVOLIODetailsSection)
                Return sectionEntry.ToLayoutItem()
            End Function,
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
    ''' Factory over the DRAVOLIODetailsSection constructor. title and description may be Nothing,
    ''' as the text overload passes them for blank text.
    ''' </summary>
    Public Shared Function DetailsSection(
        title As JalriRex.Controls.ControlsBase,
        rows As IEnumerable(Of DRAVOLIODetailsRow),
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = 12.0F,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection
        Return New DRAVOLIODetailsSection(
            title,
            rows,
            description,
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)
    End Function

    ''' <summary>
    ''' Like SettingsSection, a blank titleText forwards Nothing instead of an empty heading.
    ''' Descriptions are created only for non-blank text.
    ''' </summary>
    Public Shared Function DetailsSection(
        titleText As String,
        rows As IEnumerable(Of DRAVOLIODetailsRow),
        Optional descriptionText As String = "",
        Optional spacing As Single = 12.0F,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection
        Dim titleLabel As JalriRex.Controls.DRAVOLIOLabel = Nothing
        Dim descriptionLabel As JalriRex.Controls.DRAVOLIOLabel = Nothing

        If Not String.IsNullOrWhiteSpace(titleText) Then
            titleLabel = CreateDetailsTitleLabel(titleText)
        End If

        If Not String.IsNullOrWhiteSpace(descriptionText) Then
            descriptionLabel = CreateDetailsDescriptionLabel(descriptionText)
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
    ''' Factory over the DRAVOLIODetailsRow constructor. All size policies and spacing values are
    ''' forwarded without change.
    ''' </summary>
    Public Shared Function DetailsRow(
        label As JalriRex.Controls.ControlsBase,
        valueControl As JalriRex.Controls.ControlsBase,
        Optional description As JalriRex.Controls.ControlsBase = Nothing,
        Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
        Optional valueWidth As DRAVOLIOSizePolicy = Nothing,
        Optional valueHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = 18.0F,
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
    ''' Both the label and the value label are always created, so a Nothing valueText shows as an
    ''' empty value. Only the description depends on its text being non-blank.
    ''' </summary>
    Public Shared Function DetailsRow(
        labelText As String,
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
        ' The row label here uses the Secondary role, while the value below uses Primary. This is
        ' the reverse of a settings row, whose label is Primary.
        Dim labelControl As JalriRex.Controls.DRAVOLIOLabel = CreateDetailsRowLabel(labelText)
        Dim valueControl As JalriRex.Controls.DRAVOLIOLabel = CreateDetailsValueLabel(valueText)
        Dim descriptionControl As JalriRex.Controls.DRAVOLIOLabel = Nothing

        If Not String.IsNullOrWhiteSpace(descriptionText) Then
            descriptionControl = CreateDetailsRowDescriptionLabel(descriptionText)
        End If

        Return DetailsRow(
            labelControl,
            valueControl,
            descriptionControl,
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
    ''' Stacks illustration, title, message and actions, all Center aligned. The illustration and
    ''' actions get Auto size, while title and message get Fill(1.0) width. Unlike the other page
    ''' builders, there is no scroll option. The stack is width-capped first, 560 by default, and
    ''' can then be centred vertically.
    ''' </summary>
    Public Shared Function EmptyStatePage(
        title As JalriRex.Controls.ControlsBase,
        Optional message As JalriRex.Controls.ControlsBase = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional illustration As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = 12.0F,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional maxContentWidth As Single = 560.0F,
        Optional centerVertically As Boolean = True,
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
        Dim items As New List(Of DRAVOLIOLayoutItem)()

        If illustration IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(illustration,
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Center,
                ResolveEmptyIllustrationMargin(useDefaultVisualPolish)))
        End If

        If title IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(title,
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Center,
                ResolveEmptyTitleMargin(useDefaultVisualPolish)))
        End If

        If message IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(message,
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Center,
                ResolveEmptyMessageMargin(useDefaultVisualPolish)))
        End If

        If actions IsNot Nothing Then
            ' Actions here are Center aligned with a polished margin of 0, 8, 0, 0. On the other
            ' pages, actions are End aligned.
            items.Add(DRAVOLIOComposition.NodeItem(actions,
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Center,
                ResolveEmptyActionsMargin(useDefaultVisualPolish)))
        End If

        ' The width cap is applied before vertical centering, so the centering stack receives the
        ' already capped node. A maxContentWidth of 0 leaves the content uncapped but still
        ' centred when centerVertically is on.
        Dim emptyNode As IMASLayoutNode = WrapMaxContentWidth(
            DRAVOLIOComposition.Vertical(items.ToArray(),
                SafeSpacing(spacing),
                ResolveEmptyStatePadding(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Center),
            maxContentWidth)

        If Not centerVertically Then
            Return emptyNode
        End If

        ' The content sits at Auto height between two zero-size spacers that carry identical
        ' Fill(1.0) height policies. The outer stack has no spacing or padding of its own, so only
        ' the spacers separate the content from the top and bottom edges.
        Return DRAVOLIOComposition.Vertical(
            New DRAVOLIOLayoutItem() {
                DRAVOLIOComposition.NodeItem(New DRAVOLIOSpacerLayoutNode(0.0F, 0.0F),
                    Nothing,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    DRAVOLIOLayoutAlignment.Stretch),
                DRAVOLIOComposition.NodeItem(emptyNode,
                    Nothing,
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOLayoutAlignment.Stretch),
                DRAVOLIOComposition.NodeItem(New DRAVOLIOSpacerLayoutNode(0.0F, 0.0F),
                    Nothing,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    DRAVOLIOLayoutAlignment.Stretch)
            },
            0.0F,
            DRAVOLIOLayoutThickness.None(),
            DRAVOLIOLayoutAlignment.Stretch)
    End Function

    ''' <summary>
    ''' The title label is always created: Heading, Primary, horizontally centred, multi-line and
    ''' word-wrapped, even when titleText is blank. The message label exists only when messageText
    ''' has non-whitespace content.
    ''' </summary>
    Public Shared Function EmptyStatePage(
        titleText As String,
        Optional messageText As String = "",
        Optional actions As IMASLayoutNode = Nothing,
        Optional illustration As JalriRex.Controls.ControlsBase = Nothing,
        Optional spacing As Single = 12.0F,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional maxContentWidth As Single = 560.0F,
        Optional centerVertically As Boolean = True,
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
        Dim titleLabel As JalriRex.Controls.DRAVOLIOLabel = CreateEmptyStateTitleLabel(titleText)
        Dim messageLabel As JalriRex.Controls.DRAVOLIOLabel = Nothing

        If Not String.IsNullOrWhiteSpace(messageText) Then
            messageLabel = CreateEmptyStateMessageLabel(messageText)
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
    ''' Shared engine for the section-based Form, SettingsPage and DetailsPage. It adds header
    ''' items, the converted sections and the actions node, builds one Vertical stack, then applies
    ''' the scroll or width wrapper. The Class constraint on TSection is what allows sections to be
    ''' tested against Nothing. The argument checks run first, so a missing converter or resolver
    ''' throws before any item is built.
    ''' </summary>
    Private Shared Function BuildSectionTemplatePage(Of TSection As Class)(
        sections As IEnumerable(Of TSection),
        sectionToItem As Func(Of TSection, DRAVOLIOLayoutItem),
        title As JalriRex.Controls.ControlsBase,
        description As JalriRex.Controls.ControlsBase,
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
        If sectionToItem Is Nothing Then
            Throw New ArgumentNullException(NameOf(sectionToItem))
        End If

        If paddingResolver Is Nothing Then
            Throw New ArgumentNullException(NameOf(paddingResolver))
        End If

        Dim items As New List(Of DRAVOLIOLayoutItem)()

        ' Header items must be added before the sections, and the actions after them, because the
        ' stack keeps list order.
        AddTemplateHeaderItems(items,
            title,
            description,
            titleHeight,
            descriptionHeight,
            useDefaultVisualPolish)

        If sections IsNot Nothing Then
            ' A Nothing section is skipped without calling the converter, and a Nothing item
            ' returned by the converter is skipped too. An empty or all-Nothing sequence therefore
            ' yields a page with only its header and actions.
            For Each sectionEntry As TSection In sections
                If sectionEntry IsNot Nothing Then
                    Dim sectionItem As DRAVOLIOLayoutItem = sectionToItem(sectionEntry)
                    If sectionItem IsNot Nothing Then
                        items.Add(sectionItem)
                    End If
                End If
            Next
        End If

        AddTemplateActionsItem(items,
            actions,
            actionsWidth,
            actionsHeight,
            useDefaultVisualPolish)

        ' The padding comes from the page-specific resolver. Form falls back to Symmetric(30, 28),
        ' while settings and details pages fall back to Symmetric(32, 30).
        Dim templateNode As IMASLayoutNode = DRAVOLIOComposition.Vertical(items.ToArray(),
            SafeSpacing(spacing),
            paddingResolver(padding, useDefaultVisualPolish),
            DRAVOLIOLayoutAlignment.Stretch)

        Return WrapScrollableOrMaxContentWidth(
            templateNode,
            maxContentWidth,
            scrollEnabled,
            scrollKey)
    End Function

    ''' <summary>
    ''' Appends title and then description to the caller's list in place. It gives them the same
    ''' settings as the field-based Form header: Fill(1.0) width, Auto height unless overridden,
    ''' Stretch alignment and the polished header margins. It throws when the list is Nothing.
    ''' </summary>
    Private Shared Sub AddTemplateHeaderItems(
        items As IList(Of DRAVOLIOLayoutItem),
        title As JalriRex.Controls.ControlsBase,
        description As JalriRex.Controls.ControlsBase,
        titleHeight As DRAVOLIOSizePolicy,
        descriptionHeight As DRAVOLIOSizePolicy,
        useDefaultVisualPolish As Boolean)
        If items Is Nothing Then
            Throw New ArgumentNullException(NameOf(items))
        End If

        If title IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(title,
                DRAVOLIOSizePolicy.Fill(1.0F),
                If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveFormTitleMargin(useDefaultVisualPolish)))
        End If

        If description IsNot Nothing Then
            items.Add(DRAVOLIOComposition.Item(description,
                DRAVOLIOSizePolicy.Fill(1.0F),
                If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveFormDescriptionMargin(useDefaultVisualPolish)))
        End If
    End Sub

    ''' <summary>
    ''' Appends the actions node as an End-aligned NodeItem. Because BuildSectionTemplatePage calls
    ''' it after adding the sections, actions always come last on the page.
    ''' </summary>
    Private Shared Sub AddTemplateActionsItem(
        items As IList(Of DRAVOLIOLayoutItem),
        actions As IMASLayoutNode,
        actionsWidth As DRAVOLIOSizePolicy,
        actionsHeight As DRAVOLIOSizePolicy,
        useDefaultVisualPolish As Boolean)
        If items Is Nothing Then
            Throw New ArgumentNullException(NameOf(items))
        End If

        If actions IsNot Nothing Then
            items.Add(DRAVOLIOComposition.NodeItem(actions,
                If(actionsWidth, DRAVOLIOSizePolicy.Auto()),
                If(actionsHeight, DRAVOLIOSizePolicy.Auto()),
                DRAVOLIOLayoutAlignment.End,
                ResolveFormActionsMargin(useDefaultVisualPolish)))
        End If
    End Sub

    ''' <summary>
    ''' Picks one outer wrapper. With scrolling on, maxContentWidth goes to
    ''' DRAVOLIOVerticalScrollLayoutNode without the IsFinitePositive test, and WrapMaxContentWidth
    ''' is not applied. With scrolling off, WrapMaxContentWidth decides whether to cap. A Nothing
    ''' node returns Nothing before either path is taken.
    ''' </summary>
    Private Shared Function WrapScrollableOrMaxContentWidth(
        node As IMASLayoutNode,
        maxContentWidth As Single,
        scrollEnabled As Boolean,
        scrollKey As String) As IMASLayoutNode
        If node Is Nothing Then
            Return Nothing
        End If

        If scrollEnabled Then
            Return New DRAVOLIOVerticalScrollLayoutNode(node,
                If(scrollKey, String.Empty), maxContentWidth, Nothing)
        End If

        Return WrapMaxContentWidth(node, maxContentWidth)
    End Function

    ''' <summary>
    ''' Form section heading style: Heading variant, Primary role, left and vertically centred.
    ''' MultiLine and WordWrap are not set here, so they keep the label's own defaults. A Nothing
    ''' text becomes an empty label.
    ''' </summary>
    Private Shared Function CreateSectionTitleLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Heading
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Primary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        Return label
    End Function

    ''' <summary>
    ''' Form section description style: Body variant with the Secondary role, left-aligned. Like the
    ''' title, it does not set wrapping.
    ''' </summary>
    Private Shared Function CreateSectionDescriptionLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Body
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Secondary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        Return label
    End Function

    ''' <summary>
    ''' Produces the same style as CreateSectionTitleLabel, but changes here affect only settings
    ''' section titles.
    ''' </summary>
    Private Shared Function CreateSettingsTitleLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Heading
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Primary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        Return label
    End Function

    ''' <summary>
    ''' Same style as CreateSectionDescriptionLabel, used only for settings section descriptions.
    ''' </summary>
    Private Shared Function CreateSettingsDescriptionLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Body
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Secondary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        Return label
    End Function

    ''' <summary>
    ''' Settings row label: Body variant with the Primary role, the same style the text overload of
    ''' Field builds inline.
    ''' </summary>
    Private Shared Function CreateSettingsRowLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Body
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Primary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        Return label
    End Function

    ''' <summary>
    ''' Settings row description: Body/Secondary without wrapping. This differs from the details row
    ''' description, which is a wrapped Caption/Muted label.
    ''' </summary>
    Private Shared Function CreateSettingsRowDescriptionLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Body
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Secondary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        Return label
    End Function

    ''' <summary>
    ''' Details section title, styled the same as form and settings section titles.
    ''' </summary>
    Private Shared Function CreateDetailsTitleLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Heading
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Primary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        Return label
    End Function

    ''' <summary>
    ''' Details section description, styled the same as the other section descriptions.
    ''' </summary>
    Private Shared Function CreateDetailsDescriptionLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Body
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Secondary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        Return label
    End Function

    ''' <summary>
    ''' Details row label uses the Secondary role, so that the Primary-role value next to it stands
    ''' out.
    ''' </summary>
    Private Shared Function CreateDetailsRowLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Body
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Secondary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        Return label
    End Function

    ''' <summary>
    ''' The value label is the only row-level label here with MultiLine and WordWrap on, so long
    ''' values can wrap inside the row.
    ''' </summary>
    Private Shared Function CreateDetailsValueLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Body
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Primary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        label.MultiLine = True
        label.WordWrap = True
        Return label
    End Function

    ''' <summary>
    ''' Row description in the smallest style used here, Caption with the Muted role, and wrapped.
    ''' </summary>
    Private Shared Function CreateDetailsRowDescriptionLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Caption
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Muted
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Left
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        label.MultiLine = True
        label.WordWrap = True
        Return label
    End Function

    ''' <summary>
    ''' Empty-state title: horizontally centred rather than left-aligned, and wrapped, to match the
    ''' Center-aligned empty-state stack.
    ''' </summary>
    Private Shared Function CreateEmptyStateTitleLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Heading
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Primary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Center
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        label.MultiLine = True
        label.WordWrap = True
        Return label
    End Function

    ''' <summary>
    ''' Empty-state message: Body/Secondary, centred and wrapped like the title.
    ''' </summary>
    Private Shared Function CreateEmptyStateMessageLabel(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim label As New JalriRex.Controls.DRAVOLIOLabel(If(text, String.Empty))
        label.LabelVariant = JalriRex.Controls.DRAVOLIOLabelVariant.Body
        label.TextRole = JalriRex.Controls.DRAVOLIOLabel.LabelTextRole.Secondary
        label.HorizontalAlignment = JalriRex.Controls.DRAVOLIOHorizontalAlignment.Center
        label.VerticalAlignment = JalriRex.Controls.DRAVOLIOVerticalAlignment.Center
        label.MultiLine = True
        label.WordWrap = True
        Return label
    End Function

    ''' <summary>
    ''' With polish off, the caller's padding is returned untouched, even when it is all zero. With
    ''' polish on, an all-zero padding is replaced by Symmetric(32, 30), and any padding with at
    ''' least one non-zero side is kept; for example 0, 0, 0, 4 stays 0, 0, 0, 4.
    ''' </summary>
    Private Shared Function ResolveWizardPagePadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return value
        End If

        If IsEmptyThickness(value) Then
            Return DRAVOLIOLayoutThickness.Symmetric(32.0F, 30.0F)
        End If

        Return value
    End Function

    ''' <summary>
    ''' The polished margin for the progress control is 0, 0, 0, 6, given to the
    ''' DRAVOLIOLayoutThickness constructor in that order. With polish off it is None().
    ''' </summary>
    Private Shared Function ResolveWizardProgressMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, 6.0F)
    End Function

    ''' <summary>
    ''' Same rule and fallback values as ResolveWizardPagePadding and ResolveSettingsPagePadding:
    ''' Symmetric(32, 30), used only when polish is on and the padding is all zero.
    ''' </summary>
    Private Shared Function ResolveDetailsPagePadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return value
        End If

        If IsEmptyThickness(value) Then
            Return DRAVOLIOLayoutThickness.Symmetric(32.0F, 30.0F)
        End If

        Return value
    End Function

    ''' <summary>
    ''' Empty-state pages fall back to Symmetric(34, 30), the only resolver with a first value of
    ''' 34. The fallback applies only when polish is on and the given padding is all zero.
    ''' </summary>
    Private Shared Function ResolveEmptyStatePadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return value
        End If

        If IsEmptyThickness(value) Then
            Return DRAVOLIOLayoutThickness.Symmetric(34.0F, 30.0F)
        End If

        Return value
    End Function

    ''' <summary>
    ''' The polished illustration margin is 0, 0, 0, 8, the same thickness as the message margin
    ''' below.
    ''' </summary>
    Private Shared Function ResolveEmptyIllustrationMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, 8.0F)
    End Function

    ''' <summary>
    ''' The polished empty-state title margin is 0, 0, 0, 2, identical to the form title margin.
    ''' </summary>
    Private Shared Function ResolveEmptyTitleMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, 2.0F)
    End Function

    ''' <summary>
    ''' The polished message margin is 0, 0, 0, 8, the same as the illustration margin.
    ''' </summary>
    Private Shared Function ResolveEmptyMessageMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, 8.0F)
    End Function

    ''' <summary>
    ''' The polished empty-state actions margin is 0, 8, 0, 0, the same thickness as
    ''' ResolveFormActionsMargin.
    ''' </summary>
    Private Shared Function ResolveEmptyActionsMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return New DRAVOLIOLayoutThickness(0.0F, 8.0F, 0.0F, 0.0F)
    End Function

    ''' <summary>
    ''' Settings pages share the wizard and details fallback of Symmetric(32, 30).
    ''' </summary>
    Private Shared Function ResolveSettingsPagePadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return value
        End If

        If IsEmptyThickness(value) Then
            Return DRAVOLIOLayoutThickness.Symmetric(32.0F, 30.0F)
        End If

        Return value
    End Function

    ''' <summary>
    ''' Fallback of Symmetric(30, 28). The field-based Form calls this directly, and the
    ''' section-based Form receives it as the template's padding resolver.
    ''' </summary>
    Private Shared Function ResolveFormPadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return value
        End If

        If IsEmptyThickness(value) Then
            Return DRAVOLIOLayoutThickness.Symmetric(30.0F, 28.0F)
        End If

        Return value
    End Function

    ''' <summary>
    ''' Written as one combined condition, but it gives the same results as the other padding
    ''' resolvers. Polish off, or any non-zero side, returns value. Polish on with an all-zero
    ''' padding gives 0, 8, 0, 0.
    ''' </summary>
    Private Shared Function ResolveActionsPadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
            Return New DRAVOLIOLayoutThickness(0.0F, 8.0F, 0.0F, 0.0F)
        End If

        Return value
    End Function

    ''' <summary>
    ''' The polished title margin is 0, 0, 0, 2. It is used by the field-based Form, the template
    ''' header and the wizard title.
    ''' </summary>
    Private Shared Function ResolveFormTitleMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, 2.0F)
    End Function

    ''' <summary>
    ''' The non-zero component is DEFAULT_FORM_ACTIONS_SPACING, so with the current constant the
    ''' polished margin is 0, 0, 0, 10.
    ''' </summary>
    Private Shared Function ResolveFormDescriptionMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, DEFAULT_FORM_ACTIONS_SPACING)
    End Function

    ''' <summary>
    ''' The polished margin is 0, 8, 0, 0 for form submit areas, template actions and wizard
    ''' actions. With polish off it is None().
    ''' </summary>
    Private Shared Function ResolveFormActionsMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return New DRAVOLIOLayoutThickness(0.0F, 8.0F, 0.0F, 0.0F)
    End Function

    ''' <summary>
    ''' Compares all four sides exactly with zero, which is how the resolvers tell an unspecified
    ''' padding from a given one. A side of 0.5 counts as set and blocks the fallback. -0.0 compares
    ''' equal to 0.0, so it counts as empty. A NaN side never equals zero, so it also counts as set.
    ''' </summary>
    Private Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
        Return value.Left = 0.0F AndAlso value.Top = 0.0F AndAlso value.Right = 0.0F AndAlso value.Bottom = 0.0F
    End Function

    ''' <summary>
    ''' Clamps spacing to a finite, non-negative value: NaN, either infinity and negatives such as
    ''' -4 all become 0, while 0 and 16 pass through. It is applied by Form, ActionsRow, WizardPage,
    ''' EmptyStatePage and the section template. The Vertical overloads and the section, field and
    ''' row factories pass spacing on unchanged.
    ''' </summary>
    Private Shared Function SafeSpacing(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If
        Return value
    End Function

    ''' <summary>
    ''' Caps width by nesting the node in a one-item vertical stack with zero spacing and no
    ''' padding. The node gets Fixed(maxContentWidth) width, Fill(1.0) height and Center alignment,
    ''' with the outer stack also Center aligned. For maxContentWidth 760 the node gets Fixed(760).
    ''' For 0, a negative value, NaN or infinity, the node is returned as it is.
    ''' </summary>
    Private Shared Function WrapMaxContentWidth(
        node As IMASLayoutNode,
        maxContentWidth As Single) As IMASLayoutNode
        If node Is Nothing Then
            Return Nothing
        End If

        If Not IsFinitePositive(maxContentWidth) Then
            Return node
        End If

        Return DRAVOLIOComposition.Vertical(
            New DRAVOLIOLayoutItem() {
                DRAVOLIOComposition.NodeItem(node,
                    DRAVOLIOSizePolicy.Fixed(maxContentWidth),
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    DRAVOLIOLayoutAlignment.Center)
            },
            0.0F,
            DRAVOLIOLayoutThickness.None(),
            DRAVOLIOLayoutAlignment.Center)
    End Function

    ''' <summary>
    ''' True only for real numbers above zero. NaN is tested explicitly, and positive infinity is
    ''' rejected by the IsInfinity check even though it would pass the greater-than-zero test.
    ''' </summary>
    Private Shared Function IsFinitePositive(value As Single) As Boolean
        Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0.0F
    End Function
End Class
End Namespace
