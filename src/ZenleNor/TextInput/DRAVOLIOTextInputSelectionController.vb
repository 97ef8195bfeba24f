' Tracks pointer hover, press and drag-selection flags for a text input, and detects double clicks
' by time, distance and text index. The state-changing methods return whether any flag changed, so
' callers can limit repaints. IsDoubleClick only reads the last click; the caller must call
' RememberClick for each click it wants compared.
Imports System
Imports System.Windows.Forms
Imports SkiaSharp

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputSelectionController

        Private _lastClickTick As Integer
        ''' <summary>
        ''' -1 means no click has been remembered, so IsDoubleClick stays False until RememberClick
        ''' runs.
        ''' </summary>
        Private _lastClickIndex As Integer = -1
        Private _lastClickPoint As SKPoint

        Friend Property Hover As Boolean
        Friend Property Pressed As Boolean
        Friend Property DragSelecting As Boolean

        Friend Function SetHover(value As Boolean) As Boolean

            If Hover = value Then Return False

            Me.Hover = value
            Return True

        End Function

        Friend Function ClearHoverAndPressIfIdle() As Boolean

            Dim changed As Boolean = False

            If Me.Hover Then
                Me.Hover = False
                changed = True
            End If

            ' A press is kept while a drag selection is active; only an idle press is cleared.
            If Not Me.DragSelecting AndAlso Me.Pressed Then
                Me.Pressed = False
                changed = True
            End If

            Return changed

        End Function

        ''' <summary>
        ''' Starting a selection drag replaces the press, so Pressed becomes False and DragSelecting
        ''' becomes True.
        ''' </summary>
        Friend Sub BeginTextSelectionGesture()

            Me.Pressed = False
            Me.DragSelecting = True

        End Sub

        Friend Function EndPointerGesture() As Boolean

            ' Hover is left unchanged; only the press and drag flags end with the gesture.
            Dim changed As Boolean = Me.Pressed OrElse Me.DragSelecting
            Me.Pressed = False
            Me.DragSelecting = False

            Return changed

        End Function

        Friend Function CancelPointerState() As Boolean

            Dim changed As Boolean = False

            If Me.Hover Then
                Me.Hover = False
                changed = True
            End If

            If Me.Pressed Then
                Me.Pressed = False
                changed = True
            End If

            If Me.DragSelecting Then
                Me.DragSelecting = False
                changed = True
            End If

            Return changed

        End Function

        Friend Sub ClearFocusGestureState()

            Me.Pressed = False
            Me.DragSelecting = False

        End Sub

        Friend Function IsDoubleClick(pointPx As SKPoint, textIndex As Integer) As Boolean

            ' Widened to Long so the subtraction cannot overflow. A negative result, after
            ' TickCount wraps, is replaced by Integer.MaxValue so the time test fails.
            Dim elapsed As Long = CLng(Environment.TickCount) - _lastClickTick
            If elapsed < 0 Then
                elapsed = Integer.MaxValue
            End If

            Dim dx As Single = pointPx.X - _lastClickPoint.X
            Dim dy As Single = pointPx.Y - _lastClickPoint.Y
            ' Squared distance avoids a square root. 36 allows a radius of 6 px; for example,
            ' moving from (10,10) to (14,13) gives 16 + 9 = 25 and still counts.
            Dim distanceSq As Single = (dx * dx) + (dy * dy)

            ' The new click must also land within one character index of the last click.
            Return _lastClickIndex >= 0 AndAlso
               elapsed <= SystemInformation.DoubleClickTime AndAlso
               distanceSq <= 36.0F AndAlso
               Math.Abs(textIndex - _lastClickIndex) <= 1

        End Function

        Friend Sub RememberClick(pointPx As SKPoint, textIndex As Integer)

            _lastClickTick = Environment.TickCount
            _lastClickIndex = textIndex
            _lastClickPoint = pointPx

        End Sub

    End Class

End Namespace
