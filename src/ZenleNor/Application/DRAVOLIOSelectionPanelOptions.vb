Namespace ZenleNor.Application
    ''' <summary>
    ''' Selection panel configuration. Every With and Add method changes this instance and returns
    ''' it. Chained calls build one object, not copies.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSelectionPanelOptions
        Private ReadOnly _items As New List(Of DRAVOLIOSelectionPanelItem)()
        ''' <summary>
        ''' Built on first read of Items and then reused. It wraps the live list, so later adds and
        ''' clears show through the same view.
        ''' </summary>
        Private _itemsView As IReadOnlyList(Of DRAVOLIOSelectionPanelItem) = Nothing

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Multiple is also the property default. The difference from SingleChoice is only the
        ''' mode. A null title becomes empty, not the "Selection" default.
        ''' </summary>
        Friend Shared Function CheckList(title As String) As DRAVOLIOSelectionPanelOptions
            Return New DRAVOLIOSelectionPanelOptions() With {.Title = If(title, String.Empty), .SelectionMode = DRAVOLIOSelectionPanelSelectionMode.Multiple}
        End Function

        Friend Shared Function SingleChoice(title As String) As DRAVOLIOSelectionPanelOptions
            Return New DRAVOLIOSelectionPanelOptions() With {.Title = If(title, String.Empty), .SelectionMode = DRAVOLIOSelectionPanelSelectionMode.Single}
        End Function

        ''' <summary>
        ''' Gets or sets the panel name.
        ''' </summary>
        Friend Property Name As String = "DRAVOLIOSelectionPanel"

        ''' <summary>
        ''' Gets or sets the visible title text.
        ''' </summary>
        Friend Property Title As String = "Selection"

        ''' <summary>
        ''' Gets or sets a small supporting line under the title.
        ''' </summary>
        Friend Property Subtitle As String = String.Empty

        ''' <summary>
        ''' Gets or sets whether multiple items can be selected.
        ''' </summary>
        Friend Property SelectionMode As DRAVOLIOSelectionPanelSelectionMode = DRAVOLIOSelectionPanelSelectionMode.Multiple

        ''' <summary>
        ''' Gets or sets the panel size preset.
        ''' </summary>
        Friend Property SizePreset As DRAVOLIOSelectionPanelSizePreset = DRAVOLIOSelectionPanelSizePreset.DialogLarge

        ''' <summary>
        ''' Gets or sets the item layout.
        ''' </summary>
        Friend Property LayoutKind As DRAVOLIOSelectionPanelLayoutKind = DRAVOLIOSelectionPanelLayoutKind.Auto

        ''' <summary>
        ''' Gets or sets whether the close button is shown.
        ''' </summary>
        Friend Property ShowCloseButton As Boolean = True

        ''' <summary>
        ''' Gets or sets whether the header can be dragged.
        ''' </summary>
        Friend Property AllowHeaderDrag As Boolean = True

        ''' <summary>
        ''' Gets or sets whether Escape cancels and closes the panel.
        ''' </summary>
        Friend Property CloseOnEscape As Boolean = True

        ''' <summary>
        ''' Gets or sets whether an outside pointer click closes the panel.
        ''' This is opt-in to avoid accidental dismissal from shell actions that live outside the panel.
        ''' </summary>
        Friend Property CloseOnOutsidePointer As Boolean = False

        ''' <summary>
        ''' Gets or sets whether outside pointer input is swallowed while open.
        ''' </summary>
        Friend Property SwallowOutsidePointer As Boolean = True

        ''' <summary>
        ''' Gets or sets the primary button text.
        ''' </summary>
        Friend Property PrimaryButtonText As String = "OK"

        ''' <summary>
        ''' Gets or sets the cancel button text.
        ''' </summary>
        Friend Property CancelButtonText As String = "Cancel"

        ''' <summary>
        ''' Gets or sets whether the cancel button is shown.
        ''' </summary>
        Friend Property ShowCancelAction As Boolean = True

        ''' <summary>
        ''' Gets or sets whether the recommended-select action is shown.
        ''' </summary>
        Friend Property ShowRecommendedAction As Boolean = False

        ''' <summary>
        ''' Gets or sets the recommended-select action text.
        ''' </summary>
        Friend Property RecommendedActionText As String = "Recommended"

        ''' <summary>
        ''' Gets or sets whether the select-all action is shown.
        ''' </summary>
        Friend Property ShowSelectAllAction As Boolean = False

        ''' <summary>
        ''' Gets or sets the select-all action text.
        ''' </summary>
        Friend Property SelectAllActionText As String = "Select All"

        ''' <summary>
        ''' Gets or sets whether the unselect action is shown.
        ''' </summary>
        Friend Property ShowUnselectAction As Boolean = False

        ''' <summary>
        ''' Gets or sets the unselect action text.
        ''' </summary>
        Friend Property UnselectActionText As String = "Unselect"

        ''' <summary>
        ''' Gets or sets the primary description text.
        ''' </summary>
        Friend Property DescriptionText As String = String.Empty

        ''' <summary>
        ''' Gets or sets the glass material used by the panel shell.
        ''' </summary>
        Friend Property SurfaceMaterial As String = "auto"

        ''' <summary>
        ''' Gets or sets the footer summary text pattern.
        ''' Use {0} for selected count and {1} for item count.
        ''' </summary>
        Friend Property SelectionSummaryFormat As String = "{0} of {1} items selected"

        ''' <summary>
        ''' Gets or sets caller-defined options data.
        ''' </summary>
        Friend Property UserState As Object

        ''' <summary>
        ''' Gets the configured items. The returned view prevents casual mutation.
        ''' </summary>
        Friend ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOSelectionPanelItem)
            Get
                ' The wrapper blocks adding or removing through Items. The items themselves stay
                ' mutable through their own properties.
                If _itemsView Is Nothing Then _itemsView = _items.AsReadOnly()
                Return _itemsView
            End Get
        End Property

        Friend Function WithTitle(value As String) As DRAVOLIOSelectionPanelOptions
            Title = If(value, String.Empty)
            Return Me
        End Function

        ''' <summary>
        ''' This also overwrites DescriptionText. Calling WithDescription before WithSubtitle loses
        ''' that description, so call it afterwards.
        ''' </summary>
        Friend Function WithSubtitle(value As String) As DRAVOLIOSelectionPanelOptions
            Subtitle = If(value, String.Empty)
            DescriptionText = If(value, String.Empty)
            Return Me
        End Function

        Friend Function WithDescription(value As String) As DRAVOLIOSelectionPanelOptions
            DescriptionText = If(value, String.Empty)
            Return Me
        End Function

        Friend Function WithSizePreset(value As DRAVOLIOSelectionPanelSizePreset) As DRAVOLIOSelectionPanelOptions
            SizePreset = value
            Return Me
        End Function

        Friend Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOSelectionPanelOptions
            ' The key is stored in the form the normalizer returns, not as passed.
            SurfaceMaterial = Rendering.DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
            Return Me
        End Function

        Friend Function WithLayout(value As DRAVOLIOSelectionPanelLayoutKind) As DRAVOLIOSelectionPanelOptions
            LayoutKind = value
            Return Me
        End Function

        Friend Function WithCloseButton(value As Boolean) As DRAVOLIOSelectionPanelOptions
            ShowCloseButton = value
            Return Me
        End Function

        Friend Function WithHeaderDrag(value As Boolean) As DRAVOLIOSelectionPanelOptions
            AllowHeaderDrag = value
            Return Me
        End Function

        Friend Function WithPrimaryAction(text As String) As DRAVOLIOSelectionPanelOptions
            PrimaryButtonText = If(text, String.Empty)
            Return Me
        End Function

        Friend Function WithCancelAction(text As String) As DRAVOLIOSelectionPanelOptions
            ' This turns the cancel action back on even after WithoutCancelAction. Whichever call
            ' comes last decides.
            ShowCancelAction = True
            CancelButtonText = If(text, String.Empty)
            Return Me
        End Function

        Friend Function WithoutCancelAction() As DRAVOLIOSelectionPanelOptions
            ShowCancelAction = False
            Return Me
        End Function

        ''' <summary>
        ''' The default text applies only when the argument is omitted. Passing Nothing stores an
        ''' empty label. SelectAll and Unselect work the same way.
        ''' </summary>
        Friend Function WithRecommendedAction(Optional text As String = "Recommended") As DRAVOLIOSelectionPanelOptions
            ShowRecommendedAction = True
            RecommendedActionText = If(text, String.Empty)
            Return Me
        End Function

        Friend Function WithSelectAllAction(Optional text As String = "Select All") As DRAVOLIOSelectionPanelOptions
            ShowSelectAllAction = True
            SelectAllActionText = If(text, String.Empty)
            Return Me
        End Function

        Friend Function WithUnselectAllAction(Optional text As String = "Unselect") As DRAVOLIOSelectionPanelOptions
            ' This sets ShowUnselectAction and UnselectActionText.
            ShowUnselectAction = True
            UnselectActionText = If(text, String.Empty)
            Return Me
        End Function


        ''' <summary>
        ''' {0} is the selected count and {1} the item count. With the default, 3 of 10 reads "3 of
        ''' 10 items selected".
        ''' </summary>
        Friend Function WithSelectionSummaryFormat(value As String) As DRAVOLIOSelectionPanelOptions
            SelectionSummaryFormat = If(value, String.Empty)
            Return Me
        End Function

        Friend Function WithUserState(value As Object) As DRAVOLIOSelectionPanelOptions
            UserState = value
            Return Me
        End Function

        Friend Function AddItem(item As DRAVOLIOSelectionPanelItem) As DRAVOLIOSelectionPanelOptions
            ' Nothing is skipped. The instance itself is stored, not a copy, so later changes to
            ' it are seen here. Duplicates are allowed.
            If item IsNot Nothing Then _items.Add(item)
            Return Me
        End Function

        Friend Function AddItem(key As String, text As String, Optional selected As Boolean = False, Optional recommended As Boolean = False) As DRAVOLIOSelectionPanelOptions
            ' This overload always adds. A null key or text becomes empty through the item
            ' constructor.
            _items.Add(New DRAVOLIOSelectionPanelItem(key, text, selected, recommended))
            Return Me
        End Function

        Friend Function ClearItems() As DRAVOLIOSelectionPanelOptions
            _items.Clear()
            Return Me
        End Function

        Friend Function WithItems(items As IEnumerable(Of DRAVOLIOSelectionPanelItem)) As DRAVOLIOSelectionPanelOptions
            ' The list is cleared before the null check, so WithItems(Nothing) leaves no items.
            _items.Clear()
            If items Is Nothing Then Return Me

            For Each item As DRAVOLIOSelectionPanelItem In items
                ' Null entries are skipped. The other items are stored by reference in source
                ' order.
                If item IsNot Nothing Then _items.Add(item)
            Next

            Return Me
        End Function

        Friend Function WithItems(Of T)(items As IEnumerable(Of T), keySelector As Func(Of T, String), textSelector As Func(Of T, String), Optional selectedSelector As Func(Of T, Boolean) = Nothing, Optional recommendedSelector As Func(Of T, Boolean) = Nothing, Optional enabledSelector As Func(Of T, Boolean) = Nothing, Optional visibleSelector As Func(Of T, Boolean) = Nothing) As DRAVOLIOSelectionPanelOptions
            ' The selectors are checked before clearing, so this exception leaves the current
            ' items untouched.
            If keySelector Is Nothing Then Throw New ArgumentNullException(NameOf(keySelector))
            If textSelector Is Nothing Then Throw New ArgumentNullException(NameOf(textSelector))

            ' Past this point, an exception thrown by a selector or by the enumeration leaves the
            ' list cleared and only partly refilled.
            _items.Clear()
            If items Is Nothing Then Return Me

            For Each item As T In items
                Dim selected As Boolean = False
                Dim recommended As Boolean = False
                Dim enabled As Boolean = True
                Dim visible As Boolean = True

                ' An omitted selector keeps the item defaults: not selected, not recommended,
                ' enabled and visible.
                If selectedSelector IsNot Nothing Then selected = selectedSelector(item)
                If recommendedSelector IsNot Nothing Then recommended = recommendedSelector(item)
                If enabledSelector IsNot Nothing Then enabled = enabledSelector(item)
                If visibleSelector IsNot Nothing Then visible = visibleSelector(item)

                ' The source element becomes the item's UserState, so a result can be mapped back
                ' to the caller's object.
                _items.Add(New DRAVOLIOSelectionPanelItem(keySelector(item), textSelector(item), selected, recommended, enabled, visible, item))
            Next

            Return Me
        End Function

        ''' <summary>
        ''' Returns a new list of shallow clones. Changing a clone does not touch the configured
        ''' items, but UserState objects are shared.
        ''' </summary>
        Friend Function CloneItems() As IReadOnlyList(Of DRAVOLIOSelectionPanelItem)
            Dim clone As New List(Of DRAVOLIOSelectionPanelItem)()
            For Each item As DRAVOLIOSelectionPanelItem In _items
                If item IsNot Nothing Then clone.Add(item.Clone())
            Next
            Return clone
        End Function
    End Class
End Namespace
