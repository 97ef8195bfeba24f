Imports System.Reflection
Imports ZenleNor.Application
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.TextInput

''' <summary>Numeric and path boxes, search box, tag input, slider and rating, date and time pickers.</summary>
Public Class InputValueTests
    ' The numeric box keeps only the characters its mode allows and Up/PageDown step the value; the path
    ' box rewrites typed slashes and drops wildcards, and a click on its browse button asks the program to browse.
    <Fact>
    Public Sub NumericAndPathBoxesFilterTypingAndStep()
        Using w As New TestWindow()
            Dim num = w.Window.Controls.AddNumericTextBox()
            Dim path = w.Window.Controls.AddPathTextBox(Nothing, Sub(p) p.EnableSlashNormalization().UseForwardSlashes())
            w.Window.Controls.LayoutPage(Sub(p) p.Add(num).FullWidth(path))
            Dim browse As Integer = 0
            ' Bound as a program outside the SDK sees the box: only its public members.
            Dim requested = GetType(DRAVOLIOPathTextBox).GetEvent("PathBrowseRequested")
            Assert.NotNull(requested)
            requested.AddEventHandler(path, New EventHandler(Sub() browse += 1))
            w.Capture().Dispose()

            InputDriver.Click(w, num)
            InputDriver.Type(w, "1x2.5")
            Assert.Equal("125", num.Text)
            InputDriver.Key(w, Keys.Up)
            Assert.Equal(126, num.IntegerValue)
            InputDriver.Key(w, Keys.PageDown)
            Assert.Equal(116, num.IntegerValue)

            InputDriver.Click(w, path)
            InputDriver.Type(w, "C:\logs\a*.txt")
            Assert.Equal("C:/logs/a.txt", path.Text)
            Assert.True(path.LooksLikeAbsolutePath)
            Assert.Equal(0, browse)
            Dim box = w.Window.Geometry.ControlOuterBoundsPx(path)
            InputDriver.ClickAt(w, New Point(CInt(box.Right) - 15, CInt(box.MidY)))
            Assert.Equal(1, browse)
        End Using
    End Sub

    ' Decimal mode keeps one separator and a leading minus only; without negatives a step below zero clamps to 0.
    <Fact>
    Public Sub NumericBoxDecimalAndNegativeRules()
        Using w As New TestWindow()
            Dim dec = w.Window.Controls.AddNumericTextBox(Sub(n) n.AllowDecimalNumbers().WithDecimalSeparator("."c))
            dec.BoundsLogical = New SKRect(20, 60, 320, 96)
            Dim pos = w.Window.Controls.AddNumericTextBox(Sub(n) n.DisallowNegativeNumbers())
            pos.BoundsLogical = New SKRect(20, 120, 320, 156)
            w.Capture().Dispose()

            InputDriver.Click(w, dec)
            InputDriver.Type(w, "-1.2.5-")
            Assert.Equal("-1.25", dec.Text)
            Assert.Equal(-1.25, dec.DoubleValue)
            Assert.Null(dec.IntegerValue)

            InputDriver.Click(w, pos)
            InputDriver.Type(w, "-3")
            Assert.Equal("3", pos.Text)
            InputDriver.Key(w, Keys.PageDown)
            Assert.Equal(0, pos.IntegerValue)
        End Using
    End Sub

    ' A step on a number too long for Integer (whole box) or for plain digits (decimal box) keeps the number.
    <Fact>
    Public Sub NumericBoxStepsLongNumbers()
        Using w As New TestWindow()
            Dim num = w.Window.Controls.AddNumericTextBox()
            num.BoundsLogical = New SKRect(20, 60, 320, 96)
            Dim dec = w.Window.Controls.AddNumericTextBox(Sub(n) n.AllowDecimalNumbers().WithDecimalSeparator("."c))
            dec.BoundsLogical = New SKRect(20, 120, 320, 156)
            w.Capture().Dispose()

            InputDriver.Click(w, num)
            InputDriver.Type(w, "99999999999")
            InputDriver.Key(w, Keys.Up)
            Assert.Equal("2147483647", num.Text)

            InputDriver.Click(w, dec)
            InputDriver.Type(w, "1" & New String("0"c, 20))
            InputDriver.Key(w, Keys.Up)
            Assert.Equal("1" & New String("0"c, 20), dec.Text)
        End Using
    End Sub

    ' Typing in a search box bound to a grid filters the grid's rows and refreshes the list of matching
    ' suggestions; a click on a suggestion takes it as the text, commits the search and narrows the grid to it.
    <Fact>
    Public Sub SearchBoxSuggestsAndFiltersItsGrid()
        Using w As New TestWindow()
            Dim grid = w.Window.Controls.AddDataGrid(Sub(g)
                                                         g.AddColumn("city", "City")
                                                         g.AddRow("Berlin")
                                                         g.AddRow("Bern")
                                                         g.AddRow("Paris")
                                                     End Sub)
            Dim search = w.Window.Controls.AddSearchTextBox(Nothing, Sub(s) s.SetSuggestions({"Berlin", "Bern", "Bergen", "Paris", "Lisbon"}).BindToDataGrid(grid))
            w.Window.Controls.LayoutPage(Sub(p) p.Add(search).FullWidth(grid))
            Dim commits As Integer = 0
            AddHandler search.SearchCommitted, Sub() commits += 1
            w.Capture().Dispose()

            InputDriver.Click(w, search)
            InputDriver.Type(w, "ber")
            Assert.Equal(2, grid.VisibleRowCount)
            InputDriver.Settle(w)
            Assert.Equal({"Berlin", "Bern", "Bergen"}, SuggestionsShown(search))
            Dim box = w.Window.Geometry.ControlOuterBoundsPx(search)
            InputDriver.ClickAt(w, New Point(CInt(box.MidX), CInt(box.Bottom) + 4 + 7 + 18 + 36))
            Assert.Equal("Bern", search.Text)
            Assert.Equal(1, commits)
            Assert.Equal(1, grid.VisibleRowCount)
            Assert.Equal(1, search.RecentSearchCount)
        End Using
    End Sub

    ''' <summary>The entries of a search box's open suggestion list, or Nothing when none is open.</summary>
    Private Shared Function SuggestionsShown(search As DRAVOLIOSearchTextBox) As String()
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim service = CType(GetType(DRAVOLIOSearchTextBox).GetField("_advancedDropDownService", flags).GetValue(search), ZenleNor.Components.ListPopup.DropDownService)
        If service.CurrentContent Is Nothing Then Return Nothing
        Return CType(service.CurrentContent.GetType().GetField("_items", flags).GetValue(service.CurrentContent), IList(Of String)).ToArray()
    End Function

    ' Typed text becomes tags at a comma or Enter, each chip showing its whole text; a click on a chip
    ' selects it and Delete removes it.
    <Fact>
    Public Sub TagInputCommitsTypedTagsAndRemovesTheClickedOne()
        Using w As New TestWindow()
            Dim tags = w.Window.Controls.AddTagInput({"alpha", "beta"})
            w.Window.Controls.LayoutPage(Sub(p) p.FullWidth(tags))
            Dim changes As Integer = 0
            AddHandler tags.TagsChanged, Sub() changes += 1
            w.Capture().Dispose()

            InputDriver.Click(w, tags)
            InputDriver.Type(w, "red,green")
            InputDriver.Key(w, Keys.Enter)
            Assert.Equal(4, tags.TagCount)
            Assert.Equal("red", tags.GetTagText(2))
            Assert.Equal("green", tags.GetTagText(3))
            Assert.Equal(2, changes)

            ' Every tag ends in a letter of x-height or taller; an ellipsis would end the text in a dot.
            Dim chips As SKRect()
            Using bmp = w.Capture()
                chips = CType(GetType(DRAVOLIOTagInput).GetField("_lastTagRects", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(tags), SKRect())
                Assert.Equal(4, chips.Length)
                For Each chip In chips
                    Assert.True(LastGlyphInkRows(bmp, chip) >= 4, "chip at " & chip.ToString() & " ends in a dot")
                Next
            End Using
            InputDriver.ClickAt(w, New Point(CInt(chips(0).MidX) - 10, CInt(chips(0).MidY)))
            Assert.Equal(0, tags.SelectedIndex)
            InputDriver.Key(w, Keys.Delete)
            Assert.Equal(3, tags.TagCount)
            Assert.Equal("beta", tags.GetTagText(0))
        End Using
    End Sub

    ''' <summary>Rows spanned by the ink of the last glyph before a drawn chip's remove cross.</summary>
    Private Shared Function LastGlyphInkRows(bmp As Bitmap, chip As SKRect) As Integer
        Dim fill = bmp.GetPixel(CInt(chip.Left) + 4, CInt(chip.MidY)).GetBrightness()
        Dim ink = Function(x As Integer) Enumerable.Range(CInt(chip.Top) + 2, CInt(chip.Height) - 4).Where(Function(y) bmp.GetPixel(x, y).GetBrightness() < fill - 0.25F).ToList()
        Dim col = CInt(chip.Right) - 2
        While ink(col).Count = 0 : col -= 1 : End While
        While ink(col).Count > 0 : col -= 1 : End While
        While ink(col).Count = 0 : col -= 1 : End While
        Dim rows = Enumerable.Range(col - 2, 3).SelectMany(ink).ToList()
        Return rows.Max() - rows.Min() + 1
    End Function

    ' A tag already present (in any case) is not added again; Escape drops pending text; Back erases pending text
    ' before it removes a selected tag.
    <Fact>
    Public Sub TagInputRejectsDuplicatesAndBackspaceErasesPendingFirst()
        Using w As New TestWindow()
            Dim tags = w.Window.Controls.AddTagInput({"Red"})
            tags.BoundsLogical = New SKRect(20, 60, 620, 110)
            w.Capture().Dispose()
            InputDriver.Click(w, tags)
            InputDriver.Type(w, "red")
            InputDriver.Key(w, Keys.Enter)
            Assert.Equal(1, tags.TagCount)
            InputDriver.Type(w, "xyz")
            InputDriver.Key(w, Keys.Escape)
            InputDriver.Key(w, Keys.Enter)
            Assert.Equal(1, tags.TagCount)
            InputDriver.Key(w, Keys.Home)
            InputDriver.Type(w, "q")
            InputDriver.Key(w, Keys.Back)
            Assert.Equal(1, tags.TagCount)
            InputDriver.Key(w, Keys.Back)
            Assert.Equal(0, tags.TagCount)
        End Using
    End Sub

    ' Pressing the slider at its left end and dragging past its right end takes it from minimum to maximum,
    ' and Left steps it back; a click on the right half of the fourth star rates 4 and End rates the maximum.
    <Fact>
    Public Sub SliderDragsAndRatingTakesTheClickedStar()
        Using w As New TestWindow()
            Dim slider = w.Window.Controls.AddSlider(0, 100, 40, Sub(s) s.WithStep(1))
            Dim sliderChanges As Integer = 0
            AddHandler slider.ValueChanged, Sub() sliderChanges += 1
            Dim rating = w.Window.Controls.AddRating(0, 5)
            w.Window.Controls.LayoutPage(Sub(p) p.FullWidth(slider).Add(rating))
            w.Capture().Dispose()

            Dim track = w.Window.Geometry.ControlVisualBoundsPx(slider)
            InputDriver.Press(w, New Point(CInt(track.Left) + 1, CInt(track.MidY)))
            Assert.Equal(0.0, slider.Value)
            InputDriver.MoveTo(w, New Point(CInt(track.Right) + 100, CInt(track.MidY)), MouseButtons.Left)
            InputDriver.Release(w, New Point(CInt(track.Right) + 100, CInt(track.MidY)))
            Assert.Equal(100.0, slider.Value)
            Assert.True(sliderChanges >= 2)
            InputDriver.Key(w, Keys.Left)
            Assert.Equal(99.0, slider.Value)

            InputDriver.ClickAt(w, StarCenter(rating, 3, 0.75F))
            Assert.Equal(4.0, rating.Value)
            InputDriver.Key(w, Keys.End)
            Assert.Equal(5.0, rating.Value)
        End Using
    End Sub

    ' The slider snaps to its step and pages by ten steps; a rating press released on another star changes nothing,
    ' and a read-only rating ignores clicks and keys.
    <Fact>
    Public Sub SliderSnapsToStepAndRatingIgnoresCancelledOrReadOnlyInput()
        Using w As New TestWindow()
            Dim slider = w.Window.Controls.AddSlider(0, 100, 0, Sub(s) s.WithStep(5))
            slider.BoundsLogical = New SKRect(20, 60, 420, 100)
            Dim rating = w.Window.Controls.AddRating(2, 5)
            rating.BoundsLogical = New SKRect(20, 140, 320, 210)
            Dim locked = w.Window.Controls.AddRating(1, 5, Sub(r) r.WithReadOnly(True))
            locked.BoundsLogical = New SKRect(20, 240, 320, 310)
            w.Capture().Dispose()

            InputDriver.ClickAt(w, New Point(220, 80))
            Assert.Equal(0.0, slider.Value Mod 5)
            Dim before = slider.Value
            InputDriver.Key(w, Keys.PageUp)
            Assert.Equal(Math.Min(100.0, before + 50), slider.Value)
            InputDriver.Key(w, Keys.Up)
            Assert.Equal(0.0, slider.Value Mod 5)

            InputDriver.Press(w, StarCenter(rating, 4))
            InputDriver.Release(w, StarCenter(rating, 0))
            Assert.Equal(2.0, rating.Value)

            InputDriver.ClickAt(w, StarCenter(locked, 4))
            InputDriver.Key(w, Keys.End)
            Assert.Equal(1.0, locked.Value)
        End Using
    End Sub

    ''' <summary>Centre of a rating's star as last painted, or the point that far across it.</summary>
    Private Shared Function StarCenter(rating As DRAVOLIORating, index As Integer, Optional across As Single = 0.5F) As Point
        Dim rects = CType(GetType(DRAVOLIORating).GetField("_starRects", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(rating), List(Of SKRect))
        Return New Point(CInt(rects(index).Left + rects(index).Width * across), CInt(rects(index).MidY))
    End Function

    ' Each picker opens its popup on a click and takes the user's pick there (a day cell of the calendar
    ' popup; four digits typed into the clock, the fourth committing); the calendar view selects the clicked day
    ' and Right moves on.
    <Fact>
    Public Sub DateRangeAndTimePickersAndCalendarTakeTheUsersChoice()
        Using w As New TestWindow()
            Dim datePicker = w.Window.Controls.AddDatePicker(New Date(2024, 3, 10))
            datePicker.BoundsLogical = New SKRect(20, 60, 260, 96)
            Dim dateChanges As Integer = 0
            AddHandler datePicker.SelectedDateChanged, Sub() dateChanges += 1
            Dim range = w.Window.Controls.AddDateRangePicker(New Date(2024, 3, 1), New Date(2024, 3, 5))
            range.BoundsLogical = New SKRect(20, 140, 520, 176)
            Dim rangeChanges As Integer = 0
            AddHandler range.RangeChanged, Sub() rangeChanges += 1
            Dim time = w.Window.Controls.AddTimePicker(New TimeSpan(9, 0, 0))
            time.BoundsLogical = New SKRect(600, 60, 840, 96)
            Dim calendar = w.Window.Controls.AddCalendarView(New Date(2024, 3, 10), New Date(2024, 3, 1))
            calendar.BoundsLogical = New SKRect(560, 300, 900, 640)
            w.Capture().Dispose()

            InputDriver.Click(w, datePicker)
            InputDriver.Settle(w)
            InputDriver.ClickAt(w, PopupDayCenter(datePicker, New Date(2024, 3, 17)))
            InputDriver.Settle(w)
            Assert.Equal(New Date(2024, 3, 17), datePicker.SelectedDate.GetValueOrDefault())
            Assert.Equal(1, dateChanges)
            Assert.Null(PopupOf(datePicker))

            Dim endPicker = CType(GetType(DRAVOLIODateRangePicker).GetField("_endPicker", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(range), DRAVOLIODatePicker)
            InputDriver.ClickAt(w, New Point(420, 158))
            InputDriver.Settle(w)
            InputDriver.ClickAt(w, PopupDayCenter(endPicker, New Date(2024, 3, 12)))
            InputDriver.Settle(w)
            Assert.Equal(New Date(2024, 3, 1), range.StartDate.GetValueOrDefault())
            Assert.Equal(New Date(2024, 3, 12), range.EndDate.GetValueOrDefault())
            Assert.Equal(1, rangeChanges)

            InputDriver.Click(w, time)
            InputDriver.Settle(w)
            Dim clock = PopupOf(time)
            InputDriver.ClickAt(w, RectCenter(clock, "_lastDisplayRect"))
            InputDriver.Key(w, Keys.D1)
            InputDriver.Key(w, Keys.D4)
            InputDriver.Key(w, Keys.D3)
            InputDriver.Key(w, Keys.D0)
            InputDriver.Settle(w)
            Assert.Equal(New TimeSpan(14, 30, 0), time.SelectedTime.GetValueOrDefault())

            InputDriver.ClickAt(w, DayCenter(calendar, New Date(2024, 3, 20)))
            Assert.Equal(New Date(2024, 3, 20), calendar.SelectedDate.GetValueOrDefault())
            InputDriver.Key(w, Keys.Right)
            Assert.Equal(New Date(2024, 3, 21), calendar.SelectedDate.GetValueOrDefault())
        End Using
    End Sub

    ' A click outside a picker's open popup closes it, and the next click on the picker opens it again.
    <Fact>
    Public Sub PickersReopenAfterAnOutsideClick()
        Using w As New TestWindow()
            Dim datePicker = w.Window.Controls.AddDatePicker(New Date(2024, 3, 10))
            datePicker.BoundsLogical = New SKRect(20, 60, 260, 96)
            Dim time = w.Window.Controls.AddTimePicker(New TimeSpan(9, 0, 0))
            time.BoundsLogical = New SKRect(600, 60, 840, 96)
            w.Capture().Dispose()

            For Each picker As DRAVOLIOControlBase In {datePicker, time}
                InputDriver.Click(w, picker)
                InputDriver.Settle(w)
                Assert.NotNull(PopupOf(picker))
                InputDriver.ClickAt(w, New Point(960, 670))
                InputDriver.Settle(w)
                InputDriver.Click(w, picker)
                InputDriver.Settle(w)
                Assert.NotNull(PopupOf(picker))
                InputDriver.Key(w, Keys.Escape)
                InputDriver.Settle(w)
            Next
        End Using
    End Sub

    ''' <summary>The control shown in a picker's open popup, or Nothing when none is open.</summary>
    Private Shared Function PopupOf(picker As DRAVOLIOControlBase) As DRAVOLIOControlBase
        Dim service = CType(picker.GetType().GetField("_popupService", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(picker), ZenleNor.Components.ListPopup.DropDownService)
        Dim content = TryCast(service.CurrentContent, ZenleNor.FloatRuntime.DRAVOLIOFloatControlsContent)
        If content Is Nothing Then Return Nothing
        Return content.Layer.GetSnapshot().FirstOrDefault()
    End Function

    Private Shared Function RectCenter(owner As Object, fieldName As String) As Point
        Dim r = CType(owner.GetType().GetField(fieldName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), SKRect)
        Return New Point(CInt(r.MidX), CInt(r.MidY))
    End Function

    ''' <summary>Centre of a day cell in a date picker's open calendar popup, as last painted.</summary>
    Private Shared Function PopupDayCenter(picker As DRAVOLIODatePicker, day As Date) As Point
        Dim view = PopupOf(picker)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim cells = CType(view.GetType().GetField("_lastDayCells", flags).GetValue(view), SKRect())
        Dim dates = CType(view.GetType().GetField("_lastDayDates", flags).GetValue(view), DateTime())
        Dim i = Array.IndexOf(dates, day)
        Return New Point(CInt(cells(i).MidX), CInt(cells(i).MidY))
    End Function

    ''' <summary>Centre of a calendar view's day cell as last painted.</summary>
    Private Shared Function DayCenter(calendar As DRAVOLIOCalendarView, day As Date) As Point
        Dim cells = CType(GetType(DRAVOLIOCalendarView).GetField("_cells", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(calendar), IEnumerable)
        For Each cell In cells
            Dim t = cell.GetType()
            If CDate(t.GetField("Value", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(cell)) = day Then
                Dim r = CType(t.GetField("Rect", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(cell), SKRect)
                Return New Point(CInt(r.MidX), CInt(r.MidY))
            End If
        Next
        Throw New InvalidOperationException("day not drawn")
    End Function

    ' Keyboard steps stay inside a picker's limits (Home goes to the minimum, Delete clears); a range end set before
    ' its start pulls the start back; the time picker steps by its minute step and clamps to its range.
    <Fact>
    Public Sub PickersKeepToTheirLimits()
        Using w As New TestWindow()
            Dim datePicker = w.Window.Controls.AddDatePicker(New Date(2024, 3, 18), Sub(d) d.WithDateRange(New Date(2024, 3, 5), New Date(2024, 3, 20)))
            datePicker.BoundsLogical = New SKRect(20, 60, 260, 96)
            Dim range = w.Window.Controls.AddDateRangePicker(New Date(2024, 3, 10), New Date(2024, 3, 15))
            Dim time = w.Window.Controls.AddTimePicker(New TimeSpan(17, 30, 0), Sub(t) t.WithTimeRange(New TimeSpan(8, 0, 0), New TimeSpan(18, 0, 0)).WithMinuteStep(15))
            time.BoundsLogical = New SKRect(600, 60, 840, 96)
            w.Capture().Dispose()

            w.Window.Controls.Focus(datePicker)
            For i = 1 To 5
                InputDriver.Key(w, Keys.Right)
            Next
            Assert.Equal(New Date(2024, 3, 20), datePicker.SelectedDate.GetValueOrDefault())
            InputDriver.Key(w, Keys.Home)
            Assert.Equal(New Date(2024, 3, 5), datePicker.SelectedDate.GetValueOrDefault())
            InputDriver.Key(w, Keys.Delete)
            Assert.False(datePicker.SelectedDate.HasValue)

            range.EndDate = New Date(2024, 3, 1)
            Assert.Equal(New Date(2024, 3, 1), range.StartDate.GetValueOrDefault())
            Assert.Equal(New Date(2024, 3, 1), range.EndDate.GetValueOrDefault())

            w.Window.Controls.Focus(time)
            InputDriver.Key(w, Keys.Up)
            Assert.Equal(New TimeSpan(18, 0, 0), time.SelectedTime.GetValueOrDefault())
            InputDriver.Key(w, Keys.Left)
            Assert.Equal(New TimeSpan(17, 45, 0), time.SelectedTime.GetValueOrDefault())
        End Using
    End Sub
End Class
