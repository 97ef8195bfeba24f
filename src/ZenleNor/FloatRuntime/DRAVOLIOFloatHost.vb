Imports SkiaSharp

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' Mutable Float host actor.
    ''' 
    ''' This actor owns the mutable Float host state and exposes the minimal
    ''' command/query boundary used by the facade, gateway, pointer, draw, and
    ''' scope systems.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatHost
        Private ReadOnly _state As New DRAVOLIOFloatHostState()
        Private ReadOnly _presentationEngine As New DRAVOLIOFloatPresentationEngine()

        ''' <summary>
        ''' Raised whenever the hosted Float collection or available bounds change.
        ''' </summary>
        Friend Event Invalidated As EventHandler

        ''' <summary>
        ''' Gets the mutable host state owned by this actor.
        ''' 
        ''' Callers must mutate this state only through the DRAVOLIOFloatHost methods.
        ''' </summary>
        Friend ReadOnly Property State As DRAVOLIOFloatHostState
            Get
                Return _state
            End Get
        End Property

        ''' <summary>
        ''' Gets the currently available full-screen bounds.
        ''' </summary>
        Friend ReadOnly Property AvailableBoundsPx As SKRect
            Get
                Return _state.AvailableBoundsPx
            End Get
        End Property

        ''' <summary>
        ''' Sets the currently available full-screen bounds and invalidates visual state when changed.
        ''' </summary>
        Friend Sub SetAvailableBoundsPx(availableBoundsPx As SKRect)
            ' Skipped when unchanged within tolerance, so repeated identical resizes cause no
            ' redraw.
            If SameRectPx(_state.AvailableBoundsPx, availableBoundsPx) Then
                Return
            End If

            _state.AvailableBoundsPx = availableBoundsPx
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Adds one lifecycle record and invalidates visual state.
        ''' </summary>
        Friend Function AddRecord(ByVal record As DRAVOLIOFloatLifecycleRecord) As SKRect
            If record Is Nothing Then Throw New ArgumentNullException(NameOf(record))

            ' Bounds are resolved against the host bounds current at add time. A later
            ' SetAvailableBoundsPx does not re-resolve records that are already hosted.
            Dim boundsPx As SKRect = _presentationEngine.ResolveBoundsPx(record.ResolvedRequest, _state.AvailableBoundsPx)
            ' Throws for a handle that is already hosted, and Invalidated is then not raised.
            _state.AddRecord(record, boundsPx)
            RequestInvalidate()
            Return boundsPx
        End Function

        ''' <summary>
        ''' Removes the exact live handle and invalidates visual state when a record was removed.
        ''' </summary>
        Friend Function RemoveRecord(ByVal handle As DRAVOLIOFloatHandle) As Boolean
            Dim removed As Boolean = _state.RemoveRecord(handle)
            If removed Then
                RequestInvalidate()
            End If
            Return removed
        End Function

        ''' <summary>
        ''' Attempts to read the current host-owned bounds for the exact live handle.
        ''' </summary>
        Friend Function TryGetBoundsPx(ByVal handle As DRAVOLIOFloatHandle, ByRef boundsPx As SKRect) As Boolean
            Return _state.TryGetBoundsPx(handle, boundsPx)
        End Function

        ''' <summary>
        ''' Attempts to set host-owned bounds for the exact live handle.
        ''' </summary>
        Friend Function TrySetBoundsPx(ByVal handle As DRAVOLIOFloatHandle, ByVal boundsPx As SKRect) As Boolean
            Dim oldBoundsPx As SKRect = SKRect.Empty
            ' Stored bounds that already match within tolerance return False without writing or
            ' raising Invalidated. An unknown handle falls through to the state call, which also
            ' returns False.
            If _state.TryGetBoundsPx(handle, oldBoundsPx) AndAlso SameRectPx(oldBoundsPx, boundsPx) Then
                Return False
            End If

            Dim changed As Boolean = _state.TrySetBoundsPx(handle, boundsPx)
            If changed Then
                RequestInvalidate()
            End If
            Return changed
        End Function

        ''' <summary>
        ''' Clears all host-owned lifecycle records and bounds cache.
        ''' </summary>
        Friend Sub Clear()
            ' Raises Invalidated even when nothing was hosted.
            _state.Clear()
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Raises the internal invalidation event.
        ''' </summary>
        Friend Sub RequestInvalidate()
            RaiseEvent Invalidated(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Edges within 0.01 px of each other count as equal, so rounding noise is not treated as a
        ''' change. For example, Left 10.004 matches 10.0, but 10.02 does not.
        ''' </summary>
        Private Shared Function SameRectPx(ByVal left As SKRect, ByVal right As SKRect) As Boolean
            Return Math.Abs(left.Left - right.Left) <= 0.01F AndAlso
                   Math.Abs(left.Top - right.Top) <= 0.01F AndAlso
                   Math.Abs(left.Right - right.Right) <= 0.01F AndAlso
                   Math.Abs(left.Bottom - right.Bottom) <= 0.01F
        End Function
    End Class
End Namespace
