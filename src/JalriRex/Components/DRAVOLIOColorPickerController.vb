' Turns pointer positions into picker state changes using the geometry of the most recent layout.
' BeginPointer hit-tests a press to start a saturation/brightness drag, a hue drag or a slot
' switch, recording any drag mode in the state; MovePointer keeps updating the matching value
' while that mode is set; EndPointer clears it. The owning control relies on the Boolean results
' to decide which events to raise.
Imports SkiaSharp

Namespace JalriRex.Components
    Friend NotInheritable Class DRAVOLIOColorPickerController

        Friend Function BeginPointer(state As DRAVOLIOColorPickerState,
                                     layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                     ptPx As SKPoint) As Boolean
            If state Is Nothing Then Return False
            ' An invalid layout, from too small a size or no paint yet, makes every press a miss.
            If Not layout.IsValid Then Return False

            ' The color areas get a small margin, 3 px for the square and 4 px for the hue bar, so
            ' a press just outside still starts a drag and is then clamped onto the area. The
            ' square is tested first, so it wins where the grown areas overlap.
            Dim svRect As SKRect = Inflate(layout.SVRect, 3.0F)
            Dim hueRect As SKRect = Inflate(layout.HueRect, 4.0F)

            If svRect.Contains(ptPx.X, ptPx.Y) Then
                state.ActiveDrag = DRAVOLIOColorPickerState.DragMode.SaturationBrightness
                UpdateSV(state, layout, ptPx)
                Return True
            End If

            If hueRect.Contains(ptPx.X, ptPx.Y) Then
                state.ActiveDrag = DRAVOLIOColorPickerState.DragMode.Hue
                UpdateHue(state, layout, ptPx)
                Return True
            End If

            ' Slot rows are tested without a margin and only switch the active slot; no drag mode
            ' is set.
            If layout.PrimarySlotRect.Contains(ptPx.X, ptPx.Y) Then
                state.ActiveSlot = DRAVOLIOColorPickerSlot.Primary
                Return True
            End If

            If layout.SecondarySlotRect.Contains(ptPx.X, ptPx.Y) Then
                state.ActiveSlot = DRAVOLIOColorPickerSlot.Secondary
                Return True
            End If

            Return False
        End Function

        Friend Function MovePointer(state As DRAVOLIOColorPickerState,
                                    layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                    ptPx As SKPoint) As Boolean
            If state Is Nothing Then Return False
            If Not layout.IsValid Then Return False

            ' Points outside the areas are still accepted because the update helpers clamp them,
            ' so dragging past an edge pins the value at its extreme.
            Select Case state.ActiveDrag
                Case DRAVOLIOColorPickerState.DragMode.Hue
                    UpdateHue(state, layout, ptPx)
                    Return True

                Case DRAVOLIOColorPickerState.DragMode.SaturationBrightness
                    UpdateSV(state, layout, ptPx)
                    Return True
            End Select

            Return False
        End Function

        Friend Function EndPointer(state As DRAVOLIOColorPickerState) As Boolean
            If state Is Nothing Then Return False
            ' Returns whether a drag was running, which is how callers know to raise EditingEnded;
            ' the mode is reset either way.
            Dim changed As Boolean = state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None
            state.ActiveDrag = DRAVOLIOColorPickerState.DragMode.None
            Return changed
        End Function

        Private Shared Sub UpdateHue(state As DRAVOLIOColorPickerState,
                                     layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                     ptPx As SKPoint)
            If layout.HueRect.Width <= 0.0F Then Return

            ' Maps x across the bar to 0 to 360 degrees: with HueRect Left 10 and Width 200, x 110
            ' gives t 0.5 and hue 180, and x 5 (inside the margin) clamps to Left and gives 0.
            Dim t As Single = (Clamp(ptPx.X, layout.HueRect.Left, layout.HueRect.Right) - layout.HueRect.Left) / layout.HueRect.Width
            state.SetActiveHue(Values.ColorMath.ClampUnit(t) * 360.0F)
        End Sub

        Private Shared Sub UpdateSV(state As DRAVOLIOColorPickerState,
                                    layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                    ptPx As SKPoint)
            If layout.SVRect.Width <= 0.0F OrElse layout.SVRect.Height <= 0.0F Then Return

            Dim x As Single = Clamp(ptPx.X, layout.SVRect.Left, layout.SVRect.Right)
            Dim y As Single = Clamp(ptPx.Y, layout.SVRect.Top, layout.SVRect.Bottom)

            Dim s As Single = (x - layout.SVRect.Left) / layout.SVRect.Width
            ' Saturation grows left to right and brightness is inverted so the top edge is 1: in a
            ' 100 by 100 square at the origin, the point (25, 80) gives s 0.25 and v 0.2.
            Dim v As Single = 1.0F - ((y - layout.SVRect.Top) / layout.SVRect.Height)
            state.SetActiveSV(Values.ColorMath.ClampUnit(s), Values.ColorMath.ClampUnit(v))
        End Sub

        Private Shared Function Inflate(r As SKRect, amount As Single) As SKRect
            ' An empty rectangle is returned as is, so a missing area does not gain a hit margin.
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
