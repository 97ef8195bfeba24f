Option Strict On
Imports JalriRex.Scroll.Theming
Imports JalriRex.TopBar.Theming

Namespace JalriRex.Theming
    ''' <summary>
    ''' Gathers one theme object for each of the 22 control families. None of them may be Nothing,
    ''' so consumers can read any family without a null check.
    ''' </summary>
    Public NotInheritable Class FamiliesTheme
        Implements IThemeFamilies

        ''' <summary>
        ''' The fields are ReadOnly, so the object given for each family stays fixed for the life of
        ''' this instance. Changing one family's theme means building a new FamiliesTheme with the
        ''' other 21 references passed in again.
        ''' </summary>
        Private ReadOnly _selectorItem As ISelectorItemTheme
        Private ReadOnly _segmentedControl As ISegmentedControlTheme
        Private ReadOnly _list As IListTheme
        Private ReadOnly _input As IInputTheme
        Private ReadOnly _tile As ITileTheme
        Private ReadOnly _buttons As IButtonTheme
        Private ReadOnly _cards As ICardsTheme
        Private ReadOnly _menu As IMenuTheme
        Private ReadOnly _scroll As IScrollTheme
        Private ReadOnly _topBar As ITopBarTheme
        Private ReadOnly _progress As IProgressTheme
        Private ReadOnly _toast As IToastTheme
        Private ReadOnly _tooltip As ITooltipTheme
        Private ReadOnly _checkBox As ICheckBoxTheme
        Private ReadOnly _radioButton As IRadioButtonTheme
        Private ReadOnly _toggleSwitch As IToggleSwitchTheme
        Private ReadOnly _colorPicker As IColorPickerTheme
        Private ReadOnly _previewCard As IPreviewCardTheme
        Private ReadOnly _tabs As ITabTheme
        Private ReadOnly _panelShell As IPanelShellTheme
        Private ReadOnly _frameSurface As IFrameSurfaceTheme
        ''' <summary>
        ''' The fields, the constructor parameters and the properties all use the same family order.
        ''' Keeping the three lists in step makes it easy to see, when a family is added or removed,
        ''' that no slot was skipped.
        ''' </summary>
        Private ReadOnly _groupBox As IGroupBoxTheme

        ''' <summary>
        ''' Each parameter has its own interface type. A misplaced argument fails to compile under
        ''' Option Strict, unless its declared type also implements the interface of the slot it
        ''' lands in. A new family needs a parameter, a null check, a field and a property here,
        ''' plus its member on IThemeFamilies.
        ''' </summary>
        Public Sub New(selectorItem As ISelectorItemTheme,
                       segmentedControl As ISegmentedControlTheme,
                       list As IListTheme,
                       input As IInputTheme,
                       tile As ITileTheme,
                       buttons As IButtonTheme,
                       cards As ICardsTheme,
                       menu As IMenuTheme,
                       scroll As IScrollTheme,
                       topBar As ITopBarTheme,
                       progress As IProgressTheme,
                       toast As IToastTheme,
                       tooltip As ITooltipTheme,
                       checkBox As ICheckBoxTheme,
                       radioButton As IRadioButtonTheme,
                       toggleSwitch As IToggleSwitchTheme,
                       colorPicker As IColorPickerTheme,
                       previewCard As IPreviewCardTheme,
                       tabs As ITabTheme,
                       panelShell As IPanelShellTheme,
                       frameSurface As IFrameSurfaceTheme,
                       groupBox As IGroupBoxTheme)
            ' Every argument is checked before any field is assigned. The exception names the
            ' first Nothing in parameter order.
            If selectorItem Is Nothing Then Throw New ArgumentNullException(NameOf(selectorItem))
            ' Only the reported name depends on the order of these checks. For example, if both
            ' list and tile are Nothing, the list check runs first, so the exception's ParamName
            ' is "list" and tile is never examined.
            If segmentedControl Is Nothing Then Throw New ArgumentNullException(NameOf(segmentedControl))
            If list Is Nothing Then Throw New ArgumentNullException(NameOf(list))
            If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))
            If tile Is Nothing Then Throw New ArgumentNullException(NameOf(tile))
            ' NameOf reports the parameter name, so a missing button theme is reported as
            ' "buttons", plural, even though its interface is IButtonTheme.
            If buttons Is Nothing Then Throw New ArgumentNullException(NameOf(buttons))
            If cards Is Nothing Then Throw New ArgumentNullException(NameOf(cards))
            If menu Is Nothing Then Throw New ArgumentNullException(NameOf(menu))
            If scroll Is Nothing Then Throw New ArgumentNullException(NameOf(scroll))
            If topBar Is Nothing Then Throw New ArgumentNullException(NameOf(topBar))
            If progress Is Nothing Then Throw New ArgumentNullException(NameOf(progress))
            If toast Is Nothing Then Throw New ArgumentNullException(NameOf(toast))
            If tooltip Is Nothing Then Throw New ArgumentNullException(NameOf(tooltip))
            If checkBox Is Nothing Then Throw New ArgumentNullException(NameOf(checkBox))
            If radioButton Is Nothing Then Throw New ArgumentNullException(NameOf(radioButton))
            If toggleSwitch Is Nothing Then Throw New ArgumentNullException(NameOf(toggleSwitch))
            If colorPicker Is Nothing Then Throw New ArgumentNullException(NameOf(colorPicker))
            If previewCard Is Nothing Then Throw New ArgumentNullException(NameOf(previewCard))
            ' A missing tab theme is reported as "tabs", the parameter name, not "tab" from
            ' ITabTheme.
            If tabs Is Nothing Then Throw New ArgumentNullException(NameOf(tabs))
            If panelShell Is Nothing Then Throw New ArgumentNullException(NameOf(panelShell))
            If frameSurface Is Nothing Then Throw New ArgumentNullException(NameOf(frameSurface))
            ' Past this line every argument is known to be non-Nothing. The assignments below
            ' depend on that and do no checks of their own.
            If groupBox Is Nothing Then Throw New ArgumentNullException(NameOf(groupBox))

            ' Only references are stored, so the same family theme object can be shared by several
            ' FamiliesTheme instances or other owners.
            _selectorItem = selectorItem
            ' No assignment reads another field, so their order has no effect on the result. They
            ' follow parameter order only to match the checks above.
            _segmentedControl = segmentedControl
            _list = list
            _input = input
            _tile = tile
            _buttons = buttons
            _cards = cards
            _menu = menu
            _scroll = scroll
            _topBar = topBar
            _progress = progress
            _toast = toast
            _tooltip = tooltip
            _checkBox = checkBox
            _radioButton = radioButton
            _toggleSwitch = toggleSwitch
            _colorPicker = colorPicker
            _previewCard = previewCard
            _tabs = tabs
            _panelShell = panelShell
            _frameSurface = frameSurface
            ' After this last assignment, the non-Nothing rule holds for good. ReadOnly fields can
            ' be written only inside the constructor, so no later code in the class can clear or
            ' swap a family.
            _groupBox = groupBox
        End Sub

        ''' <summary>
        ''' The fields are read-only and were checked in the constructor, so this property and every
        ''' other family property here never returns Nothing.
        ''' </summary>
        Public ReadOnly Property SelectorItem As ISelectorItemTheme Implements IThemeFamilies.SelectorItem
            Get
                ' The getter returns the stored reference directly. Repeated reads therefore give
                ' the same object, and every holder of that object sees the same instance.
                Return _selectorItem
            End Get
        End Property

        Public ReadOnly Property SegmentedControl As ISegmentedControlTheme Implements IThemeFamilies.SegmentedControl
            Get
                Return _segmentedControl
            End Get
        End Property

        Public ReadOnly Property List As IListTheme Implements IThemeFamilies.List
            Get
                Return _list
            End Get
        End Property

        Public ReadOnly Property Input As IInputTheme Implements IThemeFamilies.Input
            Get
                Return _input
            End Get
        End Property

        Public ReadOnly Property Tile As ITileTheme Implements IThemeFamilies.Tile
            Get
                Return _tile
            End Get
        End Property

        ''' <summary>
        ''' The property is named Buttons while its type is IButtonTheme. The Implements clause, not
        ''' the name, binds it to IThemeFamilies.Buttons, so renaming needs a matching change on the
        ''' interface side or in that clause.
        ''' </summary>
        Public ReadOnly Property Buttons As IButtonTheme Implements IThemeFamilies.Buttons
            Get
                Return _buttons
            End Get
        End Property

        Public ReadOnly Property Cards As ICardsTheme Implements IThemeFamilies.Cards
            Get
                Return _cards
            End Get
        End Property

        Public ReadOnly Property Menu As IMenuTheme Implements IThemeFamilies.Menu
            Get
                Return _menu
            End Get
        End Property

        ''' <summary>
        ''' Scroll returns the IScrollTheme checked in the constructor. Readers reaching it through
        ''' IThemeFamilies get the same reference as through this class.
        ''' </summary>
        Public ReadOnly Property Scroll As IScrollTheme Implements IThemeFamilies.Scroll
            Get
                Return _scroll
            End Get
        End Property

        Public ReadOnly Property TopBar As ITopBarTheme Implements IThemeFamilies.TopBar
            Get
                Return _topBar
            End Get
        End Property

        Public ReadOnly Property Progress As IProgressTheme Implements IThemeFamilies.Progress
            Get
                Return _progress
            End Get
        End Property

        ''' <summary>
        ''' Toast, like every family here, is exposed read-only. Callers can use the theme object's
        ''' own members, but they cannot replace which toast theme this instance holds.
        ''' </summary>
        Public ReadOnly Property Toast As IToastTheme Implements IThemeFamilies.Toast
            Get
                Return _toast
            End Get
        End Property

        Public ReadOnly Property Tooltip As ITooltipTheme Implements IThemeFamilies.Tooltip
            Get
                Return _tooltip
            End Get
        End Property

        Public ReadOnly Property CheckBox As ICheckBoxTheme Implements IThemeFamilies.CheckBox
            Get
                Return _checkBox
            End Get
        End Property

        Public ReadOnly Property RadioButton As IRadioButtonTheme Implements IThemeFamilies.RadioButton
            Get
                Return _radioButton
            End Get
        End Property

        Public ReadOnly Property ToggleSwitch As IToggleSwitchTheme Implements IThemeFamilies.ToggleSwitch
            Get
                Return _toggleSwitch
            End Get
        End Property

        Public ReadOnly Property ColorPicker As IColorPickerTheme Implements IThemeFamilies.ColorPicker
            Get
                Return _colorPicker
            End Get
        End Property

        Public ReadOnly Property PreviewCard As IPreviewCardTheme Implements IThemeFamilies.PreviewCard
            Get
                Return _previewCard
            End Get
        End Property

        ''' <summary>
        ''' Tabs maps to IThemeFamilies.Tabs through its Implements clause. Renaming only this
        ''' property leaves the interface mapping in place, because the clause names the interface
        ''' member explicitly.
        ''' </summary>
        Public ReadOnly Property Tabs As ITabTheme Implements IThemeFamilies.Tabs
            Get
                Return _tabs
            End Get
        End Property

        Public ReadOnly Property PanelShell As IPanelShellTheme Implements IThemeFamilies.PanelShell
            Get
                Return _panelShell
            End Get
        End Property

        ''' <summary>
        ''' FrameSurface and PanelShell are separate slots with separate interfaces. Passing the
        ''' same object to both works only if that object implements both interfaces, as the
        ''' constructor summary notes.
        ''' </summary>
        Public ReadOnly Property FrameSurface As IFrameSurfaceTheme Implements IThemeFamilies.FrameSurface
            Get
                Return _frameSurface
            End Get
        End Property

        Public ReadOnly Property GroupBox As IGroupBoxTheme Implements IThemeFamilies.GroupBox
            Get
                ' GroupBox is the last of the family properties. A new family's property belongs
                ' after it with its own Implements clause. If any IThemeFamilies member is left
                ' without one, the class fails to compile, which catches a half-added family.
                Return _groupBox
            End Get
        End Property
    End Class
End Namespace
