' Holds two integer enumerations for UI elements and a shared function that converts one into the
' other. ControlKind names a control or a control part, and SurfaceFamily names the surface family
' used for it; several members in each enum are aliases that share one number. MapKindToFamily
' takes a ControlKind and returns a SurfaceFamily through a single Select Case, so many kinds
' collapse onto a few families such as Card, Input or Generic. The two enums number their members
' independently, so a family has to come from that function rather than from a cast. No state is
' kept and no call order is needed.
Namespace ZenleNor.Values

    ''' <summary>
    ''' Serves only as a container for the enums and the shared function, so nothing here keeps
    ''' instance data.
    ''' </summary>
    Friend NotInheritable Class CommonEnums

        ''' <summary>
        ''' The private constructor, together with NotInheritable, means the class can be neither
        ''' created nor subclassed from outside, which leaves the enums and the shared function as
        ''' its only use.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The numbering has gaps at 40, 43, 44, 48, 55 to 57 and 61. A cast from one of those
        ''' numbers still gives a ControlKind value with no name, and MapKindToFamily sends it to
        ''' Generic.
        ''' </summary>
        Friend Enum ControlKind
            ButtonDravolio = 0
            ButtonTal = 1
            ''' <summary>
            ''' Button is an alias of ButtonDravolio, not a separate kind. Both names compare equal,
            ''' Select Case cannot tell them apart, and which name ToString prints for 0 is not
            ''' fixed.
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
            OperationProgressBox = 25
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
            ContextMenu = 45
            DropDownMenu = 46
            TileBox = 47
            ColorPickerPreview = 49
            ColorPickerSVBox = 50
            ColorPickerHueBar = 51
            ColorPickerSlot = 52
            ColorPickerSwatch = 53
            ColorPickerMarker = 54
            GroupBoxTitlePlate = 58
            PanelShell = 59
            DropDownListOverlay = 60
            Toolbar = 62
            ToolbarSpacer = 63
            ToolbarSeparator = 64
            PathDisplayBox = 65
            FileExplorerNavigationBar = 66
            Title = 67
            DataGrid = 68
            Chart = 69
            PropertyGrid = 70
            DatePicker = 71
            ValidationMessage = 72
            Badge = 73
            StatusBanner = 74
            EmptyState = 75
            LoadingSkeleton = 76
            Breadcrumb = 77
            Pagination = 78
            TimePicker = 79
            SplitButton = 80
            Expander = 81
            Accordion = 82
            Callout = 83
            DateRangePicker = 84
            SidePanel = 85
            Stepper = 86
            Wizard = 87
            NotificationPanel = 88
            CommandPalette = 89
            MenuBar = 90
            TagInput = 91
            DataForm = 92
            Avatar = 93
            AvatarGroup = 94
            Timeline = 95
            Slider = 96
            ImageViewer = 97
            FileDropZone = 98
            ''' <summary>
            ''' ControlKind.Generic is 99, while SurfaceFamily.Generic is 0. It is also the only
            ''' named kind that no Case lists, so it reaches Case Else and maps to Generic.
            ''' </summary>
            Generic = 99
            CalendarView = 100
            TransferList = 101
            Rating = 102
            MetricCard = 103
            FilterBuilder = 104
            KanbanBoard = 105
            AgendaView = 106
            TreeGrid = 107
            ContentCarousel = 108
            PivotTable = 109
            NavigationRail = 110
            DashboardGrid = 111
            MasterDetailView = 112
            ChartLegend = 113
            SplitView = 114
            FormValidationSummary = 115
            AppliedFiltersBar = 116
            AppLayout = 117
        End Enum

        ''' <summary>
        ''' These numbers do not line up with ControlKind. For example, ControlKind.Card is 5 but
        ''' SurfaceFamily.Card is 20, and 5 names no family, so CType(kind, SurfaceFamily) gives an
        ''' unnamed value instead of the right family.
        ''' </summary>
        Friend Enum SurfaceFamily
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
            Chip = 50
            ButtonDravolio = 60
            ButtonTal = 61
            ''' <summary>
            ''' Button is an alias of ButtonDravolio (60), so both names are the same family value.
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
            ColorPicker = 74
            ContextMenu = 77
            DropDownMenu = 78
            TileBox = 79
            ColorPickerPreview = 81
            ColorPickerSVBox = 82
            ColorPickerHueBar = 83
            ColorPickerSlot = 84
            ColorPickerSwatch = 85
            ColorPickerMarker = 86
            GroupBoxTitlePlate = 90
            PanelShell = 91
            DataGrid = 92
            Chart = 93
            PropertyGrid = 94
            ''' <summary>
            ''' Only ControlKind.ImageViewer maps to Media.
            ''' </summary>
            Media = 95
            ''' <summary>
            ''' Aliases under the names some callers use: None is Generic (no family), the two
            ''' boxes are Input and ComboBox, and the popup names are the families those popups use.
            ''' </summary>
            None = 0
            ''' <summary>
            ''' Because these aliases share values with Input (10) and ComboBox (11), a family
            ''' returned as Input compares equal to SurfaceFamily.TextBox. ToString may print either
            ''' name.
            ''' </summary>
            TextBox = 10
            NumericBox = 11
            ComboPopup = 41
            MenuItem = 42
            ContextMenuPopup = 77
            MenuPopup = 78
            ''' <summary>
            ''' A popup that borrows the tooltip look but is its own family, so it does not
            ''' qualify for the Tooltip shadow role.
            ''' </summary>
            TooltipPopup = 76
        End Enum

        ''' <summary>
        ''' This is a total mapping: every value, including integers outside the enum, yields a
        ''' family and nothing throws. For example, ControlKind.Button (0) gives
        ''' SurfaceFamily.ButtonDravolio (60), and CType(40, ControlKind) gives Generic. Only the first
        ''' Case containing a kind counts, so listing a kind twice leaves the later entry dead.
        ''' </summary>
        Friend Shared Function MapKindToFamily(kind As ControlKind) As SurfaceFamily
            ' Select Case compares the underlying integers, so an alias matches the same Case as
            ' the member it shares a number with. Where a kind sits among the Cases changes the
            ' result only if it is listed more than once.
            Select Case kind
                ' Besides the text-entry kinds, DataForm and Slider also get the Input family. For
                ' example, ControlKind.Slider (96) returns SurfaceFamily.Input (10).
                Case ControlKind.Input,
                     ControlKind.TextBox,
                     ControlKind.SearchBox,
                     ControlKind.PathTextBox,
                     ControlKind.MultilineTextBox,
                     ControlKind.PasswordBox,
                     ControlKind.NumericInput,
                     ControlKind.TagInput,
                     ControlKind.DataForm,
                     ControlKind.Slider
                    Return SurfaceFamily.Input
                ' ControlKind.List reaches the same ListSurface family (30) further down, and the
                ' row-like kinds here and at ListRow share Row (31).
                Case ControlKind.TreeView,
                     ControlKind.ListView
                    Return SurfaceFamily.ListSurface
                Case ControlKind.DataGrid,
                     ControlKind.TreeGrid,
                     ControlKind.PivotTable
                    Return SurfaceFamily.DataGrid
                Case ControlKind.Chart,
                     ControlKind.ChartLegend
                    Return SurfaceFamily.Chart
                Case ControlKind.ImageViewer
                    Return SurfaceFamily.Media
                ' Card is returned from three separate Cases: this group, Timeline, and the Card
                ' group below. A kind in any of them gets family 20.
                Case ControlKind.FileDropZone,
                     ControlKind.CalendarView,
                     ControlKind.TransferList,
                     ControlKind.Rating,
                     ControlKind.MetricCard,
                     ControlKind.FilterBuilder,
                     ControlKind.KanbanBoard,
                     ControlKind.AgendaView,
                     ControlKind.ContentCarousel,
                     ControlKind.NavigationRail,
                     ControlKind.DashboardGrid,
                     ControlKind.MasterDetailView,
                     ControlKind.SplitView,
                     ControlKind.FormValidationSummary,
                     ControlKind.AppliedFiltersBar,
                     ControlKind.AppLayout
                    Return SurfaceFamily.Card
                Case ControlKind.Timeline
                    Return SurfaceFamily.Card
                Case ControlKind.PropertyGrid
                    Return SurfaceFamily.PropertyGrid
                Case ControlKind.TreeRow,
                     ControlKind.ListViewRow,
                     ControlKind.ListViewHeader
                    Return SurfaceFamily.Row
                ' The date and time pickers share the ComboBox family (11), which is also the
                ' NumericBox alias value.
                Case ControlKind.ComboBox,
                     ControlKind.DatePicker,
                     ControlKind.TimePicker,
                     ControlKind.DateRangePicker
                    Return SurfaceFamily.ComboBox
                ' DropDownListOverlay also returns DropDown (41) further down, which is the same
                ' value as the ComboPopup alias.
                Case ControlKind.DropDown
                    Return SurfaceFamily.DropDown
                Case ControlKind.DropDownMenu
                    Return SurfaceFamily.DropDownMenu
                Case ControlKind.ContextMenu
                    Return SurfaceFamily.ContextMenu
                ' MenuBar shares the Menu family (42), the value also named MenuItem. ContextMenu
                ' (77) and DropDownMenu (78) keep separate families.
                Case ControlKind.Menu,
                     ControlKind.MenuBar
                    Return SurfaceFamily.Menu
                Case ControlKind.ListBox
                    Return SurfaceFamily.ListBox
                Case ControlKind.Fenster
                    Return SurfaceFamily.Fenster
                Case ControlKind.Card,
                     ControlKind.StatusBanner,
                     ControlKind.EmptyState,
                     ControlKind.LoadingSkeleton,
                     ControlKind.NotificationPanel,
                     ControlKind.CommandPalette
                    Return SurfaceFamily.Card
                Case ControlKind.TopBar
                    Return SurfaceFamily.TopBar
                Case ControlKind.SelectorItem
                    Return SurfaceFamily.SelectorItem
                ' Badge, Avatar and AvatarGroup are drawn with the same Chip family (50) as
                ' SelectorItemChip.
                Case ControlKind.SelectorItemChip,
                     ControlKind.Badge,
                     ControlKind.Avatar,
                     ControlKind.AvatarGroup
                    Return SurfaceFamily.Chip
                Case ControlKind.List
                    Return SurfaceFamily.ListSurface
                Case ControlKind.ListRow
                    Return SurfaceFamily.Row
                ' ButtonDravolio and Button share the value 0, so this case also catches Button and any
                ' ControlKind left at its default. An uninitialised kind therefore draws as a
                ' button rather than falling through to Generic.
                Case ControlKind.ButtonDravolio,
                     ControlKind.SplitButton
                    Return SurfaceFamily.ButtonDravolio
                ' ButtonTal is the only kind routed to family 61; GlyphButton and SplitButton use
                ' the ButtonDravolio look instead.
                Case ControlKind.ButtonTal
                    Return SurfaceFamily.ButtonTal
                Case ControlKind.CheckBox
                    Return SurfaceFamily.CheckBox
                Case ControlKind.RadioButton
                    Return SurfaceFamily.RadioButton
                Case ControlKind.ToggleSwitch
                    Return SurfaceFamily.ToggleSwitch
                Case ControlKind.SegmentedControl
                    Return SurfaceFamily.SegmentedControl
                ' The family name differs from the kind here: TabControl returns TabStrip (69),
                ' while TabItem keeps its own TabItem family (72).
                Case ControlKind.TabControl
                    Return SurfaceFamily.TabStrip
                Case ControlKind.TabItem
                    Return SurfaceFamily.TabItem
                Case ControlKind.ToastHost
                    Return SurfaceFamily.Toast
                Case ControlKind.ScrollBar
                    Return SurfaceFamily.ScrollBar
                Case ControlKind.Tile
                    Return SurfaceFamily.Tile
                Case ControlKind.TileBox
                    Return SurfaceFamily.TileBox
                ' OperationProgressBox and ProgressBar share family 66.
                Case ControlKind.OperationProgressBox,
                     ControlKind.ProgressBar
                    Return SurfaceFamily.ProgressBar
                Case ControlKind.Tooltip
                    Return SurfaceFamily.Tooltip
                ' Expander, Accordion, Stepper and Wizard all use the GroupBox family (73), while
                ' GroupBoxTitlePlate keeps a family of its own (90).
                Case ControlKind.GroupBox,
                     ControlKind.Expander,
                     ControlKind.Accordion,
                     ControlKind.Stepper,
                     ControlKind.Wizard
                    Return SurfaceFamily.GroupBox
                ' Callout gets the Tooltip family (71), not the separate TooltipPopup value (76).
                Case ControlKind.Callout
                    Return SurfaceFamily.Tooltip
                Case ControlKind.GroupBoxTitlePlate
                    Return SurfaceFamily.GroupBoxTitlePlate
                ' Each color picker part maps one-to-one onto the family with the same name, even
                ' though the numbers differ. For example, ColorPickerMarker goes from 54 to 86.
                Case ControlKind.ColorPicker
                    Return SurfaceFamily.ColorPicker
                Case ControlKind.ColorPickerPreview
                    Return SurfaceFamily.ColorPickerPreview
                Case ControlKind.ColorPickerSVBox
                    Return SurfaceFamily.ColorPickerSVBox
                Case ControlKind.ColorPickerHueBar
                    Return SurfaceFamily.ColorPickerHueBar
                Case ControlKind.ColorPickerSlot
                    Return SurfaceFamily.ColorPickerSlot
                Case ControlKind.ColorPickerSwatch
                    Return SurfaceFamily.ColorPickerSwatch
                Case ControlKind.ColorPickerMarker
                    Return SurfaceFamily.ColorPickerMarker
                ' SidePanel shares the PanelShell family (91).
                Case ControlKind.PanelShell,
                     ControlKind.SidePanel
                    Return SurfaceFamily.PanelShell
                Case ControlKind.GlyphButton
                    Return SurfaceFamily.ButtonDravolio
                ' These text and navigation kinds return Generic (0), which also equals
                ' SurfaceFamily.None.
                Case ControlKind.Label,
                     ControlKind.Title,
                     ControlKind.ValidationMessage,
                     ControlKind.Breadcrumb,
                     ControlKind.Pagination
                    Return SurfaceFamily.Generic
                Case ControlKind.DropDownListOverlay
                    Return SurfaceFamily.DropDown
                ' The file explorer and toolbar kinds also fall to Generic; they are listed
                ' explicitly even though Case Else would give the same result.
                Case ControlKind.FileExplorerSplitter,
                     ControlKind.Toolbar,
                     ControlKind.ToolbarSpacer,
                     ControlKind.ToolbarSeparator,
                     ControlKind.PathDisplayBox,
                     ControlKind.FileExplorerNavigationBar
                    Return SurfaceFamily.Generic
                ' Reached by ControlKind.Generic (99) and by any integer that names no kind, such
                ' as 40 or 200. The function therefore returns a family for every input instead of
                ' throwing.
                Case Else
                    Return SurfaceFamily.Generic
            End Select
        End Function

    End Class

End Namespace
