' Turns a ControlKind value into a SurfaceFamily value through the one shared function, with both
' enums nested in a class that holds no state. Many kinds map one to one, while several collapse
' into a shared family: text-entry kinds become Input, list containers become ListSurface, and row
' kinds become Row. Anything not named in the Select falls to Generic. The two enums number their
' members independently, so a member name does not carry the same number in both: Card is 5 as a
' ControlKind but 20 as a SurfaceFamily. Going from one enum to the other by a numeric cast would
' therefore give the wrong member, and only MapKindToFamily translates correctly.
Namespace JalriRex.Values
    Friend NotInheritable Class CommonEnums

        ''' <summary>
        ''' The private constructor stops any instance from being created, so callers only use the
        ''' shared function and the nested enums.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' This never throws and always returns a family. Each branch assigns the local exactly
        ''' once, and Case Else covers every value with no case of its own. That includes integers
        ''' cast to ControlKind that match no member.
        ''' </summary>
        Friend Shared Function MapKindToFamily(kind As ControlKind) As SurfaceFamily
            Dim family As SurfaceFamily
            ' Select Case compares numeric values. ControlKind.Button equals ButtonDravolio (0), so
            ' Button is caught by the ButtonDravolio case below and gets the ButtonDravolio family. A new
            ' member given an existing number is silently routed the same way.
            Select Case kind
                ' All seven text-entry kinds share one family. For example, PasswordBox (32) and
                ' NumericInput (33) both come out as Input (10).
                Case ControlKind.Input, ControlKind.TextBox, ControlKind.SearchBox, ControlKind.PathTextBox,
                     ControlKind.MultilineTextBox, ControlKind.PasswordBox, ControlKind.NumericInput
                    family = SurfaceFamily.Input
                ' TreeView and ListView land in ListSurface, the same family that List gets
                ' further down.
                Case ControlKind.TreeView, ControlKind.ListView
                    family = SurfaceFamily.ListSurface
                ' Tree rows and list-view rows, including the list-view header, share Row with
                ' ListRow.
                Case ControlKind.TreeRow, ControlKind.ListViewRow, ControlKind.ListViewHeader
                    family = SurfaceFamily.Row
                Case ControlKind.ComboBox
                    family = SurfaceFamily.ComboBox
                Case ControlKind.DropDown
                    family = SurfaceFamily.DropDown
                Case ControlKind.DropDownMenu
                    family = SurfaceFamily.DropDownMenu
                Case ControlKind.ContextMenu
                    family = SurfaceFamily.ContextMenu
                Case ControlKind.Menu
                    family = SurfaceFamily.Menu
                Case ControlKind.ListBox
                    family = SurfaceFamily.ListBox
                Case ControlKind.Fenster
                    family = SurfaceFamily.Fenster
                Case ControlKind.Card
                    family = SurfaceFamily.Card
                Case ControlKind.TopBar
                    family = SurfaceFamily.TopBar
                Case ControlKind.SelectorItem
                    family = SurfaceFamily.SelectorItem
                Case ControlKind.SelectorItemChip
                    family = SurfaceFamily.Chip
                ' List and ListRow have cases of their own, but they produce the same families as
                ' the tree and list-view cases above.
                Case ControlKind.List
                    family = SurfaceFamily.ListSurface
                Case ControlKind.ListRow
                    family = SurfaceFamily.Row
                Case ControlKind.ButtonDravolio
                    family = SurfaceFamily.ButtonDravolio
                Case ControlKind.ButtonTal
                    family = SurfaceFamily.ButtonTal
                Case ControlKind.CheckBox
                    family = SurfaceFamily.CheckBox
                Case ControlKind.RadioButton
                    family = SurfaceFamily.RadioButton
                Case ControlKind.ToggleSwitch
                    family = SurfaceFamily.ToggleSwitch
                Case ControlKind.SegmentedControl
                    family = SurfaceFamily.SegmentedControl
                Case ControlKind.TabControl
                    family = SurfaceFamily.TabStrip
                Case ControlKind.TabItem
                    family = SurfaceFamily.TabItem
                Case ControlKind.ToastHost
                    family = SurfaceFamily.Toast
                Case ControlKind.ScrollBar
                    family = SurfaceFamily.ScrollBar
                Case ControlKind.Tile
                    family = SurfaceFamily.Tile
                Case ControlKind.TileBox
                    family = SurfaceFamily.TileBox
                Case ControlKind.PreviewCard
                    family = SurfaceFamily.PreviewCard
                Case ControlKind.PreviewCardViewport
                    family = SurfaceFamily.PreviewCardViewport
                Case ControlKind.PreviewCardToolbar
                    family = SurfaceFamily.PreviewCardToolbar
                Case ControlKind.PreviewCardToolbarButton
                    family = SurfaceFamily.PreviewCardToolbarButton
                Case ControlKind.ProgressBar
                    family = SurfaceFamily.ProgressBar
                Case ControlKind.Tooltip
                    family = SurfaceFamily.Tooltip
                Case ControlKind.GroupBox
                    family = SurfaceFamily.GroupBox
                Case ControlKind.GroupBoxTitlePlate
                    family = SurfaceFamily.GroupBoxTitlePlate
                Case ControlKind.ColorPicker
                    family = SurfaceFamily.ColorPicker
                Case ControlKind.ColorPickerPreview
                    family = SurfaceFamily.ColorPickerPreview
                Case ControlKind.ColorPickerSVBox
                    family = SurfaceFamily.ColorPickerSVBox
                Case ControlKind.ColorPickerHueBar
                    family = SurfaceFamily.ColorPickerHueBar
                Case ControlKind.ColorPickerSlot
                    family = SurfaceFamily.ColorPickerSlot
                Case ControlKind.ColorPickerSwatch
                    family = SurfaceFamily.ColorPickerSwatch
                Case ControlKind.ColorPickerMarker
                    family = SurfaceFamily.ColorPickerMarker
                Case ControlKind.PanelShell
                    family = SurfaceFamily.PanelShell
                ' GlyphButton has no family of its own and is styled as ButtonDravolio.
                Case ControlKind.GlyphButton
                    family = SurfaceFamily.ButtonDravolio
                ' Label, and the toolbar, splitter and navigation kinds a few lines below, get
                ' Generic explicitly. That is the same result Case Else would give them.
                Case ControlKind.Label
                    family = SurfaceFamily.Generic
                ' The overlay kind shares the DropDown family with ControlKind.DropDown, so both
                ' map to 41.
                Case ControlKind.DropDownListOverlay
                    family = SurfaceFamily.DropDown
                Case ControlKind.FileExplorerSplitter, ControlKind.Toolbar, ControlKind.ToolbarSpacer,
                     ControlKind.ToolbarSeparator, ControlKind.PathDisplayBox, ControlKind.FileExplorerNavigationBar
                    family = SurfaceFamily.Generic
                ' Reached by ControlKind.Generic (99), which has no case of its own. It is also
                ' reached by numbers the enum leaves unused, such as 25, 40, 43, 44 and 61. Each
                ' of these becomes SurfaceFamily.Generic (0).
                Case Else
                    family = SurfaceFamily.Generic
            End Select
            Return family
        End Function

        ''' <summary>
        ''' The numbers are explicit and have gaps at 25, 40, 43, 44 and 61. A newly added member
        ''' needs a matching Case above, or MapKindToFamily will quietly send it to Generic.
        ''' </summary>
        Friend Enum ControlKind
            ButtonDravolio = 0
            ButtonTal = 1
            ''' <summary>
            ''' Alias of ButtonDravolio with the same value 0, not a separate kind.
            ''' </summary>
            Button = 0
            Input = 2
            SegmentedControl = 3
            Tile = 4
            Card = 5
            Fenster = 6
            List = 7
            ListRow = 8
            DropDown = 9
            SelectorItemChip = 10
            ComboBox = 11
            ScrollBar = 12
            TopBar = 13
            SelectorItem = 14
            Menu = 15
            TextBox = 16
            SearchBox = 17
            ListBox = 18
            CheckBox = 19
            GlyphButton = 20
            Label = 21
            PathTextBox = 22
            MultilineTextBox = 23
            FileExplorerSplitter = 24
            ProgressBar = 26
            RadioButton = 27
            ToggleSwitch = 28
            TabControl = 29
            TabItem = 30
            ToastHost = 31
            PasswordBox = 32
            NumericInput = 33
            Tooltip = 34
            TreeView = 35
            TreeRow = 36
            ListView = 37
            ListViewRow = 38
            ListViewHeader = 39
            GroupBox = 41
            ColorPicker = 42
            ''' <summary>
            ''' Generic sits between 42 and 45 in the source, but the order of declaration has no
            ''' effect because every member sets its number explicitly.
            ''' </summary>
            Generic = 99
            ContextMenu = 45
            DropDownMenu = 46
            TileBox = 47
            PreviewCard = 48
            ColorPickerPreview = 49
            ColorPickerSVBox = 50
            ColorPickerHueBar = 51
            ColorPickerSlot = 52
            ColorPickerSwatch = 53
            ColorPickerMarker = 54
            PreviewCardViewport = 55
            PreviewCardToolbar = 56
            PreviewCardToolbarButton = 57
            GroupBoxTitlePlate = 58
            PanelShell = 59
            DropDownListOverlay = 60
            Toolbar = 62
            ToolbarSpacer = 63
            ToolbarSeparator = 64
            PathDisplayBox = 65
            FileExplorerNavigationBar = 66
        End Enum

        ''' <summary>
        ''' Families are spaced in numeric bands, and no ControlKind shares a number with its
        ''' same-named family. This means the mapping function, not a cast, is the way to move
        ''' between the two enums.
        ''' </summary>
        Friend Enum SurfaceFamily
            ''' <summary>
            ''' Generic is 0, so an unassigned SurfaceFamily variable or field defaults to Generic.
            ''' A cast from zero gives the same result.
            ''' </summary>
            Generic = 0
            Input = 10
            ComboBox = 11
            Card = 20
            TopBar = 21
            SelectorItem = 22
            ListSurface = 30
            Row = 31
            Fenster = 40
            DropDown = 41
            Menu = 42
            ListBox = 43
            ''' <summary>
            ''' The family is named Chip, but the kind that maps to it is SelectorItemChip.
            ''' </summary>
            Chip = 50
            ButtonDravolio = 60
            ButtonTal = 61
            ''' <summary>
            ''' Alias of ButtonDravolio (60). Comparisons cannot tell Button and ButtonDravolio apart.
            ''' </summary>
            Button = 60
            SegmentedControl = 62
            ScrollBar = 63
            Tile = 64
            CheckBox = 65
            ProgressBar = 66
            RadioButton = 67
            ToggleSwitch = 68
            TabStrip = 69
            Toast = 70
            Tooltip = 71
            TabItem = 72
            GroupBox = 73
            ''' <summary>
            ''' ColorPicker is the last family before a gap, since no member uses 75 or 76. The
            ''' sub-part families of the color picker start at 81.
            ''' </summary>
            ColorPicker = 74
            ContextMenu = 77
            DropDownMenu = 78
            TileBox = 79
            PreviewCard = 80
            ColorPickerPreview = 81
            ColorPickerSVBox = 82
            ColorPickerHueBar = 83
            ColorPickerSlot = 84
            ColorPickerSwatch = 85
            ColorPickerMarker = 86
            PreviewCardViewport = 87
            PreviewCardToolbar = 88
            PreviewCardToolbarButton = 89
            GroupBoxTitlePlate = 90
            ''' <summary>
            ''' PanelShell (91) is the highest family number, while ControlKind runs up to 66 plus
            ''' Generic at 99.
            ''' </summary>
            PanelShell = 91
        End Enum

    End Class
End Namespace
