' Turns pointer, wheel and keyboard input into hover, press, selection and scroll changes. Each
' pointer handler first lets the scroll adapter act. It uses _lastContent, the row area recorded
' by the last Render, to tell the scrollbar column at its right from the rows, and row hits are
' resolved through the virtualization coordinator. A row is selected only when it is pressed and
' released on the same row. Keyboard moves write SelectedIndex, so scrolling into view and
' SelectionChanged come from that property. Pointer handlers do nothing until the first Render has
' created _scroll.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.Rendering
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Components.ListRendering
Imports ZenleNor.Performance

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOListBox

        ''' <summary>
        ''' Keeps _isOverScrollbar and _hoverIndex in step with the pointer and repaints only when
        ''' one of them changes, so moving within the same row causes no redraw.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SkiaSharp.SKPoint)
            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.ListBox, NameOf(DRAVOLIOListBox) & "." & NameOf(OnMouseMove))

            If Me._scroll Is Nothing Then
                Return
            End If

            Dim visualChanged As Boolean = False

            ' Points at or beyond the content rect's right edge lie in the scrollbar column. There
            ' the row hover is dropped and the adapter's return value is not consulted.
            If Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right Then
                Me._scroll.MouseMove(ptPx)

                If Not Me._isOverScrollbar Then
                    Me._isOverScrollbar = True
                    visualChanged = True
                End If

                If Me._hoverIndex <> -1 Then
                    Me._hoverIndex = -1
                    visualChanged = True
                End If

                If visualChanged Then
                    Me.InvalidateVisual()
                    Return
                End If

            Else
                ' Inside the content area, the adapter's return value decides whether the pointer
                ' counts as over the bar.
                Dim isOverBar = Me._scroll.MouseMove(ptPx)

                If Me._isOverScrollbar <> isOverBar Then
                    Me._isOverScrollbar = isOverBar
                    visualChanged = True
                End If

                If isOverBar Then
                    If Me._hoverIndex <> -1 Then
                        Me._hoverIndex = -1
                        visualChanged = True
                    End If

                    If visualChanged Then
                        Me.InvalidateVisual()
                        Return
                    End If

                Else
                    ' The hover index comes from the virtualized row layout, so it includes the
                    ' current scroll offset. It is -1 when the point hits no row.
                    Dim nextHoverIndex = ResolveVirtualizedHitIndex(ptPx)

                    If nextHoverIndex <> Me._hoverIndex Then
                        Me._hoverIndex = nextHoverIndex
                        visualChanged = True
                    End If

                    If visualChanged Then
                        Me.InvalidateVisual()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only an enabled control that has its scroll adapter, receiving a left click, starts a
        ''' press. Focus is requested before hit testing so keyboard navigation works right after a
        ''' click.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SkiaSharp.SKPoint, button As Integer) As Boolean
            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.ListBox, NameOf(DRAVOLIOListBox) & "." & NameOf(OnMouseDown))

            If Me._scroll Is Nothing Then
                Return False
            End If

            If Not Me.Enabled Then
                Return False
            End If

            If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then
                Return False
            End If

            Me.RequestFocus()

            ' The last row height in pixels, floored at 1 so a zero height still gives a usable
            ' step, and the 0.9 ratio are handed to the adapter as its step parameters.
            Dim wheelStepPx As Single = Math.Max(1.0F, _lastRowH)
            Dim trackClickStepRatio As Single = 0.9F

            ' When the adapter takes the press, any row press is cleared so the later mouse-up
            ' cannot select a row.
            If Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right AndAlso Me._scroll.MouseDown(ptPx, wheelStepPx, trackClickStepRatio) Then
                Me._pressedIndex = -1
                Me.InvalidateVisual()
                Return True
            ElseIf Me._scroll.MouseDown(ptPx, wheelStepPx, trackClickStepRatio) Then
                Me._pressedIndex = -1
                Me.InvalidateVisual()
                Return True
            End If

            ' Otherwise the pressed row is recorded, and the event counts as handled only if a row
            ' was actually hit.
            Me._pressedIndex = ResolveVirtualizedHitIndex(ptPx)
            Me.InvalidateVisual()
            Return Me._pressedIndex >= 0
        End Function

        ''' <summary>
        ''' The adapter's MouseUp is called first on every left release, so a thumb drag ends
        ''' whatever the pointer position.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SkiaSharp.SKPoint, button As Integer) As Boolean
            If Me._scroll Is Nothing Then
                Return False
            End If

            If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then
                Return False
            End If

            Dim handled = Me._scroll.MouseUp()

            ' Releases in the scrollbar column never select, and the pending press is cleared
            ' either way.
            If Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right Then
                Me._pressedIndex = -1
                Me.InvalidateVisual()
                Return handled
            End If

            Dim delayedIndex = ResolveVirtualizedHitIndex(ptPx)

            Dim previousPressed = Me._pressedIndex
            Me._pressedIndex = -1

            ' Press on row 3 and release on row 3 sets SelectedIndex to 3. Release on row 4, or
            ' after a press that hit no row (-1), changes nothing, so dragging off a row cancels
            ' the click.
            If previousPressed >= 0 AndAlso delayedIndex = previousPressed Then
                Me.SelectedIndex = delayedIndex
                Me.InvalidateVisual()
                Return True
            End If

            Me.InvalidateVisual()
            Return handled
        End Function

        ''' <summary>
        ''' Leaving the control clears hover, press and scrollbar hover, and repaints only if one of
        ''' them was set.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As ZenleNor.Theming.JalriRexContext)
            If Me._scroll IsNot Nothing Then
                Me._scroll.MouseLeave()
            End If

            If Me._hoverIndex <> -1 OrElse Me._pressedIndex <> -1 OrElse Me._isOverScrollbar Then
                Me._hoverIndex = -1
                Me._pressedIndex = -1
                Me._isOverScrollbar = False
                Me.InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' The wheel is wanted only when a context is present, the adapter exists and there are
        ''' items.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SkiaSharp.SKPoint) As Boolean
            If ctx Is Nothing Then
                Return False
            End If

            Return Me._scroll IsNot Nothing AndAlso Me._items.Count > 0
        End Function

        ''' <summary>
        ''' Defers to the adapter's CanMouseWheel with the same row-height step OnMouseWheel uses,
        ''' so the query and the actual scroll agree.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As ZenleNor.Theming.JalriRexContext, delta As Integer, ptPx As SkiaSharp.SKPoint) As Boolean
            If Not WantsPointerWheel(ctx, ptPx) Then
                Return False
            End If

            If Me._scroll Is Nothing OrElse Me._items.Count <= 0 Then
                Return False
            End If

            Dim wheelStepPx As Single = Math.Max(1.0F, _lastRowH)
            Return Me._scroll.CanMouseWheel(delta, wheelStepPx)
        End Function

        ''' <summary>
        ''' Scrolls in row-height steps and repaints only when the adapter reports that the wheel
        ''' was handled.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As ZenleNor.Theming.JalriRexContext, delta As Integer, ptPx As SkiaSharp.SKPoint)
            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.ListBox, NameOf(DRAVOLIOListBox) & "." & NameOf(OnMouseWheel))

            If Me._scroll Is Nothing OrElse Me._items.Count <= 0 Then
                Return
            End If

            Me.RequestFocus()
            Dim wheelStepPx As Single = System.Math.Max(1.0F, _lastRowH)

            If Me._scroll.MouseWheel(delta, wheelStepPx) Then
                Me.InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Keys act only on an enabled, non-empty list. Each case returns True only when the
        ''' selection actually changed, so a key that changes nothing is reported as unhandled.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As ZenleNor.Theming.JalriRexContext, keyCode As System.Windows.Forms.Keys) As Boolean
            If Not Me.Enabled Then
                Return False
            End If

            If Me._items.Count <= 0 Then
                Return False
            End If

            Select Case keyCode
                Case System.Windows.Forms.Keys.Up
                    Return Me.MoveSelectionByKeyboard(-1)

                Case System.Windows.Forms.Keys.Down
                    Return Me.MoveSelectionByKeyboard(1)

                Case System.Windows.Forms.Keys.Home
                    If Me._selectedIndex <> 0 Then
                        Me.SelectedIndex = 0
                        Return True
                    End If

                    Return False

                Case System.Windows.Forms.Keys.End
                    Dim lastIndex = Me._items.Count - 1

                    If Me._selectedIndex <> lastIndex Then
                        Me.SelectedIndex = lastIndex
                        Return True
                    End If

                    Return False

                Case System.Windows.Forms.Keys.Escape
                    ' Escape clears the selection, but only counts as handled when something was
                    ' selected.
                    If Me._selectedIndex <> -1 Then
                        Me.SelectedIndex = -1
                        Return True
                    End If

                    Return False

                ' Left and Right are deliberately reported as unhandled.
                Case System.Windows.Forms.Keys.Left, System.Windows.Forms.Keys.Right
                    Return False
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Moves the selection by direction, clamped to the list ends without wrapping. With
        ''' nothing selected, Down picks the first row and Up the last. With 5 items and row 4
        ''' selected, Down gives 5, which is clamped back to 4; that equals the current index, so
        ''' the method returns False.
        ''' </summary>
        Private Function MoveSelectionByKeyboard(direction As Integer) As Boolean
            If direction = 0 OrElse Me._items.Count <= 0 Then
                Return False
            End If

            Dim nextIndex = Me._selectedIndex

            If nextIndex < 0 Then
                nextIndex = If(direction > 0, 0, Me._items.Count - 1)
            Else
                nextIndex += direction
            End If

            If nextIndex < 0 Then
                nextIndex = 0
            End If

            If nextIndex >= Me._items.Count Then
                nextIndex = Me._items.Count - 1
            End If

            If nextIndex = Me._selectedIndex Then
                Return False
            End If

            Me.SelectedIndex = nextIndex
            Return True
        End Function

    End Class
End Namespace
