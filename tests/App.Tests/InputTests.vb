Imports System.Reflection
Imports ZenleNor.Application
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.TextInput

''' <summary>Buttons, checks, choices, combo and list boxes, text boxes, driven through the host's pointer and key routes.</summary>
Public Class InputTests
    ' A press and release on the button raises Click; on the split button's arrow it opens the menu, and the
    ' keyboard then picks a command that reaches the handler with its id.
    <Fact>
    Public Sub ButtonAndSplitButtonRespondToThePointer()
        Using w As New TestWindow()
            Dim clicks As Integer = 0
            Dim b = w.Window.Controls.AddButton("OK", Sub(x) AddHandler x.Click, Sub() clicks += 1)
            b.BoundsLogical = New SKRect(20, 60, 140, 96)
            Dim mainClicks As Integer = 0
            Dim picked As String = Nothing
            Dim split = w.Window.Controls.AddSplitButton("Save", Sub(s) s.WithAction("Save as", "save-as").WithAction("Export", "export").OnCommand(Sub(id) picked = id))
            AddHandler split.Click, Sub() mainClicks += 1
            split.BoundsLogical = New SKRect(200, 60, 380, 102)
            w.Capture().Dispose()

            InputDriver.Click(w, b)
            Assert.Equal(1, clicks)
            InputDriver.ClickAt(w, New Point(230, 81))
            Assert.Equal(1, mainClicks)
            Assert.False(split.IsMenuOpen)
            InputDriver.ClickAt(w, New Point(370, 81))
            InputDriver.Settle(w)
            Assert.True(split.IsMenuOpen)
            ' The pointer rests in the window outside the menu while frames are drawn between the keys.
            Dim resting = Cursor.Position
            Cursor.Position = InputDriver.Surface(w).PointToScreen(New Point(700, 500))
            InputDriver.MoveTo(w, New Point(700, 500))
            TestWindow.Pump()
            For Each k In {Keys.Down, Keys.Down, Keys.Enter}
                InputDriver.Key(w, k)
                TestWindow.Pump()
            Next
            Cursor.Position = resting
            Assert.Equal("export", picked)
            Assert.False(split.IsMenuOpen)
            Assert.Equal(1, mainClicks)
        End Using
    End Sub

    ' A button clicks only when press and release both land on it and it can activate.
    <Fact>
    Public Sub ButtonIgnoresReleaseOutsideAndDisabledOrBusyState()
        Using w As New TestWindow()
            Dim clicks As Integer = 0
            Dim b = w.Window.Controls.AddButton("OK", Sub(x) AddHandler x.Click, Sub() clicks += 1)
            b.BoundsLogical = New SKRect(20, 60, 140, 96)
            w.Capture().Dispose()
            InputDriver.Press(w, New Point(80, 78))
            InputDriver.Release(w, New Point(400, 300))
            Assert.Equal(0, clicks)
            b.Enabled = False
            InputDriver.Click(w, b)
            Assert.Equal(0, clicks)
            b.Enabled = True
            b.DisableWhileBusy = True
            b.SetBusy(True, "Working")
            InputDriver.Click(w, b)
            Assert.Equal(0, clicks)
            b.ClearBusy()
            InputDriver.Click(w, b)
            Assert.Equal(1, clicks)
        End Using
    End Sub

    ' A click on the checkbox toggles it; Space on the focused checkbox toggles it back; a click on the switch
    ' turns it on and the Left arrow forces it off.
    <Fact>
    Public Sub CheckBoxAndToggleSwitchFollowPointerAndKeys()
        Using w As New TestWindow()
            Dim changes As Integer = 0
            Dim cb = w.Window.Controls.AddCheckBox("Remember me", False, Sub(c) AddHandler c.CheckedChanged, Sub() changes += 1)
            cb.BoundsLogical = New SKRect(20, 60, 220, 90)
            Dim sw = w.Window.Controls.AddToggleSwitch("Wi-Fi")
            sw.BoundsLogical = New SKRect(20, 120, 220, 156)
            w.Capture().Dispose()

            InputDriver.ClickAt(w, New Point(30, 75))
            Assert.True(cb.Checked)
            InputDriver.Key(w, Keys.Space)
            Assert.False(cb.Checked)
            Assert.Equal(2, changes)

            InputDriver.ClickAt(w, New Point(40, 138))
            Assert.True(sw.Checked)
            InputDriver.Key(w, Keys.Right)
            Assert.True(sw.Checked)
            InputDriver.Key(w, Keys.Left)
            Assert.False(sw.Checked)
        End Using
    End Sub

    ' Escape between press and release cancels the checkbox's pending toggle.
    <Fact>
    Public Sub CheckBoxEscapeCancelsAPendingPress()
        Using w As New TestWindow()
            Dim cb = w.Window.Controls.AddCheckBox("Remember me")
            cb.BoundsLogical = New SKRect(20, 60, 220, 90)
            w.Capture().Dispose()
            InputDriver.Press(w, New Point(30, 75))
            InputDriver.Key(w, Keys.Escape)
            InputDriver.Release(w, New Point(30, 75))
            Assert.False(cb.Checked)
        End Using
    End Sub

    ' Radios of one group exclude each other (another group keeps its own), arrow keys move the check; a
    ' segment click reports old and new index; a click on a selector row selects that entry.
    <Fact>
    Public Sub RadioSegmentedAndSelectorListSelectByPointer()
        Using w As New TestWindow()
            Dim a = w.Window.Controls.AddRadioButton("Small", "size", True)
            Dim b = w.Window.Controls.AddRadioButton("Large", "size")
            Dim other = w.Window.Controls.AddRadioButton("Red", "colour", True)
            a.BoundsLogical = New SKRect(20, 60, 200, 90)
            b.BoundsLogical = New SKRect(20, 100, 200, 130)
            other.BoundsLogical = New SKRect(20, 140, 200, 170)
            Dim seg = w.Window.Controls.AddSegmentedControl({New DRAVOLIOSegmentEntry("day", "Day"), New DRAVOLIOSegmentEntry("week", "Week"), New DRAVOLIOSegmentEntry("month", "Month")})
            seg.BoundsLogical = New SKRect(300, 60, 600, 96)
            Dim change As DRAVOLIOSegmentedControlSelectionChangedEventArgs = Nothing
            AddHandler seg.SelectionChanged, Sub(s, e) change = e
            Dim sel = w.Window.Controls.AddSelectorItemList({New DRAVOLIOSelectorItemEntry("inbox", "Inbox", 3, Nothing, SKColors.Blue), New DRAVOLIOSelectorItemEntry("sent", "Sent", 0, Nothing, SKColors.Green)})
            sel.BoundsLogical = New SKRect(300, 140, 600, 400)
            w.Capture().Dispose()

            InputDriver.ClickAt(w, New Point(30, 115))
            Assert.True(b.Checked)
            Assert.False(a.Checked)
            Assert.True(other.Checked)
            InputDriver.Key(w, Keys.Down)
            Assert.True(a.Checked)
            Assert.False(b.Checked)

            InputDriver.ClickAt(w, New Point(550, 78))
            Assert.Equal(2, seg.SelectedIndex)
            Assert.Equal("month", seg.SelectedId)
            Assert.Equal(0, change.OldIndex)
            Assert.Equal(2, change.NewIndex)

            sel.ClearSelection()
            Dim selChanged As Integer = 0
            AddHandler sel.SelectionChanged, Sub() selChanged += 1
            w.Capture().Dispose()
            InputDriver.ClickAt(w, New Point(450, 170))
            Assert.Equal("inbox", sel.SelectedId)
            Assert.True(selChanged > 0)
        End Using
    End Sub

    ' A segmented control needs two distinct segments; a rejected list leaves the current ones in place.
    <Fact>
    Public Sub SegmentedControlRejectsTooFewOrDuplicateSegments()
        Using w As New TestWindow()
            Dim seg = w.Window.Controls.AddSegmentedControl(Nothing, Sub(s) s.WithSegments("List", "Grid"))
            Assert.Throws(Of ArgumentException)(Sub() seg.WithSegments("Only"))
            Assert.Throws(Of ArgumentException)(Sub() seg.WithSegments({New DRAVOLIOSegmentEntry("a", "A"), New DRAVOLIOSegmentEntry("A", "B")}))
            Assert.Equal(2, seg.Segments.Count)
            Assert.Equal("grid", seg.Segments(1).Id)
        End Using
    End Sub

    ' A click opens the combo's drop-down list and a click on its second row selects it; a click on a list
    ' box row selects that row and Down moves to the next.
    <Fact>
    Public Sub ComboBoxAndListBoxSelectByPointer()
        Using w As New TestWindow()
            Dim combo = w.Window.Controls.AddComboBox({"Red", "Green", "Blue"}, 0)
            combo.BoundsLogical = New SKRect(20, 60, 240, 96)
            Dim comboChanges As Integer = 0
            AddHandler combo.SelectionChanged, Sub() comboChanges += 1
            Dim list = w.Window.Controls.AddListBox({"One", "Two", "Three", "Four"})
            list.BoundsLogical = New SKRect(400, 60, 640, 360)
            Dim picked As String = Nothing
            AddHandler list.SelectionChanged, Sub() picked = list.SelectedText
            w.Capture().Dispose()

            InputDriver.ClickAt(w, New Point(130, 78))
            InputDriver.Settle(w)
            InputDriver.ClickAt(w, New Point(130, 96 + 62))
            Assert.Equal(1, combo.SelectedIndex)
            Assert.Equal("Green", combo.SelectedText)
            Assert.Equal(1, comboChanges)

            InputDriver.ClickAt(w, New Point(500, 60 + 58))
            Assert.Equal("Two", picked)
            InputDriver.Key(w, Keys.Down)
            Assert.Equal(2, list.SelectedIndex)
            Assert.Equal("Three", picked)
        End Using
    End Sub

    ' A list row is chosen only when press and release hit the same row; Escape clears the selection.
    <Fact>
    Public Sub ListBoxCancelsADragOffTheRowAndEscapeClears()
        Using w As New TestWindow()
            Dim list = w.Window.Controls.AddListBox({"One", "Two", "Three", "Four"})
            list.BoundsLogical = New SKRect(400, 60, 640, 360)
            w.Capture().Dispose()
            InputDriver.Press(w, New Point(500, 60 + 58))
            InputDriver.Release(w, New Point(500, 60 + 200))
            Assert.Equal(-1, list.SelectedIndex)
            InputDriver.Key(w, Keys.End)
            Assert.Equal(3, list.SelectedIndex)
            InputDriver.Key(w, Keys.Escape)
            Assert.Equal(-1, list.SelectedIndex)
        End Using
    End Sub

    ' Typed characters land at the caret; arrows move it, Shift+Home selects, Ctrl+C/V copy and paste through
    ' the SDK's clipboard route (the WinForms clipboard, which works in-process under Mono/X11), Ctrl+Z undoes; the
    ' multi-line box takes Enter as a line break and Up moves a line; the password box keeps its text from Ctrl+C
    ' and its eye button reveals it.
    <Fact>
    Public Sub TextBoxesEditWithCaretSelectionUndoAndClipboard()
        Using w As New TestWindow()
            Dim tb = w.Window.Controls.AddTextBox()
            tb.BoundsLogical = New SKRect(20, 60, 320, 96)
            Dim ml = w.Window.Controls.AddMultilineTextBox()
            ml.BoundsLogical = New SKRect(20, 120, 320, 260)
            Dim pw = w.Window.Controls.AddPasswordTextBox()
            pw.BoundsLogical = New SKRect(20, 300, 320, 336)
            w.Capture().Dispose()

            InputDriver.Click(w, tb)
            InputDriver.Type(w, "hello world")
            Assert.Equal("hello world", tb.Text)
            InputDriver.Key(w, Keys.Left)
            Assert.Equal(10, tb.CaretIndex)
            InputDriver.Chord(w, Keys.Shift, Keys.Home)
            Assert.Equal("hello worl", tb.SelectedText)
            InputDriver.Chord(w, Keys.Control, Keys.C)
            Assert.Equal("hello worl", Clipboard.GetText())
            InputDriver.Key(w, Keys.End)
            InputDriver.Chord(w, Keys.Control, Keys.V)
            Assert.Equal("hello worldhello worl", tb.Text)
            InputDriver.Chord(w, Keys.Control, Keys.Z)
            Assert.Equal("hello world", tb.Text)

            InputDriver.Click(w, ml)
            InputDriver.Type(w, "ab")
            InputDriver.Key(w, Keys.Enter)
            InputDriver.Type(w, "cd")
            Assert.Equal("ab" & vbLf & "cd", ml.Text)
            InputDriver.Key(w, Keys.Up)
            Assert.True(ml.CaretIndex <= 2)

            InputDriver.Click(w, pw)
            InputDriver.Type(w, "s3cret")
            Assert.Equal("s3cret", pw.Text)
            InputDriver.Chord(w, Keys.Control, Keys.A)
            InputDriver.Chord(w, Keys.Control, Keys.C)
            Assert.Equal("hello worl", Clipboard.GetText())
            Assert.False(pw.PasswordVisible)
            InputDriver.ClickAt(w, New Point(306, 318))
            Assert.True(pw.PasswordVisible)
        End Using
    End Sub

    ' A read-only box refuses typing, Backspace and paste but still copies; MaxLength cuts typed and pasted text;
    ' the password box swallows Ctrl+X so the text stays.
    <Fact>
    Public Sub TextBoxHonoursReadOnlyMaxLengthAndPasswordCut()
        Using w As New TestWindow()
            Dim ro = w.Window.Controls.AddTextBox("fixed", Sub(t) t.AsReadOnly())
            ro.BoundsLogical = New SKRect(20, 60, 320, 96)
            Dim lim = w.Window.Controls.AddTextBox(Nothing, Sub(t) t.WithMaxLength(4))
            lim.BoundsLogical = New SKRect(20, 120, 320, 156)
            Dim pw = w.Window.Controls.AddPasswordTextBox("secret")
            pw.BoundsLogical = New SKRect(20, 180, 320, 216)
            w.Capture().Dispose()

            InputDriver.Click(w, ro)
            InputDriver.Type(w, "x")
            InputDriver.Key(w, Keys.Back)
            InputDriver.Chord(w, Keys.Control, Keys.A)
            InputDriver.Chord(w, Keys.Control, Keys.C)
            Assert.Equal("fixed", Clipboard.GetText())
            InputDriver.Chord(w, Keys.Control, Keys.V)
            Assert.Equal("fixed", ro.Text)

            InputDriver.Click(w, lim)
            InputDriver.Type(w, "abcdef")
            Assert.Equal("abcd", lim.Text)
            InputDriver.Key(w, Keys.Back)
            InputDriver.Key(w, Keys.Back)
            InputDriver.Chord(w, Keys.Control, Keys.V)
            Assert.Equal("abfi", lim.Text)

            InputDriver.Click(w, pw)
            InputDriver.Chord(w, Keys.Control, Keys.A)
            InputDriver.Chord(w, Keys.Control, Keys.X)
            Assert.Equal("secret", pw.Text)
        End Using
    End Sub

    ' After a drag selection is released, Shift+Left shrinks it from the caret's end and keeps the far end.
    <Fact>
    Public Sub ShiftArrowAfterADragShrinksTheSelectionFromTheCaret()
        Using w As New TestWindow()
            Dim tb = w.Window.Controls.AddTextBox()
            tb.BoundsLogical = New SKRect(20, 60, 320, 96)
            w.Capture().Dispose()
            InputDriver.Click(w, tb)
            InputDriver.Type(w, "hello world")
            InputDriver.Press(w, New Point(22, 78))
            InputDriver.MoveTo(w, New Point(200, 78), MouseButtons.Left)
            InputDriver.MoveTo(w, New Point(315, 78), MouseButtons.Left)
            InputDriver.Release(w, New Point(315, 78))
            Assert.Equal("hello world", tb.SelectedText)
            InputDriver.Chord(w, Keys.Shift, Keys.Left)
            Assert.Equal("hello worl", tb.SelectedText)
        End Using
    End Sub

    ' A selection length past the text, such as Integer.MaxValue for "to the end", is cut to the text.
    <Fact>
    Public Sub SelectionLengthPastTheEndSelectsToTheEnd()
        Using w As New TestWindow()
            Dim tb = w.Window.Controls.AddTextBox("hello world")
            tb.BoundsLogical = New SKRect(20, 60, 320, 96)
            w.Capture().Dispose()
            tb.SelectionStart = 6
            tb.SelectionLength = Integer.MaxValue
            Assert.Equal("world", tb.SelectedText)
        End Using
    End Sub
End Class

''' <summary>Drives the SDK surface the way a user does: WinForms mouse and key events on the host control.</summary>
Friend Module InputDriver
    Friend Function Surface(w As TestWindow) As Control
        Return TestWindow.FindSurface(w.Form)
    End Function


    Private Sub Raise(w As TestWindow, name As String, e As EventArgs)
        TestWindow.RaiseOnSurface(w.Form, name, e)
    End Sub

    Friend Function CenterOf(w As TestWindow, control As DRAVOLIOControlBase) As Point
        Dim r = w.Window.Geometry.ControlHitBoundsPx(control)
        Return New Point(CInt(r.MidX), CInt(r.MidY))
    End Function

    Friend Sub MoveTo(w As TestWindow, p As Point, Optional buttons As MouseButtons = MouseButtons.None)
        Raise(w, "OnMouseMove", New MouseEventArgs(buttons, 0, p.X, p.Y, 0))
    End Sub

    Friend Sub Press(w As TestWindow, p As Point, Optional button As MouseButtons = MouseButtons.Left)
        MoveTo(w, p)
        Raise(w, "OnMouseDown", New MouseEventArgs(button, 1, p.X, p.Y, 0))
    End Sub

    Friend Sub Release(w As TestWindow, p As Point, Optional button As MouseButtons = MouseButtons.Left)
        Raise(w, "OnMouseUp", New MouseEventArgs(button, 1, p.X, p.Y, 0))
        TestWindow.Pump()
    End Sub

    Friend Sub ClickAt(w As TestWindow, p As Point, Optional button As MouseButtons = MouseButtons.Left)
        Press(w, p, button)
        Release(w, p, button)
    End Sub

    Friend Sub Click(w As TestWindow, control As DRAVOLIOControlBase)
        ClickAt(w, CenterOf(w, control))
    End Sub

    ''' <summary>Lets open/close animations run their frames (about 0.4 s of paints and messages).</summary>
    Friend Sub Settle(w As TestWindow, Optional milliseconds As Integer = 400)
        Dim until = DateTime.UtcNow.AddMilliseconds(milliseconds)
        Do
            w.Window.RefreshNow()
            TestWindow.Pump()
            Threading.Thread.Sleep(15)
        Loop While DateTime.UtcNow < until
    End Sub

    Friend Sub Key(w As TestWindow, keyData As Keys)
        Raise(w, "OnKeyDown", New KeyEventArgs(keyData))
        Raise(w, "OnKeyUp", New KeyEventArgs(keyData))
    End Sub

    ''' <summary>Holds modifier keys (Shift, Control) in the windowing layer's keyboard state while the action runs, as
    ''' a user holding them would; the SDK reads them through Control.ModifierKeys.</summary>
    Friend Sub Holding(modifiers As Keys, action As Action)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance
        Dim x11 = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUIX11")
        Dim keyboardField = x11.GetField("Keyboard", flags)
        Dim driver As Object = Nothing
        If Not keyboardField.IsStatic Then driver = x11.GetField("Instance", flags).GetValue(Nothing)
        Dim keyboard = keyboardField.GetValue(driver)
        Dim table = CType(keyboard.GetType().GetField("key_state_table", flags).GetValue(keyboard), Byte())
        Dim codes As New List(Of Integer)()
        If (modifiers And Keys.Shift) = Keys.Shift Then codes.Add(&H10)
        If (modifiers And Keys.Control) = Keys.Control Then codes.Add(&H11)
        For Each c In codes
            table(c) = table(c) Or CByte(&H80)
        Next
        Try
            action()
        Finally
            For Each c In codes
                table(c) = table(c) And CByte(&H7F)
            Next
        End Try
    End Sub

    Friend Sub Chord(w As TestWindow, modifiers As Keys, keyData As Keys)
        Holding(modifiers, Sub() Key(w, keyData Or modifiers))
    End Sub

    Friend Sub Type(w As TestWindow, text As String)
        For Each ch In text
            Raise(w, "OnKeyPress", New KeyPressEventArgs(ch))
        Next
    End Sub
End Module
