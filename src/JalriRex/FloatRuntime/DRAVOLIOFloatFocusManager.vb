' Tracks which float handle holds focus and keeps an opaque token for whatever had focus before
' that float opened. CaptureForOpening records both only for descriptors with OwnsFocus.
' ReleaseForClosing hands the token back only to the matching handle, and Clear drops both. Only
' one owner is kept, so a second capture overwrites the first owner and its saved token.
Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatFocusManager
        Private _currentFocusOwner As DRAVOLIOFloatHandle
        Private _previousFocusToken As Object

        Public ReadOnly Property CurrentFocusOwner As DRAVOLIOFloatHandle
            Get
                Return _currentFocusOwner
            End Get
        End Property

        Public ReadOnly Property HasFocusOwner As Boolean
            Get
                Return _currentFocusOwner IsNot Nothing
            End Get
        End Property

        Public Sub CaptureForOpening(record As DRAVOLIOFloatLifecycleRecord, previousFocusToken As Object)
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Descriptor Is Nothing Then
                Return
            End If

            If Not record.ResolvedRequest.Descriptor.Capabilities.HasFlag(DRAVOLIOFloatCapabilities.OwnsFocus) Then
                Return
            End If

            _previousFocusToken = previousFocusToken
            _currentFocusOwner = record.Handle
        End Sub

        ''' <summary>
        ''' Keyboard routing is decided by focus ownership alone; the record's KeyboardInput
        ''' capability is not checked here.
        ''' </summary>
        Public Function ShouldRouteKeyboardTo(record As DRAVOLIOFloatLifecycleRecord) As Boolean
            If record Is Nothing OrElse record.Handle Is Nothing Then
                Return False
            End If

            If _currentFocusOwner Is Nothing Then
                Return False
            End If

            Return IsSameHandle(_currentFocusOwner, record.Handle)
        End Function

        Public Function ReleaseForClosing(handle As DRAVOLIOFloatHandle, ByRef previousFocusToken As Object) As Boolean
            ' Cleared first so that every False return leaves the caller holding Nothing rather
            ' than a stale value.
            previousFocusToken = Nothing
            If handle Is Nothing OrElse _currentFocusOwner Is Nothing Then
                Return False
            End If

            If Not IsSameHandle(_currentFocusOwner, handle) Then
                Return False
            End If

            previousFocusToken = _previousFocusToken
            _previousFocusToken = Nothing
            _currentFocusOwner = Nothing
            Return True
        End Function

        Public Sub Clear()
            _previousFocusToken = Nothing
            _currentFocusOwner = Nothing
        End Sub

        ''' <summary>
        ''' Handles match only when both Id and Generation agree. For example, a handle with Id 7
        ''' and Generation 1 is not treated as the owner when the owner has Id 7 and Generation 2.
        ''' </summary>
        Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            Return left.Id = right.Id AndAlso left.Generation = right.Generation
        End Function
    End Class
End Namespace
