' Turns pointer input into color-picker edits. BeginPointer hit-tests a press against a computed
' layout and records the pressed area, then either selects a slot or starts a hue or
' saturation/brightness drag and applies the first value at once. MovePointer keeps feeding
' positions to that drag without hit-testing again, and EndPointer clears the drag and the press.
' All shared state lives in the DRAVOLIOColorPickerState passed in, so a drag exists only between
' a BeginPointer that hit the ring or disc and the next EndPointer on the same state.
Imports SkiaSharp

Namespace ZenleNor.Components
''' <summary>
''' Stateless router that turns pointer down, move and up into changes on DRAVOLIOColorPickerState,
''' hit-testing against a layout from DRAVOLIOColorPickerLayoutEngine. Every entry point does nothing
''' when state is Nothing or the layout is not valid.
''' </summary>
Friend NotInheritable Class DRAVOLIOColorPickerController

    ''' <summary>
    ''' Returns True only for hits this method acts on. A hit on the apply toggle falls to the Else
    ''' branch like a miss, so PressedArea is reset to None and False is returned.
    ''' </summary>
    Friend Function BeginPointer(state As DRAVOLIOColorPickerState, layout As DRAVOLIOColorPickerLayoutEngine.Layout, ptPx As SKPoint) As Boolean
        If state Is Nothing Then Return False
        If Not layout.IsValid Then Return False

        Dim hit As DRAVOLIOColorPickerState.HitArea = HitTest(state, layout, ptPx)
        state.PressedArea = hit

        Select Case hit
            Case DRAVOLIOColorPickerState.HitArea.SaturationBrightness
                state.ActiveDrag = DRAVOLIOColorPickerState.DragMode.SaturationBrightness
                ' The value is applied on press as well as on move, so a click without dragging
                ' still picks the color under the pointer.
                UpdateSV(state, layout, ptPx)
                Return True
            Case DRAVOLIOColorPickerState.HitArea.Hue
                state.ActiveDrag = DRAVOLIOColorPickerState.DragMode.Hue
                UpdateHue(state, layout, ptPx)
                Return True
            Case DRAVOLIOColorPickerState.HitArea.PrimarySlot
                state.ActiveSlot = DRAVOLIOColorPickerSlot.Primary
                Return True
            Case DRAVOLIOColorPickerState.HitArea.SecondarySlot
                state.ActiveSlot = DRAVOLIOColorPickerSlot.Secondary
                Return True
            Case Else
                state.PressedArea = DRAVOLIOColorPickerState.HitArea.None
                Return False
        End Select
    End Function

    ''' <summary>
    ''' There is no hit test here, so once a drag has started, positions outside the ring or disc
    ''' still drive it. UpdateSV clamps them to SVRect, and UpdateHue uses only the angle. Returns
    ''' False when no drag is active, e.g. after a slot press.
    ''' </summary>
    Friend Function MovePointer(state As DRAVOLIOColorPickerState, layout As DRAVOLIOColorPickerLayoutEngine.Layout, ptPx As SKPoint) As Boolean
        If state Is Nothing Then Return False
        If Not layout.IsValid Then Return False

        Select Case state.ActiveDrag
            Case DRAVOLIOColorPickerState.DragMode.Hue
                UpdateHue(state, layout, ptPx)
                Return True
            Case DRAVOLIOColorPickerState.DragMode.SaturationBrightness
                UpdateSV(state, layout, ptPx)
                Return True
            Case Else
                Return False
        End Select
    End Function

    Friend Function EndPointer(state As DRAVOLIOColorPickerState) As Boolean
        If state Is Nothing Then Return False
        ' True only when there was a drag or press to clear, so a release with nothing active
        ' reports no change.
        Dim changed As Boolean = (state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None OrElse state.PressedArea <> DRAVOLIOColorPickerState.HitArea.None)
        state.ActiveDrag = DRAVOLIOColorPickerState.DragMode.None
        state.PressedArea = DRAVOLIOColorPickerState.HitArea.None
        Return changed
    End Function

    ''' <summary>
    ''' The check order sets priority where regions overlap: apply toggle (grown by 4 px), then
    ''' slots, then ring, then disc. With a 100 px SVRect centred in HueRect, the ring accepts
    ''' distances from 47 (50 + 3 - 6) and the disc up to 54, so a point 50 px from the centre
    ''' counts as Hue.
    ''' </summary>
    Friend Function HitTest(state As DRAVOLIOColorPickerState, layout As DRAVOLIOColorPickerLayoutEngine.Layout, ptPx As SKPoint) As DRAVOLIOColorPickerState.HitArea
        If state Is Nothing Then Return DRAVOLIOColorPickerState.HitArea.None
        If Not layout.IsValid Then Return DRAVOLIOColorPickerState.HitArea.None

        If state.ShowApplyColorOption AndAlso Not layout.ApplyColorRect.IsEmpty Then
            If Inflate(layout.ApplyColorRect, 4F).Contains(ptPx.X, ptPx.Y) Then Return DRAVOLIOColorPickerState.HitArea.ApplyToggle
        End If

        If layout.PrimarySlotRect.Contains(ptPx.X, ptPx.Y) Then Return DRAVOLIOColorPickerState.HitArea.PrimarySlot
        If layout.SecondarySlotRect.Contains(ptPx.X, ptPx.Y) Then Return DRAVOLIOColorPickerState.HitArea.SecondarySlot

        If IsInHueRing(layout, ptPx) Then Return DRAVOLIOColorPickerState.HitArea.Hue
        If IsInSVDisc(layout, ptPx) Then Return DRAVOLIOColorPickerState.HitArea.SaturationBrightness

        Return DRAVOLIOColorPickerState.HitArea.None
    End Function

    Private Shared Sub UpdateHue(state As DRAVOLIOColorPickerState, layout As DRAVOLIOColorPickerLayoutEngine.Layout, ptPx As SKPoint)
        If layout.HueRect.Width <= 1F OrElse layout.HueRect.Height <= 1F Then Return
        Dim c As New SKPoint(layout.HueRect.MidX, layout.HueRect.MidY)
        Dim dx As Single = ptPx.X - c.X
        Dim dy As Single = ptPx.Y - c.Y
        ' Atan2 in screen coordinates (Y grows downward) measures clockwise from the +X axis. A
        ' point straight below the centre gives 90, and one straight above gives -90, which the
        ' next step turns into 270.
        Dim angle As Single = CSng(Math.Atan2(dy, dx) * 180.0 / Math.PI)
        If angle < 0F Then angle += 360F
        state.SetActiveHue(ZenleNor.Values.ColorMath.NormalizeHueDegrees(angle))
    End Sub

    Private Shared Sub UpdateSV(state As DRAVOLIOColorPickerState, layout As DRAVOLIOColorPickerLayoutEngine.Layout, ptPx As SKPoint)
        If layout.SVRect.Width <= 0F OrElse layout.SVRect.Height <= 0F Then Return
        ' S grows left to right, and V is inverted so the top edge is full brightness. Example:
        ' SVRect Left 10, Top 20, 100 x 100, pointer (60, 45) gives S 0.5 and V 1 - 0.25 = 0.75.
        ' The corners of the square lie outside the hit disc, so they are reached only by
        ' dragging, through this clamp.
        Dim cx As Single = Clamp(ptPx.X, layout.SVRect.Left, layout.SVRect.Right)
        Dim cy As Single = Clamp(ptPx.Y, layout.SVRect.Top, layout.SVRect.Bottom)
        Dim s As Single = (cx - layout.SVRect.Left) / layout.SVRect.Width
        Dim v As Single = 1F - ((cy - layout.SVRect.Top) / layout.SVRect.Height)
        state.SetActiveSV(ZenleNor.Values.ColorMath.ClampUnit(s), ZenleNor.Values.ColorMath.ClampUnit(v))
    End Sub

    Private Shared Function IsInHueRing(layout As DRAVOLIOColorPickerLayoutEngine.Layout, ptPx As SKPoint) As Boolean
        If layout.HueRect.Width <= 1F OrElse layout.HueRect.Height <= 1F Then Return False
        ' Outer is the hue rect's half-size and inner sits 3 px outside the SV disc. Both bounds
        ' are then widened by 6 px.
        Dim outer As Single = Math.Min(layout.HueRect.Width, layout.HueRect.Height) * 0.5F
        Dim inner As Single = Math.Min(layout.SVRect.Width, layout.SVRect.Height) * 0.5F + 3F
        Dim dx As Single = ptPx.X - layout.HueRect.MidX
        Dim dy As Single = ptPx.Y - layout.HueRect.MidY
        Dim d As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        Return d >= inner - 6F AndAlso d <= outer + 6F
    End Function

    Private Shared Function IsInSVDisc(layout As DRAVOLIOColorPickerLayoutEngine.Layout, ptPx As SKPoint) As Boolean
        If layout.SVRect.Width <= 1F OrElse layout.SVRect.Height <= 1F Then Return False
        ' The circle inscribed in SVRect, plus a 4 px margin.
        Dim r As Single = Math.Min(layout.SVRect.Width, layout.SVRect.Height) * 0.5F
        Dim dx As Single = ptPx.X - layout.SVRect.MidX
        Dim dy As Single = ptPx.Y - layout.SVRect.MidY
        Return CSng(Math.Sqrt(dx * dx + dy * dy)) <= r + 4F
    End Function

    Private Shared Function Inflate(r As SKRect, amount As Single) As SKRect
        ' An empty rectangle is returned unchanged rather than grown into a small hit area.
        If r.IsEmpty Then Return r
        Return New SKRect(r.Left - amount, r.Top - amount, r.Right + amount, r.Bottom + amount)
    End Function

    Private Shared Function Clamp(v As Single, minValue As Single, maxValue As Single) As Single
        If v < minValue Then Return minValue
        If v > maxValue Then Return maxValue
        Return v
    End Function
End Class
End Namespace
