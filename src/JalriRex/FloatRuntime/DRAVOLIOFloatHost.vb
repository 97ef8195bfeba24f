' Keeps the float records and their pixel bounds in a DRAVOLIOFloatHostState, and raises
' Invalidated when the available area, the set of records or a record's bounds actually change. A
' record's bounds are computed once, by DRAVOLIOFloatPresentationEngine, against the available
' area current when AddRecord runs. Changing the available area later does not recompute existing
' bounds. The event is raised synchronously on the calling thread.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.Theming

Namespace JalriRex.FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatHost

    Private ReadOnly _state As New DRAVOLIOFloatHostState()
    Private ReadOnly _presentationEngine As New DRAVOLIOFloatPresentationEngine()

    ''' <summary>
    ''' Raised when the float host presentation layout changes.
    ''' </summary>
    ''' <remarks>
    ''' This event is intended only for presentation invalidation such as
    ''' resize, add/remove, or host clear.
    ''' </remarks>
    Public Event Invalidated As EventHandler

    Friend ReadOnly Property State As DRAVOLIOFloatHostState
        Get
            Return _state
        End Get
    End Property

    Public ReadOnly Property AvailableBoundsPx As SKRect
        Get
            Return _state.AvailableBoundsPx
        End Get
    End Property

    Public Sub SetAvailableBoundsPx(availableBoundsPx As SKRect)

        ' A change within 0.01 px on every edge counts as no change and raises no event.
        If SameRectPx(_state.AvailableBoundsPx, availableBoundsPx) Then
            Return
        End If

        _state.AvailableBoundsPx = availableBoundsPx
        Me.RequestInvalidate()

    End Sub

    Friend Function AddRecord(record As DRAVOLIOFloatLifecycleRecord) As SKRect

        If record Is Nothing Then
            Throw New ArgumentNullException(NameOf(record))
        End If

        ' An empty available area here is allowed; the engine then falls back to the request's own
        ' rectangles.
        Dim boundsPx = _presentationEngine.ResolveBoundsPx(record.ResolvedRequest, _state.AvailableBoundsPx)
        _state.AddRecord(record, boundsPx)

        Me.RequestInvalidate()

        Return boundsPx

    End Function

    Friend Function RemoveRecord(handle As DRAVOLIOFloatHandle) As Boolean

        Dim removed = _state.RemoveRecord(handle)
        If removed Then
            Me.RequestInvalidate()
        End If

        Return removed

    End Function

    Friend Function TryGetBoundsPx(handle As DRAVOLIOFloatHandle, ByRef boundsPx As SKRect) As Boolean

        Return _state.TryGetBoundsPx(handle, boundsPx)

    End Function

    Friend Function TrySetBoundsPx(handle As DRAVOLIOFloatHandle, boundsPx As SKRect) As Boolean

        ' A known handle whose bounds already match within 0.01 px returns False with no event. An
        ' unknown handle falls through, and the state's TrySetBoundsPx returns False for it.
        Dim oldBoundsPx As SKRect = SKRect.Empty
        If _state.TryGetBoundsPx(handle, oldBoundsPx) Then
            If SameRectPx(oldBoundsPx, boundsPx) Then
                Return False
            End If
        End If

        Dim updated = _state.TrySetBoundsPx(handle, boundsPx)
        If updated Then
            Me.RequestInvalidate()
        End If

        Return updated

    End Function

    Friend Sub Clear()

        ' Invalidated is raised even when there was nothing to clear.
        _state.Clear()
        Me.RequestInvalidate()

    End Sub


    Private Sub RequestInvalidate()

        RaiseEvent Invalidated(Me, EventArgs.Empty)

    End Sub

    Private Shared Function SameRectPx(left As SKRect, right As SKRect) As Boolean

        Return Math.Abs(left.Left - right.Left) <= 0.01! AndAlso
               Math.Abs(left.Top - right.Top) <= 0.01! AndAlso
               Math.Abs(left.Right - right.Right) <= 0.01! AndAlso
               Math.Abs(left.Bottom - right.Bottom) <= 0.01!

    End Function

End Class
End Namespace
