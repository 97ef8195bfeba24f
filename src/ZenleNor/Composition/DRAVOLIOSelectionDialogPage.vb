' Assembles a selection dialog page as one vertical stack of up to five rows: title, description,
' toolbar, content and actions, each skipped when not supplied. FromText builds the title and
' description labels from text and forwards everything to Create. Content, ToolbarRow and
' ActionsRow build the node arguments that Create expects. With useDefaultVisualPolish on, empty
' padding and all row margins come from DRAVOLIOCompositionPageSizeTokens; with it off, margins
' are None and padding passes through. The content row may be wrapped in a vertical scroll node or
' capped to a fixed width.
Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Globalization
Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Composition

    ''' <summary>
    ''' Composes a selection dialog page from title, description, toolbar, content and actions.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSelectionDialogPage
        ''' <summary>
        ''' Spacing defaults come from the page size tokens; they must be constants because they
        ''' serve as default values of optional parameters.
        ''' </summary>
        Private Const DEFAULT_SPACING As Single = DRAVOLIOCompositionPageSizeTokens.SelectionDialogSpacing
        Private Const DEFAULT_TOOLBAR_SPACING As Single = DRAVOLIOCompositionPageSizeTokens.SelectionDialogToolbarSpacing
        Private Const DEFAULT_ACTIONS_SPACING As Single = DRAVOLIOCompositionPageSizeTokens.SelectionDialogActionsSpacing
        ''' <summary>
        ''' Zero means no width cap, because WrapMaxContentWidth wraps only when
        ''' DRAVOLIOCompositionPageSizeTokens.IsFinitePositive accepts the width.
        ''' </summary>
        Private Const DEFAULT_MAX_CONTENT_WIDTH As Single = 0.0F

        ''' <summary>
        ''' Private constructor; the class offers only shared methods.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates a page-level composition tree for typed selection dialogs.
        ''' </summary>
        Friend Shared Function Create(
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional toolbar As IMASLayoutNode = Nothing,
            Optional content As IMASLayoutNode = Nothing,
            Optional actions As IMASLayoutNode = Nothing,
            Optional spacing As Single = DEFAULT_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional toolbarHeight As DRAVOLIOSizePolicy = Nothing,
            Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
            Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
            Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = DEFAULT_MAX_CONTENT_WIDTH,
            Optional scrollEnabled As Boolean = False,
            Optional scrollKey As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' Rows are appended in a fixed top-to-bottom order, and each absent part leaves no
            ' row, so an all-Nothing call yields an empty vertical stack.
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            If title IsNot Nothing Then
                ' Title and description are controls and so use Item; toolbar, content and actions
                ' are nodes and so use NodeItem. The fixed keys name each row.
                items.Add(DRAVOLIOComposition.Item(
                    title,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveTitleMargin(useDefaultVisualPolish),
                    "DRAVOLIOSelectionDialogPage.Title"))
            End If

            If description IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(
                    description,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveDescriptionMargin(useDefaultVisualPolish),
                    "DRAVOLIOSelectionDialogPage.Description"))
            End If

            If toolbar IsNot Nothing Then
                items.Add(DRAVOLIOComposition.NodeItem(
                    toolbar,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    If(toolbarHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveToolbarMargin(useDefaultVisualPolish),
                    "DRAVOLIOSelectionDialogPage.Toolbar"))
            End If

            ' Content is wrapped first, for scrolling or a width cap, and the wrapper rather than
            ' the original node becomes the row.
            If content IsNot Nothing Then
                Dim contentSlot As IMASLayoutNode =
                    WrapContentSlot(content, maxContentWidth, scrollEnabled, scrollKey)

                ' Content is the only row whose height defaults to Fill, so it absorbs the space
                ' left by the Auto rows. It also gets no margin, whatever the polish setting.
                items.Add(DRAVOLIOComposition.NodeItem(
                    contentSlot,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    If(contentHeight, DRAVOLIOSizePolicy.Fill(1.0F)),
                    DRAVOLIOLayoutAlignment.Stretch,
                    CType(Nothing, DRAVOLIOLayoutThickness),
                    "DRAVOLIOSelectionDialogPage.Content"))
            End If

            ' Actions default to Auto width and End alignment, so the row keeps its natural width
            ' and sits at the end of the cross axis instead of stretching.
            If actions IsNot Nothing Then
                items.Add(DRAVOLIOComposition.NodeItem(
                    actions,
                    If(actionsWidth, DRAVOLIOSizePolicy.Auto()),
                    If(actionsHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.[End],
                    ResolveActionsMargin(useDefaultVisualPolish),
                    "DRAVOLIOSelectionDialogPage.Actions"))
            End If

            ' Spacing goes through SafeSpacing and padding through ResolvePagePadding before the
            ' stack is built.
            Return DRAVOLIOComposition.Vertical(
                items.ToArray(),
                SafeSpacing(spacing),
                ResolvePagePadding(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Stretch)
        End Function

        ''' <summary>
        ''' Convenience overload that creates standard text labels for the page context.
        ''' </summary>
        Friend Shared Function FromText(
            Optional titleText As String = "",
            Optional descriptionText As String = "",
            Optional toolbar As IMASLayoutNode = Nothing,
            Optional content As IMASLayoutNode = Nothing,
            Optional actions As IMASLayoutNode = Nothing,
            Optional spacing As Single = DEFAULT_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional toolbarHeight As DRAVOLIOSizePolicy = Nothing,
            Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
            Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
            Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = DEFAULT_MAX_CONTENT_WIDTH,
            Optional scrollEnabled As Boolean = False,
            Optional scrollKey As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' Labels stay Nothing for blank text, which makes Create leave those rows out
            ' entirely.
            Dim titleLabel As DRAVOLIOLabel = Nothing
            Dim descriptionLabel As DRAVOLIOLabel = Nothing

            ' Whitespace-only text counts as blank; for example, "  " produces no title row.
            If Not String.IsNullOrWhiteSpace(titleText) Then
                titleLabel = CreateTitleLabel(titleText)
            End If

            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                descriptionLabel = CreateDescriptionLabel(descriptionText)
            End If

            Return Create(
                titleLabel,
                descriptionLabel,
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
        ''' Wraps one page content control in a vertical layout node.
        ''' </summary>
        Friend Shared Function Content(
            control As DRAVOLIOControlBase,
            Optional width As DRAVOLIOSizePolicy = Nothing,
            Optional height As DRAVOLIOSizePolicy = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "") As IMASLayoutNode

            ' A null control yields Nothing, which Create then treats as having no content row.
            If control Is Nothing Then Return Nothing

            ' A single-item stack with zero spacing and no padding; the control fills both ways
            ' unless a width or height is given.
            Return DRAVOLIOComposition.Vertical(
                New DRAVOLIOLayoutItem() {
                    DRAVOLIOComposition.Item(
                        control,
                        If(width, DRAVOLIOSizePolicy.Fill(1.0F)),
                        If(height, DRAVOLIOSizePolicy.Fill(1.0F)),
                        DRAVOLIOLayoutAlignment.Stretch,
                        margin,
                        If(key, String.Empty))
                },
                0.0F,
                DRAVOLIOLayoutThickness.None(),
                DRAVOLIOLayoutAlignment.Stretch)
        End Function

        ''' <summary>
        ''' Creates a toolbar row for a dedicated selection dialog page.
        ''' </summary>
        Friend Shared Function ToolbarRow(
            controls As IEnumerable(Of DRAVOLIOControlBase),
            Optional spacing As Single = DEFAULT_TOOLBAR_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' A null sequence, or one holding only nulls, gives an empty toolbar row.
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            If controls IsNot Nothing Then
                Dim index As Integer = 0

                For Each control As DRAVOLIOControlBase In controls
                    If control Is Nothing Then Continue For

                    ' Keys are built only when a base key is given, and the index counts only
                    ' non-null controls. With key "tools" and controls a, Nothing, b, the keys are
                    ' "tools.0" and "tools.1".
                    Dim itemKey As String =
                        If(String.IsNullOrEmpty(key),
                           String.Empty,
                           key & "." & index.ToString(CultureInfo.InvariantCulture))

                    ' Each toolbar control keeps its natural size and is centred across the row.
                    items.Add(DRAVOLIOComposition.Item(
                        control,
                        DRAVOLIOSizePolicy.Auto(),
                        DRAVOLIOSizePolicy.Auto(),
                        DRAVOLIOLayoutAlignment.Center,
                        CType(Nothing, DRAVOLIOLayoutThickness),
                        itemKey))

                    index += 1
                Next
            End If

            Return DRAVOLIOComposition.Horizontal(
                items.ToArray(),
                SafeSpacing(spacing),
                ResolveToolbarPadding(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Center)
        End Function

        ''' <summary>
        ''' Creates an action row from a primary and an optional secondary control.
        ''' </summary>
        Friend Shared Function ActionsRow(
            primary As DRAVOLIOControlBase,
            Optional secondary As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = DEFAULT_ACTIONS_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' Both ActionsRow overloads delegate to DRAVOLIOPage and differ from calling it
            ' directly only in the default spacing they pass.
            Return DRAVOLIOPage.ActionsRow(
                primary,
                secondary,
                spacing,
                padding,
                key,
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Creates an action row from the given controls.
        ''' </summary>
        Friend Shared Function ActionsRow(
            controls As IEnumerable(Of DRAVOLIOControlBase),
            Optional spacing As Single = DEFAULT_ACTIONS_SPACING,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            Return DRAVOLIOPage.ActionsRow(
                controls,
                spacing,
                padding,
                key,
                useDefaultVisualPolish)
        End Function

        Private Shared Function CreateTitleLabel(ByVal text As String) As DRAVOLIOLabel
            ' A null text becomes empty. The title label uses the heading variant and the primary
            ' text role, is left aligned, and wraps across lines.
            Return New DRAVOLIOLabel(If(text, String.Empty)) With {
                .LabelVariant = DRAVOLIOLabelVariant.Heading,
                .TextRole = DRAVOLIOLabelTextRole.Primary,
                .HorizontalAlignment = DRAVOLIOHorizontalAlignment.Left,
                .VerticalAlignment = DRAVOLIOVerticalAlignment.Center,
                .MultiLine = True,
                .WordWrap = True
            }
        End Function

        Private Shared Function CreateDescriptionLabel(ByVal text As String) As DRAVOLIOLabel
            ' Built like the title label, but with the body variant and the secondary text role.
            Return New DRAVOLIOLabel(If(text, String.Empty)) With {
                .LabelVariant = DRAVOLIOLabelVariant.Body,
                .TextRole = DRAVOLIOLabelTextRole.Secondary,
                .HorizontalAlignment = DRAVOLIOHorizontalAlignment.Left,
                .VerticalAlignment = DRAVOLIOVerticalAlignment.Center,
                .MultiLine = True,
                .WordWrap = True
            }
        End Function

        ''' <summary>
        ''' An explicitly set padding is always kept. An empty one is replaced only when polish is
        ''' on; with polish off it passes through as it is.
        ''' </summary>
        Private Shared Function ResolvePagePadding(
            ByVal value As DRAVOLIOLayoutThickness,
            ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.SelectionDialogPagePadding()
            End If

            Return value
        End Function

        ''' <summary>
        ''' With polish on, an empty toolbar padding becomes None; otherwise the given value is
        ''' used.
        ''' </summary>
        Private Shared Function ResolveToolbarPadding(
            ByVal value As DRAVOLIOLayoutThickness,
            ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return value
        End Function

        ''' <summary>
        ''' Each margin resolver takes no caller value: polish on gives the token margin, polish off
        ''' gives None.
        ''' </summary>
        Private Shared Function ResolveTitleMargin(
            ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.SelectionDialogTitleMargin()
        End Function

        Private Shared Function ResolveDescriptionMargin(
            ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.SelectionDialogDescriptionMargin()
        End Function

        Private Shared Function ResolveToolbarMargin(
            ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.SelectionDialogToolbarMargin()
        End Function

        Private Shared Function ResolveActionsMargin(
            ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.SelectionDialogActionsMargin()
        End Function

        Private Shared Function WrapContentSlot(
            ByVal node As IMASLayoutNode,
            ByVal maxContentWidth As Single,
            ByVal scrollEnabled As Boolean,
            ByVal scrollKey As String) As IMASLayoutNode

            ' Create calls this only with a non-null node; this check covers any other caller.
            If node Is Nothing Then Return Nothing

            ' With scrolling on, the width cap is handed to the scroll node as it is and
            ' WrapMaxContentWidth is not used, so only one of the two wrappers ever applies.
            If scrollEnabled Then
                Return New DRAVOLIOVerticalScrollLayoutNode(
                    node,
                    NormalizeScrollKey(scrollKey),
                    maxContentWidth,
                    DRAVOLIOLayoutThickness.None())
            End If

            Return WrapMaxContentWidth(node, maxContentWidth)
        End Function

        Private Shared Function WrapMaxContentWidth(
            ByVal node As IMASLayoutNode,
            ByVal maxContentWidth As Single) As IMASLayoutNode

            If node Is Nothing Then Return Nothing
            ' If the tokens helper rejects the width, as with the default 0, the node is returned
            ' unwrapped and the content keeps the width the page gives it.
            If Not IsFinitePositive(maxContentWidth) Then Return node

            ' For example, a width of 640 gives an outer stack holding the node at a fixed 640
            ' wide, filling the height and centred across the stack.
            Return DRAVOLIOComposition.Vertical(
                New DRAVOLIOLayoutItem() {
                    DRAVOLIOComposition.NodeItem(
                        node,
                        DRAVOLIOSizePolicy.Fixed(maxContentWidth),
                        DRAVOLIOSizePolicy.Fill(1.0F),
                        DRAVOLIOLayoutAlignment.Center,
                        CType(Nothing, DRAVOLIOLayoutThickness),
                        "")
                },
                0.0F,
                DRAVOLIOLayoutThickness.None(),
                DRAVOLIOLayoutAlignment.Center)
        End Function

        Private Shared Function NormalizeScrollKey(ByVal value As String) As String
            ' A blank key falls back to a fixed page-specific key; any other key is trimmed, so "
            ' list " becomes "list".
            If String.IsNullOrWhiteSpace(value) Then
                Return "DRAVOLIOSelectionDialogPage.Scroll"
            End If

            Return value.Trim()
        End Function

        ''' <summary>
        ''' This helper and the two below defer to DRAVOLIOCompositionPageSizeTokens, so this page
        ''' uses the same thickness, spacing and width checks as the tokens.
        ''' </summary>
        Private Shared Function IsEmptyThickness(ByVal value As DRAVOLIOLayoutThickness) As Boolean
            Return DRAVOLIOCompositionPageSizeTokens.IsEmptyThickness(value)
        End Function

        Private Shared Function SafeSpacing(ByVal value As Single) As Single
            Return DRAVOLIOCompositionPageSizeTokens.SafeSpacing(value)
        End Function

        Private Shared Function IsFinitePositive(ByVal value As Single) As Boolean
            Return DRAVOLIOCompositionPageSizeTokens.IsFinitePositive(value)
        End Function

    End Class

End Namespace
