Imports System.Reflection
Imports ZenleNor.Application
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.TextInput

''' <summary>Colour picker, property grid, validation display and summary, data-entry form, common controls beside a chart.</summary>
Public Class InputFormTests
    ' A click on the hue ring below its centre turns red to hue 90; dragging in the saturation/brightness
    ' disc down to its bottom takes the colour to black, with editing start/end and a final (non-preview) change;
    ' a click on the secondary slot makes it the active one.
    <Fact>
    Public Sub ColorPickerFollowsHueRingDiscDragAndSlotClicks()
        Using w As New TestWindow()
            Dim picker = w.Window.Controls.AddColorPicker(Sub(c) c.WithColors(New SKColor(255, 0, 0), New SKColor(0, 0, 255)))
            picker.BoundsLogical = New SKRect(20, 60, 340, 420)
            Dim started As Integer = 0, ended As Integer = 0
            Dim last As DRAVOLIOColorPickerColorChangedEventArgs = Nothing
            AddHandler picker.EditingStarted, Sub() started += 1
            AddHandler picker.EditingEnded, Sub() ended += 1
            AddHandler picker.ColorChanged, Sub(s, e) last = e
            w.Capture().Dispose()
            Dim layout = CType(GetType(DRAVOLIOColorPicker).GetField("_lastLayout", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(picker), DRAVOLIOColorPickerLayoutEngine.Layout)
            Dim ringRadius = (Math.Min(layout.HueRect.Width, layout.HueRect.Height) + Math.Min(layout.SVRect.Width, layout.SVRect.Height)) / 4.0F + 1.5F

            InputDriver.ClickAt(w, New Point(CInt(layout.HueRect.MidX), CInt(layout.HueRect.MidY + ringRadius)))
            Assert.Equal(CByte(255), picker.PrimaryColor.Green)
            Assert.Equal(CByte(0), picker.PrimaryColor.Blue)
            Assert.InRange(CInt(picker.PrimaryColor.Red), 118, 138)

            InputDriver.Press(w, New Point(CInt(layout.SVRect.MidX), CInt(layout.SVRect.MidY)))
            InputDriver.MoveTo(w, New Point(CInt(layout.SVRect.MidX), CInt(layout.SVRect.Bottom + 30)), MouseButtons.Left)
            InputDriver.Release(w, New Point(CInt(layout.SVRect.MidX), CInt(layout.SVRect.Bottom + 30)))
            Assert.True(picker.PrimaryColor.Red <= 2 AndAlso picker.PrimaryColor.Green <= 2 AndAlso picker.PrimaryColor.Blue <= 2)
            Assert.Equal(2, started)
            Assert.Equal(2, ended)
            Assert.False(last.IsLivePreview)

            InputDriver.ClickAt(w, New Point(CInt(layout.SecondarySlotRect.MidX), CInt(layout.SecondarySlotRect.MidY)))
            Assert.Equal(DRAVOLIOColorPickerSlot.Secondary, picker.ActiveSlot)
            Assert.Equal(New SKColor(0, 0, 255), picker.SecondaryColor)
        End Using
    End Sub

    ''' <summary>An ordinary object for the property grid to edit by reflection.</summary>
    Public Class Person
        <ComponentModel.Category("General")> Public Property Name As String = "Ada"
        <ComponentModel.Category("Details")> Public Property Age As Integer = 36
        <ComponentModel.Category("General")> Public Property Active As Boolean
        <ComponentModel.Category("Details")> Public ReadOnly Property Id As Integer = 7
    End Class

    ' The grid lists the object's public properties under one header per category; a text edit writes the
    ' parsed value into the object and reports the change; Space on the selected boolean row toggles it in the object.
    <Fact>
    Public Sub PropertyGridEditsTheObjectByReflection()
        Using w As New TestWindow()
            Dim person As New Person()
            Dim grid = w.Window.Controls.AddPropertyGrid(person)
            w.Window.Controls.LayoutPage(Sub(p) p.FullWidth(grid))
            Dim changes As Integer = 0
            AddHandler grid.PropertyValueChanged, Sub() changes += 1
            w.Capture().Dispose()

            Assert.Equal(4, grid.PropertyCount)
            Dim rows = CType(GetType(DRAVOLIOPropertyGrid).GetField("_lastRows", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(grid), IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow))
            Assert.Equal({"Details", "Age", "Id", "General", "Active", "Name"}, rows.Select(Function(r) If(r.IsCategory, r.Category, r.Name)))
            Assert.True(grid.TrySetValueText("Age", " 42 "))
            Assert.Equal(42, person.Age)
            Assert.Equal(1, changes)

            InputDriver.Click(w, grid)
            Assert.True(grid.SelectProperty("Active"))
            InputDriver.Key(w, Keys.Space)
            Assert.True(person.Active)
            Assert.Equal("Active", grid.SelectedPropertyName)
            Assert.Equal(2, changes)
        End Using
    End Sub

    ' Text that does not parse, and a read-only property, leave the object unchanged and raise nothing.
    <Fact>
    Public Sub PropertyGridRefusesBadTextAndReadOnlyProperties()
        Using w As New TestWindow()
            Dim person As New Person()
            Dim grid = w.Window.Controls.AddPropertyGrid(person)
            Dim changes As Integer = 0
            AddHandler grid.PropertyValueChanged, Sub() changes += 1
            Assert.False(grid.TrySetValueText("Age", "forty"))
            Assert.False(grid.TrySetValueText("Id", "9"))
            Assert.False(grid.TrySetValue("Missing", 1))
            Assert.Equal(36, person.Age)
            Assert.Equal(7, person.Id)
            Assert.Equal(0, changes)
        End Using
    End Sub

    ' A field's validation state and a validation message are drawn in the state's colours (an error in
    ' red where a success was green); the summary counts errors and warnings, lists each message in its state's
    ' colour in the order added, reports each change, and once focused (it never takes focus from a click) its
    ' message list follows Down and End.
    <Fact>
    Public Sub ValidationIsDisplayedAndSummarised()
        Using w As New TestWindow()
            Dim field = w.Window.Controls.AddTextBox("not-an-email")
            Dim message = w.Window.Controls.AddValidationMessage("Enter a valid e-mail address.", DRAVOLIOTextValidationState.Success)
            Dim summary = w.Window.Controls.AddFormValidationSummary("Please fix")
            w.Window.Controls.LayoutPage(Sub(p) p.FullWidth(field).FullWidth(message).FullWidth(summary))
            Dim summaryChanges As Integer = 0
            AddHandler summary.FormValidationSummaryChanged, Sub() summaryChanges += 1

            Dim before = w.Capture()
            field.SetValidation(DRAVOLIOTextValidationState.Error, "Enter a valid e-mail address.")
            message.State = DRAVOLIOTextValidationState.Error
            Dim after = w.Capture()
            Dim fieldPx = w.Window.Geometry.ControlVisualBoundsPx(field)
            Dim messagePx = w.Window.Geometry.ControlVisualBoundsPx(message)
            Assert.Equal(0, Hued(before, fieldPx, "red"))
            Assert.True(Hued(after, fieldPx, "red") > 20)
            Assert.True(Hued(before, messagePx, "green") > 20)
            Assert.Equal(0, Hued(before, messagePx, "red"))
            Assert.True(Hued(after, messagePx, "red") > 20)
            Assert.Equal(0, Hued(after, messagePx, "green"))
            Assert.Equal(DRAVOLIOTextValidationState.Error, field.ValidationState)
            Assert.Equal("Enter a valid e-mail address.", field.ValidationMessage)

            summary.AddMessage("E-mail", "Enter a valid e-mail address.")
            summary.AddMessage("Name", "Required.")
            summary.AddMessage("Phone", "Looks short.", DRAVOLIOTextValidationState.Warning)
            summary.AddMessage("Zip", "Required.")
            summary.AddMessage("City", "Unknown city.", DRAVOLIOTextValidationState.Warning)
            Assert.Equal(5, summary.MessageCount)
            Assert.Equal(3, summary.ErrorCount)
            Assert.Equal(2, summary.WarningCount)
            Assert.Equal("3 errors / 2 warnings", summary.SummaryText)
            Assert.Equal(5, summaryChanges)
            ' The field labels of the rows that fit, top to bottom.
            Dim summaryPx = w.Window.Geometry.ControlVisualBoundsPx(summary)
            Assert.Equal({"red", "red", "amber", "red"}, HueBands(w.Capture(), New SKRect(summaryPx.Left + 20, summaryPx.Top, summaryPx.Left + 100, summaryPx.Bottom)))

            w.Window.Controls.Focus(summary)
            InputDriver.Key(w, Keys.Down)
            InputDriver.Key(w, Keys.Down)
            Assert.Equal(2, summary.SelectedMessageIndex)
            InputDriver.Key(w, Keys.End)
            Assert.Equal(4, summary.SelectedMessageIndex)
        End Using
    End Sub

    ''' <summary>The validation state colour a pixel is drawn in: danger red, warning amber, success green, or Nothing.</summary>
    Private Shared Function StateHue(c As Color) As String
        Dim r = CInt(c.R), g = CInt(c.G), b = CInt(c.B)
        If r - g > 45 AndAlso Math.Abs(g - b) < 30 Then Return "red"
        If r - b > 60 AndAlso g - b > 40 Then Return "amber"
        If g - r > 40 Then Return "green"
        Return Nothing
    End Function

    ''' <summary>Pixels of a capture inside a rectangle drawn in the given state colour.</summary>
    Private Shared Function Hued(bmp As Bitmap, area As SKRect, hue As String) As Integer
        Dim n As Integer = 0
        For y = CInt(area.Top) To CInt(area.Bottom) - 1
            For x = CInt(area.Left) To CInt(area.Right) - 1
                If StateHue(bmp.GetPixel(x, y)) = hue Then n += 1
            Next
        Next
        Return n
    End Function

    ''' <summary>State colours of the lines of coloured text in a strip of a capture, top to bottom; rules of a row or
    ''' two (a selection outline) are left out.</summary>
    Private Shared Function HueBands(bmp As Bitmap, area As SKRect) As List(Of String)
        Dim bands As New List(Of String)()
        Dim hue As String = Nothing
        Dim rows As Integer = 0
        For y = CInt(area.Top) To CInt(area.Bottom)
            Dim line = If(y < CInt(area.Bottom), Enumerable.Range(CInt(area.Left), CInt(area.Width)).Select(Function(x) StateHue(bmp.GetPixel(x, y))).FirstOrDefault(Function(h) h IsNot Nothing), Nothing)
            If line <> hue Then
                If hue IsNot Nothing AndAlso rows > 3 Then bands.Add(hue)
                hue = line
                rows = 0
            End If
            rows += 1
        Next
        Return bands
    End Function

    ' A passive summary ignores navigation keys; clearing empties it and reports once, and clearing again is silent.
    <Fact>
    Public Sub PassiveSummaryIgnoresKeysAndClearReportsOnce()
        Using w As New TestWindow()
            Dim summary = w.Window.Controls.AddFormValidationSummary("Please fix", Sub(s) s.AsPassiveInformation())
            summary.BoundsLogical = New SKRect(400, 60, 800, 400)
            For i = 1 To 6
                summary.AddMessage("Field " & i, "Required.")
            Next
            w.Capture().Dispose()
            w.Window.Controls.Focus(summary)
            InputDriver.Key(w, Keys.End)
            Assert.Equal(-1, summary.SelectedMessageIndex)
            Dim changes As Integer = 0
            AddHandler summary.FormValidationSummaryChanged, Sub() changes += 1
            summary.ClearMessages()
            summary.ClearMessages()
            Assert.Equal(0, summary.MessageCount)
            Assert.Equal(1, changes)
        End Using
    End Sub

    ' A form built with DRAVOLIOFormBuilder shows its fields with their values (a toggle as On/Off); a click
    ' on a row and Down move the highlighted field, which shows on the rendered surface.
    <Fact>
    Public Sub DataFormShowsBuiltFieldsAndMovesFocusByPointerAndKeys()
        Using w As New TestWindow()
            Dim form = w.Window.Controls.AddDataForm(Sub(b) b.AddText("Name", "Ada Lovelace", required:=True).AddToggle("Newsletter", True).AddDate("Born", "1815-12-10").AddSelection("Country", "United Kingdom"),
                                                     Sub(f) f.WithTitle("Profile"))
            form.BoundsLogical = New SKRect(20, 60, 620, 560)
            Assert.Equal(4, form.FieldCount)
            Assert.Equal("Newsletter", form.GetFieldLabel(1))
            Assert.Equal("On", form.GetFieldValue(1))
            Assert.Equal("1815-12-10", form.GetFieldValue(2))

            Dim before = w.Capture()
            Dim rows = CType(GetType(DRAVOLIODataForm).GetField("_lastFieldRects", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), SKRect())
            Assert.Equal(4, rows.Length)
            InputDriver.ClickAt(w, New Point(CInt(rows(1).MidX), CInt(rows(1).MidY)))
            Dim clicked = w.Capture()
            Assert.True(Changed(before, clicked, rows(1)) > 0)
            Assert.Equal(0, Changed(before, clicked, rows(3)))
            InputDriver.Key(w, Keys.Down)
            InputDriver.Key(w, Keys.Down)
            Dim moved = w.Capture()
            Assert.True(Changed(clicked, moved, rows(3)) > 0)
        End Using
    End Sub

    ' Setting fields from a builder replaces the old ones and reports it; a required text field starts as Required;
    ' a builder keeps at most 80 fields.
    <Fact>
    Public Sub FormBuilderReplacesFieldsAndCapsTheirNumber()
        Using w As New TestWindow()
            Dim form = w.Window.Controls.AddDataForm(Sub(b) b.AddText("Old", "x"))
            Dim changes As Integer = 0
            AddHandler form.FieldsChanged, Sub() changes += 1
            Dim builder As New DRAVOLIOFormBuilder()
            For i = 1 To 85
                builder.AddText("Field " & i, "v" & i, required:=(i = 1))
            Next
            Assert.Equal(80, builder.FieldCount)
            builder.ApplyTo(form)
            Assert.Equal(80, form.FieldCount)
            Assert.Equal("Field 1", form.GetFieldLabel(0))
            Assert.Equal(1, changes)
            form.AddField("Extra", "y")
            Assert.Equal(80, form.FieldCount)
            Assert.Equal(1, changes)
        End Using
    End Sub

    ' A button, a checkbox, a combo box, a text box and a chart on a window made by DRAVOLIOApplication
    ' render a frame without an exception.
    <Fact>
    Public Sub CommonControlsAndAChartRenderAFrame()
        Using w As New TestWindow()
            w.Window.Controls.AddButton("OK").BoundsLogical = New SKRect(20, 20, 140, 56)
            w.Window.Controls.AddCheckBox("Remember me", True).BoundsLogical = New SKRect(20, 70, 220, 100)
            w.Window.Controls.AddComboBox({"Red", "Green"}, 0).BoundsLogical = New SKRect(20, 110, 240, 146)
            w.Window.Controls.AddTextBox("hello").BoundsLogical = New SKRect(20, 160, 320, 196)
            w.Window.Controls.AddChart().BoundsLogical = New SKRect(360, 20, 960, 420)
            Using frame = w.Capture()
                Assert.Equal(w.Window.SurfaceSizePx.Width, frame.Width)
            End Using
        End Using
    End Sub

    ''' <summary>Number of pixels (every second one in each direction) that differ between two captures in a rectangle.</summary>
    Private Shared Function Changed(a As Bitmap, b As Bitmap, r As SKRect) As Integer
        Dim n As Integer = 0
        For y = Math.Max(0, CInt(r.Top)) To Math.Min(a.Height, CInt(r.Bottom)) - 1 Step 2
            For x = Math.Max(0, CInt(r.Left)) To Math.Min(a.Width, CInt(r.Right)) - 1 Step 2
                If a.GetPixel(x, y).ToArgb() <> b.GetPixel(x, y).ToArgb() Then n += 1
            Next
        Next
        Return n
    End Function
End Class
