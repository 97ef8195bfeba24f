Imports ZenleNor.Components

''' <summary>Data display: data grid, list view, tree view and tree grid, pivot table.</summary>
Public Class DataTests
    ' Raises the surface control's own input events, as WinForms does when a user types or clicks.
    Friend Shared Sub Raise(w As TestWindow, onName As String, e As EventArgs)
        ' Pump runs after every single event, so helpers that raise several events, such as Key,
        ' Click and Drag, let the surface handle each one before the next arrives.
        TestWindow.RaiseOnSurface(w.Form, onName, e)
        TestWindow.Pump()
    End Sub


    ''' <summary>
    ''' Raises only KeyDown and KeyUp, with no KeyPress, so it carries no character. Text goes
    ''' through Type instead.
    ''' </summary>
    Friend Shared Sub Key(w As TestWindow, k As Keys)
        Raise(w, "OnKeyDown", New KeyEventArgs(k))
        Raise(w, "OnKeyUp", New KeyEventArgs(k))
    End Sub

    ''' <summary>
    ''' Raises only a KeyPress per character, with no KeyDown or KeyUp, so controls that read
    ''' characters from KeyPress receive them.
    ''' </summary>
    Friend Shared Sub Type(w As TestWindow, text As String)
        For Each ch As Char In text
            Raise(w, "OnKeyPress", New KeyPressEventArgs(ch))
        Next
    End Sub

    ''' <summary>
    ''' The pointer moves to the point first, with no buttons held, so hover state is already there
    ''' before the press. Both the press and the release carry a click count of 1.
    ''' </summary>
    Friend Shared Sub Click(w As TestWindow, x As Single, y As Single)
        Raise(w, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, CInt(x), CInt(y), 0))
        Raise(w, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, CInt(x), CInt(y), 0))
        Raise(w, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, CInt(x), CInt(y), 0))
    End Sub

    ''' <summary>
    ''' Only one move happens with the left button held, straight from the start point to the end
    ''' point. The control sees a single jump with no points in between.
    ''' </summary>
    Friend Shared Sub Drag(w As TestWindow, fromX As Single, fromY As Single, toX As Single, toY As Single)
        Raise(w, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, CInt(fromX), CInt(fromY), 0))
        Raise(w, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, CInt(fromX), CInt(fromY), 0))
        Raise(w, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, CInt(toX), CInt(toY), 0))
        Raise(w, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, CInt(toX), CInt(toY), 0))
    End Sub

    ''' <summary>Reads a private member of a control, for hit areas only its last paint knows.</summary>
    Friend Shared Function MemberOf(target As Object, name As String) As Object
        ' GetType() gives the runtime type, and these flags do not find private members declared
        ' on a base class, so the member must be declared on the control's own class.
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim field = target.GetType().GetField(name, flags)
        If field IsNot Nothing Then Return field.GetValue(target)
        ' When no field has the name, a property with that name is read instead.
        Return target.GetType().GetProperty(name, flags).GetValue(target)
    End Function

    ''' <summary>Puts the control at the given logical bounds and paints once, so hit areas exist.</summary>
    Friend Shared Function Show(w As TestWindow, control As ZenleNor.Controls.DRAVOLIOControlBase,
                                Optional width As Single = 600, Optional height As Single = 400) As Bitmap
        ' With the defaults, the control spans (20,20) to (620,420). The tests' click coordinates
        ' count from that origin.
        control.BoundsLogical = New SKRect(20, 20, 20 + width, 20 + height)
        Return w.Capture()
    End Function

    ''' <summary>Lays the control out across the page, as a program does, and paints once, so hit areas exist.</summary>
    Friend Shared Function Place(w As TestWindow, control As ZenleNor.Controls.DRAVOLIOControlBase) As Bitmap
        ' Here the page layout decides the bounds, so callers read BoundsLogical afterwards to
        ' find where the control went.
        w.Window.Controls.LayoutPage(Sub(p) p.FullWidth(control))
        Return w.Capture()
    End Function

    ''' <summary>The lines of dark ink (text) in the area, top to bottom, each as the rectangle that holds it.</summary>
    Private Shared Function InkLines(bmp As Bitmap, area As SKRect) As List(Of Rectangle)
        Dim lines As New List(Of Rectangle)
        ' Rows and columns are inset 8 pixels from the area's edges. A pixel counts as ink when
        ' R+G+B is under 480, an average below 160.
        For y As Integer = CInt(area.Top) + 8 To CInt(area.Bottom) - 8
            Dim left As Integer = -1, right As Integer = -1
            For x As Integer = CInt(area.Left) + 8 To CInt(area.Right) - 8
                Dim c = bmp.GetPixel(x, y)
                If CInt(c.R) + c.G + c.B < 480 Then
                    If left < 0 Then left = x
                    right = x
                End If
            Next
            ' Rows with no ink are skipped, so gaps between lines take no space in the result.
            If left < 0 Then Continue For
            ' A row of ink becomes a one-pixel-high rectangle from its leftmost to its rightmost
            ' ink pixel.
            Dim row As New Rectangle(left, y, right - left + 1, 1)
            ' A row joins the previous line when that line's bottom is at least y-3. Since Bottom
            ' is exclusive, a line ending with ink on row 10 (Bottom 11) absorbs ink on row 14
            ' across three blank rows, but ink on row 15 starts a new line.
            If lines.Count > 0 AndAlso lines(lines.Count - 1).Bottom >= y - 3 Then
                lines(lines.Count - 1) = Rectangle.Union(lines(lines.Count - 1), row)
            Else
                lines.Add(row)
            End If
        Next
        Return lines
    End Function

    ''' <summary>
    ''' Reads the key's values in the order the view currently shows its rows, after sorting and
    ''' filtering, going through DataView.
    ''' </summary>
    Private Shared Function VisibleColumn(grid As DRAVOLIODataGrid, key As String) As List(Of Object)
        Dim result As New List(Of Object)
        For i As Integer = 0 To grid.VisibleRowCount - 1
            result.Add(grid.DataView.GetVisibleRow(i).GetValue(key))
        Next
        Return result
    End Function

    <Fact>
    Public Sub DataGridSortsFiltersEditsAndCopies()
        Using w As New TestWindow()
            Dim grid = w.Window.Controls.AddDataGrid(Sub(g)
                                                          g.AddColumn("Name", "Name")
                                                          g.AddColumn("Price", "Price")
                                                      End Sub)
            grid.AddRow("Pear", 7)
            grid.AddRow("Apple", 12)
            grid.AddRow("Fig", 3)

            ' Clicking a header sorts by it, ascending then descending.
            Show(w, grid)
            ' With the grid placed at (20,20), the point (90,36) is 70 across and 16 down. A click
            ' there sorts by Name: the first click sorts ascending and the second flips to
            ' descending.
            Click(w, 90, 36)
            Assert.Equal(New Object() {"Apple", "Fig", "Pear"}, VisibleColumn(grid, "Name"))
            Click(w, 90, 36)
            Assert.Equal(DRAVOLIODataGridSortDirection.Descending, grid.DataView.SortDirection)
            ' Prices 12, 7 and 3 sort descending to Apple, Pear, Fig.
            grid.SortByColumn("Price", DRAVOLIODataGridSortDirection.Descending)
            Assert.Equal(New Object() {"Apple", "Pear", "Fig"}, VisibleColumn(grid, "Name"))

            ' Price>=5 drops Fig (3) and keeps the descending order of the rows left.
            grid.SetFilterText("Price>=5")
            Assert.Equal(New Object() {"Apple", "Pear"}, VisibleColumn(grid, "Name"))

            Dim changed As DRAVOLIODataGridCellValueChangedEventArgs = Nothing
            AddHandler grid.CellValueChanged, Sub(s, e) changed = e
            ' Row and column are positions in the visible view: row 1 is Pear in the filtered,
            ' sorted list, and column 0 is Name. The commit replaces the value and reports the old
            ' one as "Pear".
            Assert.True(grid.BeginCellEdit(1, 0))
            Assert.True(grid.CommitCellEdit("Quince"))
            Assert.Equal("Quince", grid.DataView.GetVisibleRow(1).GetValue("Name"))
            Assert.Equal("Pear", changed.OldValue)

            ' In row mode, copying row 0 joins its cells with a tab: "Apple", tab, "12".
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Row
            grid.SelectedRowIndex = 0
            Assert.Equal("Apple" & vbTab & "12", grid.CopySelectionText())
        End Using
    End Sub

    <Fact>
    Public Sub ListViewSwitchesModesReportsHeaderSortAndRenamesByKeyboard()
        Using w As New TestWindow()
            Dim list = w.Window.Controls.AddListView({"report.pdf", "notes.txt"},
                                                      Sub(l) l.AddColumnFluent("Name", 200).AddColumnFluent("Size", 80))
            Dim lines As New Dictionary(Of DRAVOLIOListViewMode, List(Of Rectangle))
            ' Each mode is laid out and painted afresh through Place, and its ink lines are
            ' collected over the list's bounds.
            For Each mode In {DRAVOLIOListViewMode.Details, DRAVOLIOListViewMode.List, DRAVOLIOListViewMode.Tiles, DRAVOLIOListViewMode.LargeIcon}
                list.ViewMode = mode
                lines(mode) = InkLines(Place(w, list), list.BoundsLogical)
            Next
            ' Details: the column captions "Name" and "Size" a column apart over one row per item, each after its icon.
            Dim details = lines(DRAVOLIOListViewMode.Details)
            ' Three ink lines are expected: the header and one row for each of the two items.
            Assert.Equal(3, details.Count)
            Assert.True(details(0).Width > 150, "the header holds both captions")
            ' List: one row per item, no header and no icon before the name.
            Dim plain = lines(DRAVOLIOListViewMode.List)
            Assert.Equal(2, plain.Count)
            ' details(1) is the first item's row in Details mode. In List mode the first row must
            ' start more than 10 pixels further left.
            Assert.True(plain(0).Left < details(1).Left - 10)
            ' Tiles: one taller tile per item, the name after a large icon.
            Dim tiles = lines(DRAVOLIOListViewMode.Tiles)
            Assert.Equal(2, tiles.Count)
            ' The step from one tile to the next must be more than 10 pixels taller than the step
            ' between two List rows.
            Assert.True(tiles(1).Top - tiles(0).Top > plain(1).Top - plain(0).Top + 10)
            Assert.True(tiles(0).Left > details(1).Left + 10)
            ' Large icons: both items side by side, their names on one line under the icons.
            Dim icons = lines(DRAVOLIOListViewMode.LargeIcon)
            Assert.Equal(1, icons.Count)
            ' The single merged line must be wider than twice the width of one plain name.
            Assert.True(icons(0).Width > 2 * plain(1).Width, "both names stand side by side")

            list.ViewMode = DRAVOLIOListViewMode.Details
            Place(w, list)
            Dim bounds = list.BoundsLogical
            Dim clicked As DRAVOLIOListViewColumnClickEventArgs = Nothing
            AddHandler list.ColumnHeaderClicked, Sub(s, e) clicked = e
            ' The point 40 across and 20 down from the list's top-left lands on the Name header.
            ' That first header click reports column 0 and sorts ascending.
            Click(w, bounds.Left + 40, bounds.Top + 20)
            Assert.NotNull(clicked)
            Assert.Equal(0, clicked.ColumnIndex)
            Assert.Equal(DRAVOLIOListViewSortDirection.Ascending, list.SortDirection)

            Dim renamed As DRAVOLIOListViewInlineRenameCommittedEventArgs = Nothing
            AddHandler list.InlineRenameCommitted, Sub(s, e) renamed = e
            ' The typed text replaces only the part before the extension: "summary" then Enter
            ' gives "summary.pdf".
            Assert.True(list.BeginInlineRename(0))
            Type(w, "summary")
            Key(w, Keys.Enter)
            Assert.False(list.IsInlineRenameActive)
            Assert.Equal("summary.pdf", list.Items(0).Text)
            Assert.Equal("report.pdf", renamed.OriginalText)
        End Using
    End Sub

    <Fact>
    Public Sub ListViewDownWithNothingSelectedSelectsTheFirstItem()
        Using w As New TestWindow()
            Dim list = w.Window.Controls.AddListView({"a.txt", "b.txt", "c.txt"})
            Place(w, list)
            w.Window.Controls.Focus(list)
            ' Nothing is selected at first, and Down then selects index 0.
            Assert.Equal(-1, list.SelectedIndex)
            Key(w, Keys.Down)
            Assert.Equal(0, list.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub ListViewItemUpdatesOneCellFromItsOwnSubItems()
        Using w As New TestWindow()
            Dim list = w.Window.Controls.AddListView({"report.pdf"},
                                                      Sub(l) l.AddColumnFluent("Name", 200).AddColumnFluent("Size", 80).AddColumnFluent("Type", 80))
            Place(w, list)
            Dim item = list.Items(0)
            ' Sub-items fill the columns after the first: sub-item 0 goes to column 1 (Size) and
            ' sub-item 1 to column 2 (Type).
            item.SetSubItems({"12 KB", "PDF"})
            ' Select is lazy, so SetSubItems enumerates the very list it is replacing. Only the
            ' first sub-item changes, so Size reads "13 KB" and Type keeps "PDF".
            item.SetSubItems(item.SubItems.Select(Function(text, i) If(i = 0, "13 KB", text)))
            Assert.Equal("13 KB", item.GetCellText(1))
            Assert.Equal("PDF", item.GetCellText(2))
        End Using
    End Sub

    <Fact>
    Public Sub TreeViewExpandsAndMovesByKeyboard()
        Using w As New TestWindow()
            Dim tree = w.Window.Controls.AddTreeView()
            Dim docs = tree.AddRoot("Documents")
            docs.AddChild("Letters")
            ' Documents starts collapsed with Letters hidden, so Down from Documents goes straight
            ' to Music.
            docs.Collapsed()
            tree.AddRoot("Music")
            Show(w, tree)
            Dim expandedEvents As Integer = 0
            AddHandler tree.NodeExpandedChanged, Sub(s, e) expandedEvents += 1
            tree.SelectedNode = docs
            w.Window.Controls.Focus(tree)

            Key(w, Keys.Down)
            Assert.Equal("Music", tree.SelectedNode.Text)
            Key(w, Keys.Up)
            ' Right expands the collapsed Documents node and raises one NodeExpandedChanged. Down
            ' then enters Letters, and Left from that child goes back to its parent.
            Key(w, Keys.Right)
            Assert.True(docs.IsExpanded)
            Assert.Equal(1, expandedEvents)
            Key(w, Keys.Down)
            Assert.Equal("Letters", tree.SelectedNode.Text)
            Key(w, Keys.Left)
            Assert.Same(docs, tree.SelectedNode)
        End Using
    End Sub

    <Fact>
    Public Sub TreeNodeAddChildrenTakesOverAnotherNodesChildren()
        Using w As New TestWindow()
            Dim tree = w.Window.Controls.AddTreeView()
            Dim inbox = tree.AddRoot("Inbox")
            inbox.AddChild("Mail 1")
            inbox.AddChild("Mail 2")
            Dim archive = tree.AddRoot("Archive")
            Show(w, tree)
            ' The children are moved, not copied: Inbox ends up empty, and both mails appear under
            ' Archive in their original order.
            archive.AddChildren(inbox.Children)
            Assert.Empty(inbox.Children)
            tree.SelectedNode = archive
            w.Window.Controls.Focus(tree)
            Key(w, Keys.Down)
            Assert.Equal("Mail 1", tree.SelectedNode.Text)
            Key(w, Keys.Down)
            Assert.Equal("Mail 2", tree.SelectedNode.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TreeGridCollapsesRowsAndRevealsASelectedChild()
        Using w As New TestWindow()
            Dim grid = w.Window.Controls.AddTreeGrid("Files", Sub(g)
                                                                   g.AddColumn("size", "Size")
                                                                   g.AddRootRow("src", "src", {"2 KB"})
                                                                   g.AddChildRow("src", "main", "main.vb", {"1 KB"})
                                                                   g.AddChildRow("src", "util", "util.vb", {"1 KB"})
                                                                   g.AddRootRow("doc", "doc", {"5 KB"})
                                                               End Sub)
            Show(w, grid)
            Assert.Equal(4, grid.VisibleRowCount)
            ' Collapsing src hides its two children, so the visible count drops from 4 to 2 while
            ' RowCount stays at 4.
            Assert.True(grid.SetRowExpanded("src", False))
            Assert.Equal(2, grid.VisibleRowCount)
            Assert.Equal(4, grid.RowCount)

            Dim selections As Integer = 0
            AddHandler grid.SelectedRowChanged, Sub(s, e) selections += 1
            ' Selecting the hidden child util expands its parent again, bringing the visible count
            ' back to 4, and raises exactly one SelectedRowChanged.
            Assert.True(grid.SelectRow("util"))
            Assert.Equal("util", grid.SelectedRowKey)
            Assert.Equal(4, grid.VisibleRowCount)
            Assert.Equal(1, selections)

            w.Window.Controls.Focus(grid)
            ' Up moves from util to its sibling main above it.
            Key(w, Keys.Up)
            Assert.Equal("main", grid.SelectedRowKey)
        End Using
    End Sub

    <Fact>
    Public Sub PivotTableTotalsRowsAndColumns()
        Using w As New TestWindow()
            Dim pivot = w.Window.Controls.AddPivotTable("Sales", Sub(p)
                                                                     p.AddColumn("q1", "Q1").AddColumn("q2", "Q2")
                                                                     p.AddRow("north", "North").AddRow("south", "South")
                                                                     p.SetCellValue("north", "q1", 10D).SetCellValue("north", "q2", 5D)
                                                                     p.SetCellValue("south", "q2", 7D)
                                                                 End Sub)
            Show(w, pivot)
            ' North totals 10 + 5 = 15, q2 totals 5 + 7 = 12, and the grand total is 22. The unset
            ' south/q1 cell adds nothing.
            Assert.Equal(15D, pivot.GetRowTotal("north"))
            Assert.Equal(12D, pivot.GetColumnTotal("q2"))
            Assert.Equal(22D, pivot.GrandTotal)

            ' Setting north/q1 to 0 lowers the grand total to 12, and the cell then reads back as
            ' 0.
            pivot.SetCellValue("north", "q1", 0D)
            Assert.Equal(12D, pivot.GrandTotal)
            Assert.Equal(0D, pivot.GetCellValue("north", "q1"))

            Dim selected As Integer = 0
            AddHandler pivot.SelectedCellChanged, Sub(s, e) selected += 1
            ' Selecting by row and column keys sets both selected keys and raises one
            ' SelectedCellChanged.
            Assert.True(pivot.SelectCell("south", "q2"))
            Assert.Equal("south", pivot.SelectedRowKey)
            Assert.Equal("q2", pivot.SelectedColumnKey)
            Assert.Equal(1, selected)
        End Using
    End Sub

    <Fact>
    Public Sub DataGridFilterExpressionRules()
        Using w As New TestWindow()
            Dim grid = w.Window.Controls.AddDataGrid(Sub(g)
                                                          g.AddColumn("Name", "Name")
                                                          g.AddColumn("Price", "Price")
                                                          g.AddColumn("Note", "Note").IsVisible = False
                                                      End Sub)
            ' Note is hidden, so Green pear's note "apple" must not count when a bare term
            ' searches the text.
            grid.AddRow("Red apple", 10, "")
            grid.AddRow("Green pear", 9, "apple")
            grid.AddRow("Fig", 100, "")

            ' Numbers compare as numbers, not as text ("10" < "9").
            grid.SetFilterText("Price>9")
            Assert.Equal(New Object() {"Red apple", "Fig"}, VisibleColumn(grid, "Name"))
            ' A quoted value keeps its space; names and text match without case.
            grid.SetFilterText("name=""red APPLE""")
            Assert.Equal(New Object() {"Red apple"}, VisibleColumn(grid, "Name"))
            ' A bare term searches the visible columns only.
            grid.SetFilterText("apple")
            ' Only the visible Name column is searched, so Green pear, whose hidden note reads
            ' "apple", is left out.
            Assert.Equal(New Object() {"Red apple"}, VisibleColumn(grid, "Name"))
            ' Terms combine with AND.
            grid.SetFilterText("Price!=10 i")
            ' Price!=10 keeps Green pear and Fig, and the bare term "i" then keeps only Fig, the
            ' one row with an i in a visible column.
            Assert.Equal(New Object() {"Fig"}, VisibleColumn(grid, "Name"))
            ' A term on a column that does not exist lets no row through.
            grid.SetFilterText("Colour:red")
            Assert.Equal(0, grid.VisibleRowCount)
            ' A filter of only spaces lets all three rows through again.
            grid.SetFilterText("  ")
            Assert.Equal(3, grid.VisibleRowCount)
        End Using
    End Sub

    <Fact>
    Public Sub DataGridSortKeepsTheSelectedRowAndEditsRespectLocksAndOrder()
        Using w As New TestWindow()
            Dim grid = w.Window.Controls.AddDataGrid(Sub(g)
                                                          g.AddColumn("Id", "Id").IsReadOnly = True
                                                          g.AddColumn("Name", "Name").CanSort = False
                                                          g.AddColumn("Price", "Price")
                                                      End Sub)
            grid.AddRow(1, "Pear", 7)
            grid.AddRow(2, "Apple", 12)
            grid.AddRow(3, "Fig", 3)
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Row
            grid.SelectedRowIndex = 0

            ' Pear at row 0 is selected. Sorting ascending by price gives Fig 3, Pear 7, Apple 12,
            ' and the selection follows Pear to index 1.
            grid.SortByColumn("Price", DRAVOLIODataGridSortDirection.Ascending)
            Assert.Equal(New Object() {"Fig", "Pear", "Apple"}, VisibleColumn(grid, "Name"))
            Assert.Equal(1, grid.SelectedRowIndex)

            ' A column that cannot sort leaves the current order alone.
            grid.SortByColumn("Name", DRAVOLIODataGridSortDirection.Ascending)
            Assert.Equal("Price", grid.DataView.SortColumnKey)

            ' Column 0 (Id) is read-only, and row 5 is past the three rows, so both calls refuse
            ' to begin an edit.
            Assert.False(grid.BeginCellEdit(0, 0))
            Assert.False(grid.BeginCellEdit(5, 2))

            ' Editing the sort column moves the row to its new place.
            Assert.True(grid.BeginCellEdit(0, 2))
            Assert.True(grid.CommitCellEdit(50))
            Assert.Equal(New Object() {"Pear", "Apple", "Fig"}, VisibleColumn(grid, "Name"))

            ' A cancelled edit leaves the value as it was.
            Assert.True(grid.BeginCellEdit(0, 1))
            grid.CancelCellEdit()
            ' Cancel closed the edit, so there is nothing to commit and the commit returns False.
            Assert.False(grid.CommitCellEdit("Plum"))
            Assert.Equal("Pear", grid.DataView.GetVisibleRow(0).GetValue("Name"))

            ' None clears the sort direction, and the rows read Pear, Apple, Fig.
            grid.SortByColumn("Price", DRAVOLIODataGridSortDirection.None)
            Assert.Equal(New Object() {"Pear", "Apple", "Fig"}, VisibleColumn(grid, "Name"))
            Assert.Equal(DRAVOLIODataGridSortDirection.None, grid.DataView.SortDirection)
        End Using
    End Sub

    <Fact>
    Public Sub DataGridDropsAnOpenEditWhenItsViewIsReplaced()
        Using w As New TestWindow()
            Dim grid = w.Window.Controls.AddDataGrid(Sub(g) g.AddColumn("Name", "Name"))
            grid.AddRow("Pear")
            Dim other As New DRAVOLIODataView()
            other.AddColumn("Name", "Name")
            other.AddRow("Fig")
            Show(w, grid)

            ' An edit begun on the old rows must not write into the new view's row.
            Assert.True(grid.BeginCellEdit(0, 0))
            ' Replacing the view drops the open edit: the commit returns False and the new view's
            ' row still reads "Fig".
            grid.SetDataView(other)
            Assert.False(grid.CommitCellEdit("Quince"))
            Assert.Equal("Fig", other.GetVisibleRow(0).GetValue("Name"))
        End Using
    End Sub

    <Fact>
    Public Sub ListViewRenameRules()
        Using w As New TestWindow()
            Dim list = w.Window.Controls.AddListView({"a.txt", "b.txt"})
            ' The group header becomes the third entry, at index 2, and it cannot be renamed.
            list.AddGroupHeader("Older")
            Show(w, list)
            Assert.False(list.BeginInlineRename(2))

            ' An empty name keeps the editor open.
            Assert.True(list.BeginInlineRename(0))
            ' One Back and four Deletes, five keys for the five characters of "a.txt".
            Key(w, Keys.Back)
            For i As Integer = 1 To 4
                Key(w, Keys.Delete)
            Next
            Key(w, Keys.Enter)
            Assert.True(list.IsInlineRenameActive)

            ' A handler can refuse the new name; Escape then drops the edit.
            AddHandler list.InlineRenameCommitted, Sub(s, e) e.Cancel = e.NewText = "b.txt"
            Type(w, "b.txt")
            Key(w, Keys.Enter)
            Assert.True(list.IsInlineRenameActive)
            Key(w, Keys.Escape)
            Assert.False(list.IsInlineRenameActive)
            Assert.Equal("a.txt", list.Items(0).Text)

            ' Changing the view mode discards an open rename.
            Assert.True(list.BeginInlineRename(1))
            Type(w, "c")
            ' The rename is discarded when the mode changes, so the item keeps "b.txt" and the
            ' typed "c" is lost.
            list.ViewMode = DRAVOLIOListViewMode.Tiles
            Assert.False(list.IsInlineRenameActive)
            Assert.Equal("b.txt", list.Items(1).Text)
        End Using
    End Sub

    ''' <summary>
    ''' Samples every third pixel across and down into a rolling hash kept modulo 1,000,000,007. Its
    ''' size stays under that bound, so h * 31 plus an ARGB Integer fits easily in a Long. Different
    ''' hashes show that two captures differ, but equal hashes do not prove them equal.
    ''' </summary>
    Friend Shared Function Hash(bmp As Bitmap) As Long
        Dim h As Long = 17
        For y As Integer = 0 To bmp.Height - 1 Step 3
            For x As Integer = 0 To bmp.Width - 1 Step 3
                h = (h * 31 + bmp.GetPixel(x, y).ToArgb()) Mod 1000000007L
            Next
        Next
        Return h
    End Function
End Class
