' Provides a host-bound facade and static helpers for building Skia-rendered screens.
' DRAVOLIOControls and DRAVOLIODiagnostics each wrap one root host, which they receive through a
' Friend constructor. Most of their members pass straight through to that host's controls layer,
' overlay, theme host or surface queries, so they keep no state beyond the host reference.
' DRAVOLIOLayout turns position-and-size arguments into SKRects and writes them into
' BoundsLogical. MASUI constructs controls with preset intents, values and null-to-empty text. The
' usual path is to create controls with MASUI, position them with DRAVOLIOLayout, then hand them
' to DRAVOLIOControls.Add.
Imports SkiaSharp
Imports JalriRex.Components
Imports JalriRex.Components.DropDownMenu
Imports JalriRex.Controls
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports JalriRex.WinForms

Namespace JalriRex.DeveloperExperience

''' <summary>
''' Keeps no list of its own: Count, order and contents all come from the root host's controls
''' layer, so changes made directly on that layer are seen here too.
''' </summary>
Public NotInheritable Class DRAVOLIOControls
    Private ReadOnly _rootHost As Host.DRAVOLIOSkiaRootHost

    ''' <summary>
    ''' The null check here lets every other member use _rootHost without checking it again.
    ''' </summary>
    Friend Sub New(ByVal rootHost As Host.DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException("rootHost")
        Me._rootHost = rootHost
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Me._rootHost.ControlsLayer.Count
        End Get
    End Property

    ''' <summary>
    ''' Unlike Remove and BringToFront, a null control is an error here rather than a silent no-op.
    ''' </summary>
    Public Sub Add(ByVal control As ControlsBase)
        If control Is Nothing Then Throw New ArgumentNullException("control")
        Me._rootHost.ControlsLayer.Add(control)
    End Sub

    ''' <summary>
    ''' A null control returns quietly, so callers can pass an optional reference without testing it
    ''' first.
    ''' </summary>
    Public Sub Remove(ByVal control As ControlsBase)
        If control Is Nothing Then Return
        Me._rootHost.ControlsLayer.Remove(control)
    End Sub

    Public Sub Clear()
        Me._rootHost.ControlsLayer.Clear()
    End Sub

    Public Sub BringToFront(ByVal control As ControlsBase)
        If control Is Nothing Then Return
        Me._rootHost.ControlsLayer.BringToFront(control)
    End Sub

    ''' <summary>
    ''' The result is whatever array the layer's GetSnapshot produces; this wrapper adds nothing to
    ''' it.
    ''' </summary>
    Public Function Snapshot() As ControlsBase()
        Return Me._rootHost.ControlsLayer.GetSnapshot()
    End Function

    ''' <summary>
    ''' The configure delegate is required but not run here; it is stored as MenuBuilder for the
    ''' button to use later. A null text becomes "Menu", and commandHandler may remain Nothing. The
    ''' button is returned unattached, so the caller must still Add it.
    ''' </summary>
    Public Function MenuButton(ByVal text As String, ByVal configure As Action(Of DropDownMenuBuilder), Optional ByVal commandHandler As Action(Of String) = Nothing) As DRAVOLIOMenuButton
        If configure Is Nothing Then Throw New ArgumentNullException("configure")
        Return New DRAVOLIOMenuButton() With {
            .Text = If(text, "Menu"),
            .RootHost = Me._rootHost,
            .MenuBuilder = configure,
            .CommandHandler = commandHandler
        }
    End Function
End Class

''' <summary>
''' Every property reads the host again at each access and nothing is cached, so two reads of the
''' same property can differ.
''' </summary>
Public NotInheritable Class DRAVOLIODiagnostics
    Private ReadOnly _rootHost As Host.DRAVOLIOSkiaRootHost

    Friend Sub New(ByVal rootHost As Host.DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException("rootHost")
        Me._rootHost = rootHost
    End Sub

    Public ReadOnly Property Dpi As Single
        Get
            Return Me._rootHost.GetDpi()
        End Get
    End Property

    Public ReadOnly Property SurfaceSizePx As SKSizeI
        Get
            Return Me._rootHost.SurfaceSizePx
        End Get
    End Property

    Public ReadOnly Property SurfaceViewportPx As SKRect
        Get
            ' The argument is fixed at 0.0F, so this property always reports the viewport for that
            ' one input.
            Return Me._rootHost.GetSurfaceViewportPx(0.0F)
        End Get
    End Property

    Public ReadOnly Property ControlCount As Integer
        Get
            Return Me._rootHost.ControlsLayer.Count
        End Get
    End Property

    Public ReadOnly Property ThemeStamp As Integer
        Get
            Return Me._rootHost.ThemeHost.ThemeStamp
        End Get
    End Property

    Public ReadOnly Property HasAnyOverlayVisual As Boolean
        Get
            Return Me._rootHost.Overlay.HasAnyOverlayVisual
        End Get
    End Property

    Public ReadOnly Property HasInteractiveOverlay As Boolean
        Get
            Return Me._rootHost.Overlay.HasInteractiveOverlay
        End Get
    End Property

    Public ReadOnly Property HasBlockingOverlay As Boolean
        Get
            Return Me._rootHost.Overlay.HasBlockingOverlay
        End Get
    End Property

    Public ReadOnly Property HasTopBar As Boolean
        Get
            Return Me._rootHost.AttachedTopBar IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds one line per property and joins them with Environment.NewLine, with no trailing
    ''' newline. DPI uses the "0.##" format, so 96 prints as "96" and 120.333 as "120.33". Booleans
    ''' print as True or False. SurfaceSizePx is read once for Width and once for Height.
    ''' </summary>
    Public Function SnapshotText() As String
        Dim lines As String() = New String() {
            "JalriRex Diagnostics",
            "DPI: " & Me.Dpi.ToString("0.##"),
            "SurfaceSizePx: " & Me.SurfaceSizePx.Width & " x " & Me.SurfaceSizePx.Height,
            "ControlCount: " & Me.ControlCount,
            "ThemeStamp: " & Me.ThemeStamp,
            "HasAnyOverlayVisual: " & Me.HasAnyOverlayVisual,
            "HasInteractiveOverlay: " & Me.HasInteractiveOverlay,
            "HasBlockingOverlay: " & Me.HasBlockingOverlay,
            "HasTopBar: " & Me.HasTopBar
        }
        Return String.Join(Environment.NewLine, lines)
    End Function
