Imports ZenleNor.Components

''' <summary>Data display: charts and legend, metric cards and dashboard grid, kanban, agenda and timeline.</summary>
Public Class DataVisualTests
    ''' <summary>The rectangle holding the pixels of the area that differ between two captures.</summary>
    Private Shared Function Changed(before As Bitmap, after As Bitmap, area As SKRect) As Rectangle
        ' Scans every second row and every second column of the area and grows one rectangle
        ' around each sampled pixel that differs. An empty result means no sampled pixel changed,
        ' so a change that lies only on the skipped rows or columns goes unseen. For example,
        ' differences at (10,20) and (14,24) give X=10, Y=20, Width=5, Height=5.
        Dim result = Rectangle.Empty
        ' CInt rounds the Single edges to the nearest whole pixel, and the loop stops one pixel
        ' short of Bottom and Right, so it never reads past the area.
        For y As Integer = CInt(area.Top) To CInt(area.Bottom) - 1 Step 2
            For x As Integer = CInt(area.Left) To CInt(area.Right) - 1 Step 2
                If before.GetPixel(x, y) <> after.GetPixel(x, y) Then
                    ' The first hit seeds the rectangle because a union with Rectangle.Empty would
                    ' stretch the result back to (0,0).
                    result = If(result.IsEmpty, New Rectangle(x, y, 1, 1), Rectangle.Union(result, New Rectangle(x, y, 1, 1)))
                End If
            Next
        Next
        Return result
    End Function

    <Fact>
    Public Sub ChartsDrawEachKindDifferently()
        Using w As New TestWindow()
            Dim chart = w.Window.Controls.AddChart()
            ' Hash of the chart before any kind or points are set, used as the baseline that no
            ' kind may match.
            Dim empty = DataTests.Hash(DataTests.Place(w, chart))
            ' Each entry switches the same chart to one kind and returns it, so the loop reuses a
            ' single control rather than adding six.
            Dim kinds As New Dictionary(Of String, Func(Of DRAVOLIOChart)) From {
                {"Line", Function() chart.WithLineChart("Sales")},
                {"Bar", Function() chart.WithBarChart("Sales")},
                {"Pie", Function() chart.WithPieChart("Sales")},
                {"Donut", Function() chart.WithDonutChart("Sales")},
                {"Kpi", Function() chart.WithKpiChart("Sales")},
                {"Sparkline", Function() chart.WithSparklineChart("Sales")}}
            ' Seeding the set with the empty chart's hash makes seen.Add fail when a kind matches
            ' the empty chart or any kind already drawn.
            Dim seen As New HashSet(Of Long) From {empty}
            For Each kind In kinds
                ' Drawn twice: the first point's value changes between the others, so the scale stays.
                Dim shots As New List(Of Bitmap)
                ' The two passes differ only in the first value (5, then 7), so whatever changes
                ' between the shots is caused by that one value.
                For Each first In {5, 7}
                    ' Re-selecting the kind and clearing its series before each pass keeps points
                    ' from the previous pass or kind out of the shot.
                    kind.Value.Invoke().ClearSeries()
                    If kind.Key = "Kpi" Then
                        ' Kpi takes a single trend point, so its varied value is first * 20: 100
                        ' on the first pass and 140 on the second.
                        chart.AddTrendPoint("rev", "Revenue", first * 20, 8)
                    Else
                        ' Jan's 5 and 7 both lie between Mar's 3 and Feb's 9, so the lowest and
                        ' highest values are the same in both passes.
                        chart.AddPoint("jan", "Jan", first).AddPoint("feb", "Feb", 9).AddPoint("mar", "Mar", 3)
                    End If
                    shots.Add(DataTests.Place(w, chart))
                Next
                ' Checked after the loop, so it reflects the kind chosen by the last Invoke.
                Assert.Equal(kind.Key, chart.ChartKindName)
                ' Only the first shot is hashed; the second shot is compared by pixels below.
                Assert.True(seen.Add(DataTests.Hash(shots(0))), kind.Key & " drew the same as an earlier chart")
                Dim bounds = chart.BoundsLogical
                ' The changed region is searched only inside the chart's own logical bounds.
                Dim redrawn = Changed(shots(0), shots(1), bounds)
                Assert.False(redrawn.IsEmpty, kind.Key & " ignored the changed value")
                If kind.Key = "Line" OrElse kind.Key = "Bar" OrElse kind.Key = "Sparkline" Then
                    ' For the chart kinds that lay points out left to right, every change must end
                    ' before 60% of the width. With Left 10 and Width 300, redrawn.Right must be
                    ' below 190. Pie, Donut and Kpi only have to change somewhere.
                    Assert.True(redrawn.Right < bounds.Left + bounds.Width * 0.6F, kind.Key & " redrew beyond the first point's part")
                End If
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ChartLegendSelectsItemsByKeyboard()
        Using w As New TestWindow()
            ' The builder adds two items, and the test expects the first one to start selected.
            Dim legend = w.Window.Controls.AddChartLegend("Series", Sub(l)
                                                                        l.AddItem("north", "North", "40%", &HFF2266CCUI)
                                                                        l.AddItem("south", "South", "60%", &HFFCC6622UI)
                                                                    End Sub)
            DataTests.Show(w, legend, 300, 200)
            Assert.Equal("north", legend.SelectedItemKey)
            Dim changes As Integer = 0
            ' Counts SelectedItemChanged events so the test can tell a real change from a key
            ' press that changes nothing.
            AddHandler legend.SelectedItemChanged, Sub(s, e) changes += 1
            w.Window.Controls.Focus(legend)
            DataTests.Key(w, Keys.Down)
            Assert.Equal("south", legend.SelectedItemKey)
            ' Down on the last item keeps South, so changes stays at 1, not 2.
            DataTests.Key(w, Keys.Down)
            Assert.Equal("south", legend.SelectedItemKey)
            Assert.Equal(1, changes)
        End Using
    End Sub

    <Fact>
    Public Sub MetricCardShowsFormattedValueAndDashboardGridNavigates()
        Using w As New TestWindow()
            Dim card = w.Window.Controls.AddMetricCard("Latency", "0")
            DataTests.Place(w, card)
            card.SetMetricValue(1234.5, "ms")
            ' The expected text comes from the same "N0" format call, so the check holds under any
            ' current culture. "N0" drops the decimals and adds group separators.
            Assert.Equal(1234.5.ToString("N0") & " ms", card.ValueText)
            ' Captures taken just before and after SetTrendSamples mean that any difference comes
            ' from the trend line alone.
            Dim before = w.Capture()
            card.SetTrendSamples({1, 4, 2, 6})
            Dim after = w.Capture()
            ' The trend line is drawn in the card's lower half and rises to its last, highest sample.
            Dim b = card.BoundsLogical
            Dim trend = Changed(before, after, b)
            Assert.False(trend.IsEmpty, "the trend line is drawn")
            ' Screen y grows downward, so a Top below MidY means the topmost changed pixel lies in
            ' the card's lower half.
            Assert.True(trend.Top > b.MidY)
            Dim leftQuarter = Changed(before, after, New SKRect(b.Left, b.Top, b.Left + b.Width / 4, b.Bottom))
            Dim rightQuarter = Changed(before, after, New SKRect(b.Right - b.Width / 4, b.Top, b.Right, b.Bottom))
            ' The samples climb from 1 to 6, so the right quarter's highest change sits higher
            ' (smaller y) than the left quarter's. With Width 200 each quarter is 50 pixels wide.
            Assert.True(rightQuarter.Top < leftQuarter.Top, "the line follows the samples")
            ' Removing the card lets the dashboard be placed and navigated on its own.
            w.Window.Controls.Remove(card)

            Dim dash = w.Window.Controls.AddDashboardGrid("Ops", Sub(d)
                                                                     d.AddWidget("cpu", "CPU", "40%")
                                                                     d.AddWidget("mem", "Memory", "3 GB")
                                                                     d.AddWidget("disk", "Disk", "70%")
                                                                 End Sub)
            DataTests.Place(w, dash)
            ' The first widget starts selected; Right moves one widget on, and End jumps to the
            ' last.
            Assert.Equal("cpu", dash.SelectedWidgetKey)
            w.Window.Controls.Focus(dash)
            DataTests.Key(w, Keys.Right)
            Assert.Equal("mem", dash.SelectedWidgetKey)
            DataTests.Key(w, Keys.End)
            Assert.Equal("disk", dash.SelectedWidgetKey)
        End Using
    End Sub

    <Fact>
    Public Sub KanbanBoardMovesADraggedCardBetweenColumns()
        Using w As New TestWindow()
            Dim board = w.Window.Controls.AddKanbanBoard("Sprint", Sub(b)
                                                                       b.AddColumn("todo", "To do").AddColumn("done", "Done")
                                                                       b.AddCard("todo", "c1", "Write spec")
                                                                       b.AddCard("todo", "c2", "Review")
                                                                   End Sub)
            DataTests.Show(w, board)
            Dim moved As Integer = 0
            AddHandler board.CardMoved, Sub(s, e) moved += 1
            ' Reads the private list of card hit rectangles and takes the first entry's Rect. The
            ' asserts below show that this entry belongs to c1.
            Dim first = DirectCast(DataTests.MemberOf(DirectCast(DataTests.MemberOf(board, "_cardHitRects"), IList)(0), "Rect"), SKRect)
            ' Drags from the card's centre to x 520 on the same row; the asserts show that c1
            ' lands in Done.
            DataTests.Drag(w, first.MidX, first.MidY, 520, first.MidY)
            Assert.Equal({"c2"}, board.GetCardKeys("todo"))
            Assert.Equal({"c1"}, board.GetCardKeys("done"))
            Assert.Equal("c1", board.SelectedCardKey)
            ' The drag raises CardMoved exactly once.
            Assert.Equal(1, moved)

            w.Window.Controls.Focus(board)
            ' With c1 selected in Done, Left moves the selection to the To do column, where c2 is
            ' the only card.
            DataTests.Key(w, Keys.Left)
            Assert.Equal("c2", board.SelectedCardKey)
            Assert.True(board.MoveSelectedCardToColumn("done"))
            ' A moved card is appended after the cards already in the target column.
            Assert.Equal({"c1", "c2"}, board.GetCardKeys("done"))
            Assert.Empty(board.GetCardKeys("todo"))
        End Using
    End Sub

    <Fact>
    Public Sub AgendaOrdersEventsAndTimelineSelectsByKeyboard()
        Using w As New TestWindow()
            Dim day As New Date(2024, 3, 4)
            Dim agenda = w.Window.Controls.AddAgendaView("Day", day, Sub(a)
                                                                         ' Lunch is added before Standup so that the order
                                                                         ' check below proves the events are sorted.
                                                                         a.AddEvent("lunch", "Lunch", day.AddHours(12), day.AddHours(13))
                                                                         a.AddEvent("standup", "Standup", day.AddHours(9), day.AddHours(9.25))
                                                                     End Sub)
            DataTests.Show(w, agenda)
            ' Events come back by start time: Standup at 9:00 (9.25 hours is 9:15 for its end)
            ' comes before Lunch at 12:00.
            Assert.Equal({"standup", "lunch"}, agenda.GetEventKeys())
            Assert.True(agenda.SelectEvent("standup"))
            w.Window.Controls.Focus(agenda)
            DataTests.Key(w, Keys.Down)
            Assert.Equal("lunch", agenda.SelectedEventKey)
            ' Right moves the agenda to the following day rather than to another event.
            DataTests.Key(w, Keys.Right)
            Assert.Equal(day.AddDays(1), agenda.Day)
            w.Window.Controls.Remove(agenda)

            Dim timeline = w.Window.Controls.AddTimeline("Deploy", Nothing, Sub(t)
                                                                                t.AddItem("Build", "ok", "09:00")
                                                                                t.AddItem("Test", "ok", "09:10")
                                                                                t.AddItem("Ship", "", "09:30")
                                                                            End Sub)
            DataTests.Show(w, timeline)
            ' The first timeline item starts selected.
            Assert.Equal(0, timeline.SelectedIndex)
            Dim clicked As Integer = 0
            AddHandler timeline.ItemClicked, Sub(s, e) clicked += 1
            w.Window.Controls.Focus(timeline)
            DataTests.Key(w, Keys.End)
            Assert.Equal("Ship", timeline.GetItemTitle(timeline.SelectedIndex))
            ' Enter on the selected item raises ItemClicked once.
            DataTests.Key(w, Keys.Enter)
            Assert.Equal(1, clicked)
        End Using
    End Sub

    <Fact>
    Public Sub KanbanMoveRules()
        Using w As New TestWindow()
            Dim board = w.Window.Controls.AddKanbanBoard("Sprint", Sub(b)
                                                                       b.AddColumn("todo", "To do").AddColumn("done", "Done")
                                                                       b.AddCard("todo", "c1", "One").AddCard("todo", "c2", "Two").AddCard("todo", "c3", "Three")
                                                                   End Sub)
            Dim moved As Integer = 0
            AddHandler board.CardMoved, Sub(s, e) moved += 1
            ' Moving a card to the column it is already in returns True but raises no CardMoved;
            ' an unknown column or an unknown card returns False. So moved is still 0.
            Assert.True(board.MoveCard("c1", "todo"))
            Assert.False(board.MoveCard("c1", "later"))
            Assert.False(board.MoveCard("c9", "done"))
            Assert.Equal(0, moved)

            ' Cards behind a moved one keep answering to their keys.
            Assert.True(board.MoveCard("c1", "done"))
            ' c3 sat behind c1 before c1 moved, and it is still found by its key afterwards.
            Assert.True(board.MoveCard("c3", "done"))
            Assert.Equal({"c2"}, board.GetCardKeys("todo"))
            Assert.Equal({"c1", "c3"}, board.GetCardKeys("done"))
            Assert.True(board.MoveCard("c2", "done"))
            ' Each move appends, so Done's order follows the order of the moves: c1, c3, c2.
            Assert.Equal({"c1", "c3", "c2"}, board.GetCardKeys("done"))
            Assert.Equal(3, moved)
        End Using
    End Sub
End Class
