Namespace ZenleNor.Theming
''' <summary>
''' Immutable holder for the per-control theme families. Every family is required, so each property
''' returns a non-null reference for the whole life of the object, with no fallback and no partial
''' set.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class FamiliesTheme
    Implements IJalriRexFamilies

    ''' <summary>
    ''' Fields, parameters, null checks, assignments and properties all follow the same order, from
    ''' selector item to group box. Keeping the five lists aligned makes a missing or swapped entry
    ''' easy to spot when comparing them side by side.
    ''' </summary>
    Private ReadOnly _selectorItem As IMASSelectorItemTheme
    Private ReadOnly _segmentedControl As IMASSegmentedControlTheme
    Private ReadOnly _list As IMASListTheme
    Private ReadOnly _input As IMASInputTheme
    Private ReadOnly _tile As IMASTileTheme
    Private ReadOnly _buttons As IMASButtonTheme
    Private ReadOnly _cards As IMASCardsTheme
    Private ReadOnly _media As IMASMediaTheme
    ''' <summary>
    ''' The interface types are stored as given. The class never calls a member on any family, so it
    ''' does not depend on what a family contains or how it behaves.
    ''' </summary>
    Private ReadOnly _menu As IMASMenuTheme
    ''' <summary>
    ''' The scroll and top bar families are declared in their own namespaces. Their type names are
    ''' fully qualified here and in the constructor and property signatures.
    ''' </summary>
    Private ReadOnly _scroll As ZenleNor.Scroll.Theming.IMASScrollTheme
    ''' <summary>
    ''' ReadOnly fixes only which object each field refers to. Nothing in this class stops a family
    ''' object from changing its own state after it is handed over.
    ''' </summary>
    Private ReadOnly _topBar As ZenleNor.TopBar.Theming.IMASTopBarTheme
    Private ReadOnly _progress As IMASProgressTheme
    Private ReadOnly _toast As IMASToastTheme
    Private ReadOnly _tooltip As IMASTooltipTheme
    Private ReadOnly _checkBox As IMASCheckBoxTheme
    Private ReadOnly _radioButton As IMASRadioButtonTheme
    Private ReadOnly _toggleSwitch As IMASToggleSwitchTheme
    Private ReadOnly _colorPicker As IMASColorPickerTheme
    Private ReadOnly _tabs As IMASTabTheme
    Private ReadOnly _panelShell As IMASPanelShellTheme
    Private ReadOnly _frameSurface As IMASFrameSurfaceTheme
    Private ReadOnly _surfaceChrome As IMASSurfaceChromeTheme
    ''' <summary>
    ''' With this field there are 23 families, the same count as the constructor parameters and the
    ''' properties.
    ''' </summary>
    Private ReadOnly _groupBox As IMASGroupBoxTheme

    ''' <summary>
    ''' All 23 arguments are checked before any field is assigned. The exception's parameter name
    ''' matches the argument name, so a caller can tell which family was missing. Adding a family
    ''' means adding the parameter, the check, the field and the property together. Otherwise the
    ''' new property returns Nothing.
    ''' </summary>
    Friend Sub New(selectorItem As IMASSelectorItemTheme, segmentedControl As IMASSegmentedControlTheme, list As IMASListTheme, input As IMASInputTheme, tile As IMASTileTheme, buttons As IMASButtonTheme, cards As IMASCardsTheme, media As IMASMediaTheme, menu As IMASMenuTheme, scroll As ZenleNor.Scroll.Theming.IMASScrollTheme, topBar As ZenleNor.TopBar.Theming.IMASTopBarTheme, progress As IMASProgressTheme, toast As IMASToastTheme, tooltip As IMASTooltipTheme, checkBox As IMASCheckBoxTheme, radioButton As IMASRadioButtonTheme, toggleSwitch As IMASToggleSwitchTheme, colorPicker As IMASColorPickerTheme, tabs As IMASTabTheme, panelShell As IMASPanelShellTheme, frameSurface As IMASFrameSurfaceTheme, surfaceChrome As IMASSurfaceChromeTheme, groupBox As IMASGroupBoxTheme)
        ' The checks run in parameter order. When several families are missing, only the earliest
        ' one in this list appears in the error.
        If selectorItem Is Nothing Then Throw New ArgumentNullException("selectorItem")
        ' Each exception name is a string literal rather than NameOf. Renaming a parameter
        ' therefore means editing its literal by hand, or the reported name will no longer match.
        If segmentedControl Is Nothing Then Throw New ArgumentNullException("segmentedControl")
        If list Is Nothing Then Throw New ArgumentNullException("list")
        If input Is Nothing Then Throw New ArgumentNullException("input")
        If tile Is Nothing Then Throw New ArgumentNullException("tile")
        If buttons Is Nothing Then Throw New ArgumentNullException("buttons")
        If cards Is Nothing Then Throw New ArgumentNullException("cards")
        If media Is Nothing Then Throw New ArgumentNullException("media")
        If menu Is Nothing Then Throw New ArgumentNullException("menu")
        ' The scroll and top bar families from the other namespaces get the same null check as the
        ' rest, with no special handling.
        If scroll Is Nothing Then Throw New ArgumentNullException("scroll")
        If topBar Is Nothing Then Throw New ArgumentNullException("topBar")
        If progress Is Nothing Then Throw New ArgumentNullException("progress")
        If toast Is Nothing Then Throw New ArgumentNullException("toast")
        If tooltip Is Nothing Then Throw New ArgumentNullException("tooltip")
        If checkBox Is Nothing Then Throw New ArgumentNullException("checkBox")
        If radioButton Is Nothing Then Throw New ArgumentNullException("radioButton")
        If toggleSwitch Is Nothing Then Throw New ArgumentNullException("toggleSwitch")
        If colorPicker Is Nothing Then Throw New ArgumentNullException("colorPicker")
        If tabs Is Nothing Then Throw New ArgumentNullException("tabs")
        If panelShell Is Nothing Then Throw New ArgumentNullException("panelShell")
        If frameSurface Is Nothing Then Throw New ArgumentNullException("frameSurface")
        If surfaceChrome Is Nothing Then Throw New ArgumentNullException("surfaceChrome")
        ' If any check throws, the constructor never completes, so no caller can obtain an
        ' instance with a field left as Nothing. Reaching the assignments means all 23 references
        ' are non-null.
        If groupBox Is Nothing Then Throw New ArgumentNullException("groupBox")

        ' The fields are ReadOnly and set only here, so the family references cannot be replaced
        ' after construction.
        _selectorItem = selectorItem
        ' Each assignment copies a reference and checks nothing further. If a caller passes the
        ' same object for two parameters, both properties later return that one instance. Nothing
        ' here rejects such duplicates.
        _segmentedControl = segmentedControl
        _list = list
        _input = input
        _tile = tile
        _buttons = buttons
        _cards = cards
        _media = media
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
        _tabs = tabs
        _panelShell = panelShell
        _frameSurface = frameSurface
        _surfaceChrome = surfaceChrome
        ' After this last assignment every field holds its final value. No other member writes to
        ' any field.
        _groupBox = groupBox
    End Sub

    ''' <summary>
    ''' The getters do no work and never return Nothing, because the constructor rejects null for
    ''' every backing field.
    ''' </summary>
    Public ReadOnly Property SelectorItem As IMASSelectorItemTheme Implements IJalriRexFamilies.SelectorItem
        Get
            ' Every call returns the identical reference stored by the constructor. Callers can
            ' read the property repeatedly without caching it and will always get the same family
            ' object.
            Return _selectorItem
        End Get
    End Property

    ''' <summary>
    ''' Each property is bound by its Implements clause to the interface member of the same name.
    ''' Renaming a property here does not change what callers see through IJalriRexFamilies.
    ''' </summary>
    Public ReadOnly Property SegmentedControl As IMASSegmentedControlTheme Implements IJalriRexFamilies.SegmentedControl
        Get
            Return _segmentedControl
        End Get
    End Property

    Public ReadOnly Property List As IMASListTheme Implements IJalriRexFamilies.List
        Get
            Return _list
        End Get
    End Property

    Public ReadOnly Property Input As IMASInputTheme Implements IJalriRexFamilies.Input
        Get
            Return _input
        End Get
    End Property

    Public ReadOnly Property Tile As IMASTileTheme Implements IJalriRexFamilies.Tile
        Get
            Return _tile
        End Get
    End Property

    ''' <summary>
    ''' The property and the interface member are named Buttons, while the interface type is
    ''' IMASButtonTheme. The names are used as they stand in both places.
    ''' </summary>
    Public ReadOnly Property Buttons As IMASButtonTheme Implements IJalriRexFamilies.Buttons
        Get
            Return _buttons
        End Get
    End Property

    Public ReadOnly Property Cards As IMASCardsTheme Implements IJalriRexFamilies.Cards
        Get
            Return _cards
        End Get
    End Property

    Public ReadOnly Property Media As IMASMediaTheme Implements IJalriRexFamilies.Media
        Get
            Return _media
        End Get
    End Property

    Public ReadOnly Property Menu As IMASMenuTheme Implements IJalriRexFamilies.Menu
        Get
            Return _menu
        End Get
    End Property

    ''' <summary>
    ''' Inside this class the bare name Scroll resolves to this property. The interface type is
    ''' therefore reached through the full ZenleNor path rather than a shorter name.
    ''' </summary>
    Public ReadOnly Property Scroll As ZenleNor.Scroll.Theming.IMASScrollTheme Implements IJalriRexFamilies.Scroll
        Get
            Return _scroll
        End Get
    End Property

    ''' <summary>
    ''' TopBar has the same clash as Scroll: inside the class the simple name means this property,
    ''' so the type name starts at ZenleNor.
    ''' </summary>
    Public ReadOnly Property TopBar As ZenleNor.TopBar.Theming.IMASTopBarTheme Implements IJalriRexFamilies.TopBar
        Get
            Return _topBar
        End Get
    End Property

    Public ReadOnly Property Progress As IMASProgressTheme Implements IJalriRexFamilies.Progress
        Get
            Return _progress
        End Get
    End Property

    Public ReadOnly Property Toast As IMASToastTheme Implements IJalriRexFamilies.Toast
        Get
            Return _toast
        End Get
    End Property

    Public ReadOnly Property Tooltip As IMASTooltipTheme Implements IJalriRexFamilies.Tooltip
        Get
            Return _tooltip
        End Get
    End Property

    ''' <summary>
    ''' Like every other getter here, CheckBox only returns its field and has no side effects.
    ''' Reading it in any order relative to the other properties gives the same result.
    ''' </summary>
    Public ReadOnly Property CheckBox As IMASCheckBoxTheme Implements IJalriRexFamilies.CheckBox
        Get
            Return _checkBox
        End Get
    End Property

    Public ReadOnly Property RadioButton As IMASRadioButtonTheme Implements IJalriRexFamilies.RadioButton
        Get
            Return _radioButton
        End Get
    End Property

    Public ReadOnly Property ToggleSwitch As IMASToggleSwitchTheme Implements IJalriRexFamilies.ToggleSwitch
        Get
            Return _toggleSwitch
        End Get
    End Property

    Public ReadOnly Property ColorPicker As IMASColorPickerTheme Implements IJalriRexFamilies.ColorPicker
        Get
            Return _colorPicker
        End Get
    End Property

    ''' <summary>
    ''' The property and interface member are named Tabs, while the type is IMASTabTheme. The names
    ''' are kept exactly as declared.
    ''' </summary>
    Public ReadOnly Property Tabs As IMASTabTheme Implements IJalriRexFamilies.Tabs
        Get
            Return _tabs
        End Get
    End Property

    Public ReadOnly Property PanelShell As IMASPanelShellTheme Implements IJalriRexFamilies.PanelShell
        Get
            Return _panelShell
        End Get
    End Property

    Public ReadOnly Property FrameSurface As IMASFrameSurfaceTheme Implements IJalriRexFamilies.FrameSurface
        Get
            Return _frameSurface
        End Get
    End Property

    ''' <summary>
    ''' SurfaceChrome, FrameSurface and PanelShell are separate families with separate fields. Each
    ''' returns only the object passed for its own parameter, never another one.
    ''' </summary>
    Public ReadOnly Property SurfaceChrome As IMASSurfaceChromeTheme Implements IJalriRexFamilies.SurfaceChrome
        Get
            Return _surfaceChrome
        End Get
    End Property

    Public ReadOnly Property GroupBox As IMASGroupBoxTheme Implements IJalriRexFamilies.GroupBox
        Get
            ' GroupBox is the last of the 23 members. No getter writes any state, so concurrent
            ' reads do not interfere with one another and need no locking.
            Return _groupBox
        End Get
    End Property
End Class
End Namespace
