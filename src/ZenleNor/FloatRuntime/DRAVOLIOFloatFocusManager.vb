' Tracks which single float holds keyboard focus, together with the focus token that was current
' before that float opened. CaptureForOpening records an owner only when the descriptor has the
' OwnsFocus flag, replacing any earlier owner and token. ShouldRouteKeyboardTo and
' ReleaseForClosing then compare handles by Id and Generation. A matching release hands back the
' saved token and empties both fields, while Clear drops the state without returning the token.
Namespace ZenleNor.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatFocusManager

        Private _currentFocusOwner As DRAVOLIOFloatHandle
        ''' <summary>
        ''' Opaque here: it is only stored and handed back, never inspected.
        ''' </summary>
        Private _previousFocusToken As Object

        Friend ReadOnly Property CurrentFocusOwner As DRAVOLIOFloatHandle
            Get
                Return _currentFocusOwner
            End Get
        End Property

        Friend ReadOnly Property HasFocusOwner As Boolean
            Get
                Return _currentFocusOwner IsNot Nothing
            End Get
        End Property

        Friend Sub CaptureForOpening(record As DRAVOLIOFloatLifecycleRecord, previousFocusToken As Object)
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Descriptor Is Nothing Then
                Return
            End If
            ' Floats without OwnsFocus leave the current owner and saved token untouched.
            If Not record.ResolvedRequest.Descriptor.Capabilities.HasFlag(DRAVOLIOFloatCapabilities.OwnsFocus) Then
                Return
            End If

            ' A second focus-owning open overwrites the earlier token, so a release returns only
            ' the latest one.
            _previousFocusToken = previousFocusToken
            _currentFocusOwner = record.Handle
        End Sub

        Friend Function ShouldRouteKeyboardTo(record As DRAVOLIOFloatLifecycleRecord) As Boolean
            If record Is Nothing OrElse record.Handle Is Nothing Then
                Return False
            End If
            If _currentFocusOwner Is Nothing Then
                Return False
            End If

            Return IsSameHandle(_currentFocusOwner, record.Handle)
        End Function

        Friend Function ReleaseForClosing(handle As DRAVOLIOFloatHandle, ByRef previousFocusToken As Object) As Boolean
            ' Set first so that every False return leaves the caller holding Nothing.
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

        Friend Sub Clear()
            _previousFocusToken = Nothing
            _currentFocusOwner = Nothing
        End Sub

        Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            ' Generation must match as well, so a handle with the same Id but a different
            ' Generation neither gets keys nor releases focus.
            Return left.Id = right.Id AndAlso left.Generation = right.Generation
        End Function

    End Class

End Namespace