End Class

''' <summary>
''' The class has only Shared members, and its private constructor blocks instances. Every rectangle
''' it builds is an SKRect with left, top, right and bottom edges.
''' </summary>
Public NotInheritable Class DRAVOLIOLayout
    Private Sub New()
    End Sub

    Public Shared Function Rect(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As SKRect
        ' Size is converted to far edges: Rect(10, 20, 100, 30) gives Left 10, Top 20, Right 110,
        ' Bottom 50. A negative width or height gives a right or bottom edge before the left or
        ' top, and nothing here reorders the edges.
        Return New SKRect(x, y, x + width, y + height)
    End Function

    Public Shared Function Inset(ByVal rect As SKRect, ByVal padding As Single) As SKRect
        Return Inset(rect, padding, padding, padding, padding)
    End Function

    ''' <summary>
    ''' The left and top values are added and the right and bottom values subtracted. For example,
    ''' Inset((0,0,100,50), 10) gives (10,10,90,40). A padding larger than half the size makes the
    ''' edges cross, and no clamping is applied.
    ''' </summary>
    Public Shared Function Inset(ByVal rect As SKRect, ByVal left As Single, ByVal top As Single, ByVal right As Single, ByVal bottom As Single) As SKRect
        Return New SKRect(rect.Left + left, rect.Top + top, rect.Right - right, rect.Bottom - bottom)
    End Function

    ''' <summary>
    ''' Returns the same control, typed as T, so a factory call can be placed and assigned in one
    ''' expression without a cast.
    ''' </summary>
    Public Shared Function Place(Of T As ControlsBase)(ByVal control As T, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As T
        If control Is Nothing Then Throw New ArgumentNullException("control")
        control.BoundsLogical = Rect(x, y, width, height)
        Return control
    End Function

    Public Shared Function Place(Of T As ControlsBase)(ByVal control As T, ByVal bounds As SKRect) As T
        If control Is Nothing Then Throw New ArgumentNullException("control")
        control.BoundsLogical = bounds
        Return control
    End Function

    ''' <summary>
    ''' Every non-null control gets the same width and height, and each top advances by height plus
    ''' gap. With y=0, height=30 and gap=8, the tops are 0, 38 and 76. A null entry is skipped
    ''' without using a slot, so the next control closes the gap. Nothing checks the stack against
    ''' any container size.
    ''' </summary>
    Public Shared Sub VerticalStack(ByVal x As Single,
                             ByVal y As Single,
                             ByVal width As Single,
                             ByVal height As Single,
                             ByVal gap As Single,
                             ByVal ParamArray controls As ControlsBase())
        If controls Is Nothing OrElse controls.Length = 0 Then Return

        Dim top As Single = y
        For Each control In controls
            If control Is Nothing Then
                Continue For
            End If

            control.BoundsLogical = Rect(x, top, width, height)
            top += height + gap
        Next
    End Sub

    ''' <summary>
    ''' This mirrors VerticalStack along x. With x=10, width=100 and gap=6, the lefts are 10, 116
    ''' and 222, and null entries again use no slot.
    ''' </summary>
    Public Shared Sub HorizontalStack(ByVal x As Single,
                               ByVal y As Single,
                               ByVal width As Single,
                               ByVal height As Single,
                               ByVal gap As Single,
                               ByVal ParamArray controls As ControlsBase())
        If controls Is Nothing OrElse controls.Length = 0 Then Return

        Dim left As Single = x
        For Each control In controls
            If control Is Nothing Then
                Continue For
            End If

            control.BoundsLogical = Rect(left, y, width, height)
            left += width + gap
        Next
    End Sub

    ''' <summary>
    ''' Only computes a rectangle and leaves assignment to the caller, for example through Place.
    ''' The result aligns with the reference's left edge and starts gap below its bottom: a
    ''' reference of (10,10,110,40) with the default gap of 8 gives a top of 48.
    ''' </summary>
    Public Shared Function Below(ByVal reference As ControlsBase, ByVal width As Single, ByVal height As Single, Optional ByVal gap As Single = 8.0F) As SKRect
        If reference Is Nothing Then Throw New ArgumentNullException("reference")
        Dim b = reference.BoundsLogical
        Return Rect(b.Left, b.Bottom + gap, width, height)
    End Function

    ''' <summary>
    ''' This matches Below but aligns the tops and starts gap to the right of the reference's right
    ''' edge.
    ''' </summary>
    Public Shared Function RightOf(ByVal reference As ControlsBase, ByVal width As Single, ByVal height As Single, Optional ByVal gap As Single = 8.0F) As SKRect
        If reference Is Nothing Then Throw New ArgumentNullException("reference")
        Dim b = reference.BoundsLogical
        Return Rect(b.Right + gap, b.Top, width, height)
    End Function
End Class

''' <summary>
''' The class has Shared factories only. None of them adds a control to a host; each returns a new
''' control, item or rectangle that the caller places and attaches.
''' </summary>
Public NotInheritable Class MASUI
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Text goes through DRAVOLIODeveloperGuard.RequireText with the caller and parameter names.
    ''' Every Primary, Subtle and Danger button inherits this check.
    ''' </summary>
    Public Shared Function Button(ByVal text As String) As DRAVOLIOButton
        DRAVOLIODeveloperGuard.RequireText(text, "MASUI.Button", "text")
        Return New DRAVOLIOButton() With {
            .Text = text,
            .Personality = ButtonPersonality.DRAVOLIO,
            .Intent = ButtonIntent.Default
        }
    End Function

    ''' <summary>
    ''' Only the primary variant also sets IsDefaultButton; Subtle and Danger change the intent
    ''' alone.
    ''' </summary>
    Public Shared Function PrimaryButton(ByVal text As String) As DRAVOLIOButton
        Dim result = Button(text)
        result.Intent = ButtonIntent.Primary
        result.IsDefaultButton = True
        Return result
    End Function

    Public Shared Function SubtleButton(ByVal text As String) As DRAVOLIOButton
        Dim result = Button(text)
        result.Intent = ButtonIntent.Subtle
        Return result
    End Function

    Public Shared Function DangerButton(ByVal text As String) As DRAVOLIOButton
        Dim result = Button(text)
        result.Intent = ButtonIntent.Danger
        Return result
    End Function

    Public Shared Function Label(ByVal text As String) As DRAVOLIOLabel
        ' Here, as in most factories below, a Nothing string is turned into String.Empty before it
        ' reaches the control. An explicit Nothing for an optional "" parameter therefore gives
        ' the same result as leaving it out.
        Return New DRAVOLIOLabel(If(text, String.Empty))
    End Function

    Public Shared Function TextBox(Optional ByVal text As String = "") As DRAVOLIOTextBox
        Return New DRAVOLIOTextBox() With {
            .Text = If(text, String.Empty)
        }
    End Function

    Public Shared Function MultilineTextBox(Optional ByVal text As String = "") As DRAVOLIOMultilineTextBox
        Return New DRAVOLIOMultilineTextBox() With {
            .Text = If(text, String.Empty)
        }
    End Function

    Public Shared Function SearchBox(Optional ByVal text As String = "") As DRAVOLIOSearchTextBox
        Return New DRAVOLIOSearchTextBox() With {
            .Text = If(text, String.Empty)
        }
    End Function

    Public Shared Function PasswordBox(Optional ByVal text As String = "") As DRAVOLIOPasswordTextBox
        Return New DRAVOLIOPasswordTextBox() With {
            .Text = If(text, String.Empty)
        }
    End Function

    Public Shared Function NumericTextBox(Optional ByVal text As String = "") As DRAVOLIONumericTextBox
        Return New DRAVOLIONumericTextBox() With {
            .Text = If(text, String.Empty)
        }
    End Function

    Public Shared Function PathTextBox(Optional ByVal text As String = "") As DRAVOLIOPathTextBox
        Return New DRAVOLIOPathTextBox() With {
            .Text = If(text, String.Empty)
        }
    End Function

    Public Shared Function CheckBox(ByVal text As String, Optional ByVal checked As Boolean = False) As DRAVOLIOCheckBox
        Return New DRAVOLIOCheckBox() With {
            .Text = If(text, String.Empty),
            .Checked = checked
        }
    End Function

    Public Shared Function RadioButton(ByVal text As String, Optional ByVal groupName As String = "", Optional ByVal checked As Boolean = False) As DRAVOLIORadioButton
        Return New DRAVOLIORadioButton() With {
            .Text = If(text, String.Empty),
            .GroupName = If(groupName, String.Empty),
            .Checked = checked
        }
    End Function

    Public Shared Function ToggleSwitch(ByVal text As String, Optional ByVal checked As Boolean = False) As DRAVOLIOToggleSwitch
        Return New DRAVOLIOToggleSwitch() With {
            .Text = If(text, String.Empty),
            .Checked = checked
        }
    End Function

    ''' <summary>
    ''' Items are loaded before SelectedIndex is set, so the index refers to the new list. The
    ''' default of 0 differs from ListBox, which defaults to -1.
    ''' </summary>
    Public Shared Function ComboBox(ByVal items As IEnumerable(Of String), Optional ByVal selectedIndex As Integer = 0) As DRAVOLIOComboBox
        Dim combo = New DRAVOLIOComboBox()
        combo.SetItems(items)
        combo.SelectedIndex = selectedIndex
        Return combo
    End Function

    Public Shared Function ListBox(ByVal items As IEnumerable(Of String), Optional ByVal selectedIndex As Integer = -1) As DRAVOLIOListBox
        Dim list = New DRAVOLIOListBox()
        list.AddItems(items)
        list.SelectedIndex = selectedIndex
        Return list
    End Function

    ''' <summary>
    ''' The range is set before Value, so the value is assigned with the requested minimum and
    ''' maximum already in place. Reversing the order would set it against whatever range the new
    ''' control starts with.
    ''' </summary>
    Public Shared Function ProgressBar(Optional ByVal value As Double = 0.0R, Optional ByVal minimum As Double = 0.0R, Optional ByVal maximum As Double = 100.0R) As DRAVOLIOProgressBar
        Dim progress = New DRAVOLIOProgressBar()
        progress.SetRange(minimum, maximum)
        progress.Value = value
        Return progress
    End Function

    Public Shared Function GroupBox(ByVal title As String) As DRAVOLIOGroupBox
        Return New DRAVOLIOGroupBox(If(title, String.Empty))
    End Function

    Public Shared Function ColorPicker(Optional ByVal primaryColor As SKColor = Nothing, Optional ByVal secondaryColor As SKColor = Nothing) As DRAVOLIOColorPicker
        Dim picker = New DRAVOLIOColorPicker()
        ' An argument equal to SKColor.Empty is treated as not supplied, and the picker keeps its
        ' own color for that slot.
        If Not primaryColor.Equals(SKColor.Empty) Then picker.PrimaryColor = primaryColor
        If Not secondaryColor.Equals(SKColor.Empty) Then picker.SecondaryColor = secondaryColor
        Return picker
    End Function

    Public Shared Function PreviewCard(Optional ByVal title As String = "", Optional ByVal subtitle As String = "") As DRAVOLIOPreviewCard
        Return New DRAVOLIOPreviewCard() With {
            .Title = If(title, String.Empty),
            .Subtitle = If(subtitle, String.Empty)
        }
    End Function

    Public Shared Function ListView() As DRAVOLIOListView
        Return New DRAVOLIOListView()
    End Function

    ''' <summary>
    ''' Same arithmetic as DRAVOLIOLayout.Rect.
    ''' </summary>
    Public Shared Function Rect(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As SKRect
        Return New SKRect(x, y, x + width, y + height)
    End Function

    Public Shared Function GlyphButton(ByVal iconKind As JalriRex.Icons.DRAVOLIOIconKind,
                                Optional ByVal intent As GlyphButtonIntent = GlyphButtonIntent.Neutral,
                                Optional ByVal iconStyle As JalriRex.Icons.DRAVOLIOIconStyle = Icons.DRAVOLIOIconStyle.Outline) As JalriRex.Controls.GlyphButton
        Return New JalriRex.Controls.GlyphButton() With {
            .IconKind = iconKind,
            .Intent = intent,
            .IconStyle = iconStyle
        }
    End Function

    Public Shared Function PathDisplay(Optional ByVal text As String = "") As JalriRex.Components.DRAVOLIOPathDisplayBox
        Return New JalriRex.Components.DRAVOLIOPathDisplayBox() With {
            .Text = If(text, String.Empty)
        }
    End Function

    ''' <summary>
    ''' One tab is added per label, in argument order, so tab index i matches labels(i). A null
    ''' caption becomes an empty tab rather than being skipped. Passing Nothing instead of an array
    ''' gives a control with no tabs.
    ''' </summary>
    Public Shared Function Tabs(ByVal ParamArray labels As String()) As DRAVOLIOTabControl
        Dim tabControl As DRAVOLIOTabControl = New DRAVOLIOTabControl()
        If labels IsNot Nothing Then
            For Each caption In labels
                tabControl.AddTab(If(caption, String.Empty), "", True)
            Next
        End If
        Return tabControl
    End Function

    Public Shared Function Card(Optional ByVal visualStyle As CardVisualStyle = CardVisualStyle.Default) As DRAVOLIOCard
        Return New DRAVOLIOCard() With {
            .VisualStyle = visualStyle
        }
    End Function

    Public Shared Function TileBox() As DRAVOLIOTileBox
        Return New DRAVOLIOTileBox()
    End Function

    Public Shared Function Tile(ByVal title As String, Optional ByVal subtitle As String = "") As DRAVOLIOTileBox.TileItem
        ' The CType gives Nothing the SKBitmap type, which fixes which three-argument TileItem
        ' constructor overload the call binds to.
        Return New DRAVOLIOTileBox.TileItem(If(title, String.Empty), If(subtitle, String.Empty), CType(Nothing, SKBitmap))
    End Function

    Public Shared Function TileWithTag(ByVal title As String, ByVal subtitle As String, ByVal tag As Object) As DRAVOLIOTileBox.TileItem
        ' Subtitle folding is done by Tile, so a Nothing subtitle also becomes empty here.
        Dim item = Tile(title, subtitle)
        item.Tag = tag
        Return item
    End Function

    Public Shared Function TileWithBitmap(ByVal title As String, ByVal subtitle As String, ByVal bitmap As SKBitmap) As DRAVOLIOTileBox.TileItem
        Return New DRAVOLIOTileBox.TileItem(If(title, String.Empty), If(subtitle, String.Empty), bitmap)
    End Function

    ''' <summary>
    ''' Roots are added in argument order, and null captions become empty roots.
    ''' </summary>
    Public Shared Function TreeView(ByVal ParamArray rootLabels As String()) As DRAVOLIOTreeView
        Dim tree As DRAVOLIOTreeView = New DRAVOLIOTreeView()
        If rootLabels IsNot Nothing Then
            For Each caption In rootLabels
                tree.AddRoot(If(caption, String.Empty))
            Next
        End If
        Return tree
    End Function

    Public Shared Function TreeNode(ByVal text As String, Optional ByVal expanded As Boolean = False, Optional ByVal tag As Object = Nothing) As DRAVOLIOTreeNode
        Return New DRAVOLIOTreeNode(If(text, String.Empty)) With {
            .IsExpanded = expanded,
            .Tag = tag
        }
    End Function

    Public Shared Function Segmented(ByVal ParamArray labels As String()) As SegmentedControlBox
        ' The constructor receives Nothing. Unlike Tabs, the labels array goes to SetItems as
        ' given, without null captions being replaced.
        Dim control As New SegmentedControlBox(Nothing)
        If labels IsNot Nothing Then
            control.SetItems(labels)
        End If
        Return control
    End Function

    Public Shared Function ToolbarSeparator() As DRAVOLIOToolbarSeparator
        Return New DRAVOLIOToolbarSeparator()
    End Function

    Public Shared Function ToolbarSpacer() As DRAVOLIOToolbarSpacer
        Return New DRAVOLIOToolbarSpacer()
    End Function

    Public Shared Function SelectorItems(Optional ByVal title As String = "Categories") As SelectorItemControl
        Dim control As New SelectorItemControl()
        ' An explicit Nothing title gives an empty title, not the "Categories" default.
        control.SelectorItem.TitleText = If(title, String.Empty)
        Return control
    End Function

    Public Shared Function SelectorNavItem(ByVal id As String,
                                    ByVal label As String,
                                    Optional ByVal count As Integer = 0,
                                    Optional ByVal glyph As SelectorItem.GlyphKind = SelectorItem.GlyphKind.Unsorted,
                                    Optional ByVal accent As SKColor = Nothing) As SelectorItem.NavItem
        ' The count, glyph and accent values pass through unchanged; only id and label are folded
        ' to empty strings.
        Return New SelectorItem.NavItem(If(id, String.Empty), If(label, String.Empty), count, glyph, accent)
    End Function

    Public Shared Function ListViewColumn(ByVal text As String, Optional ByVal widthDip As Single = 160.0F) As DRAVOLIOListViewColumn
        Return New DRAVOLIOListViewColumn(If(text, String.Empty), widthDip)
    End Function

    Public Shared Function ListViewItem(ByVal text As String, ByVal ParamArray subItems() As String) As DRAVOLIOListViewItem
        Dim item As New DRAVOLIOListViewItem(If(text, String.Empty))
        ' A ParamArray called with no extra arguments arrives as a zero-length array, and then
        ' SetSubItems is not called at all.
        If subItems IsNot Nothing AndAlso subItems.Length > 0 Then
            item.SetSubItems(subItems)
        End If
        Return item
    End Function

    Public Shared Function ListViewItemWithTag(ByVal text As String, ByVal tag As Object, ByVal ParamArray subItems() As String) As DRAVOLIOListViewItem
        ' The tag is applied after the shared ListViewItem path, so text folding and sub-item
        ' rules are the same as for an untagged row.
        Dim item = ListViewItem(text, subItems)
        item.Tag = tag
        Return item
    End Function

    ''' <summary>
    ''' A group header is still a DRAVOLIOListViewItem, so it goes into the same item list as rows.
    ''' </summary>
    Public Shared Function ListViewGroup(ByVal text As String) As DRAVOLIOListViewItem
        Return DRAVOLIOListViewItem.CreateGroupHeader(If(text, String.Empty))
    End Function

    Public Shared Function TileWithProvider(ByVal title As String,
                                     ByVal subtitle As String,
                                     ByVal iconId As Guid,
                                     ByVal provider As Func(Of SKBitmap)) As DRAVOLIOTileBox.TileItem
        ' The iconId and provider are stored on the item as given; nothing here calls the
        ' provider.
        Return New DRAVOLIOTileBox.TileItem(If(title, String.Empty), If(subtitle, String.Empty), iconId, provider)
    End Function

    ''' <summary>
    ''' All three sizes are passed in DIP units, and the defaults give 8 for padding, 6 for the gap
    ''' and 34 for item height.
    ''' </summary>
    Public Shared Function Toolbar(Optional ByVal horizontalPaddingDip As Single = 8.0F, Optional ByVal gapDip As Single = 6.0F, Optional ByVal itemHeightDip As Single = 34.0F) As DRAVOLIOToolbar
        Return New DRAVOLIOToolbar() With {
                .HorizontalPaddingDip = horizontalPaddingDip,
                .GapDip = gapDip,
                .ItemHeightDip = itemHeightDip
            }
    End Function
End Class

End Namespace
