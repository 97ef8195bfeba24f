' Represents one Float instance at runtime. Identity (id and generation) and routing data (float
' key, owner, slot, layer, scope) are fixed at construction. The lifecycle state is the only
' mutable part, and it is moved forward from outside through SetState. Close never changes the
' state itself: it forwards to the requestClose delegate given at construction, and that delegate
' decides whether the close happens and reports the outcome. State exposes a public enum mapped
' from the internal lifecycle value.
Namespace ZenleNor.FloatRuntime

    ''' <summary>
    '''     Handle runtime đại diện một Float instance.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatHandle

        ''' <summary>
        ''' The delegate receives this handle and the close reason, and returns whether the close
        ''' was accepted. It may be Nothing, and then Close always returns False.
        ''' </summary>
        Private ReadOnly _requestClose As Func(Of DRAVOLIOFloatHandle, DRAVOLIOFloatCloseReason, Boolean)
        ''' <summary>
        ''' Set in the constructor and afterwards written only through SetState.
        ''' </summary>
        Private _state As DRAVOLIOFloatLifecycleState

        Friend ReadOnly Property Id As Long
        Friend ReadOnly Property Generation As Long
        Friend ReadOnly Property FloatKey As String
        Friend ReadOnly Property OwnerKey As String
        Friend ReadOnly Property OwnerToken As DRAVOLIOFloatOwnerToken
        Friend ReadOnly Property Slot As DRAVOLIOFloatSlot
        Friend ReadOnly Property Layer As DRAVOLIOFloatLayerLevel
        Friend ReadOnly Property Scope As DRAVOLIOFloatScope

        Friend ReadOnly Property State As DRAVOLIOFloatState
            Get
                Return ToPublicState(_state)
            End Get
        End Property

        ''' <summary>
        ''' Returns the raw lifecycle value, unlike State, which maps values it does not recognise
        ''' to Closed.
        ''' </summary>
        Friend ReadOnly Property LifecycleStateCore As DRAVOLIOFloatLifecycleState
            Get
                Return _state
            End Get
        End Property

        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return _state = DRAVOLIOFloatLifecycleState.Open
            End Get
        End Property

        Friend ReadOnly Property IsClosing As Boolean
            Get
                Return _state = DRAVOLIOFloatLifecycleState.Closing
            End Get
        End Property

        ''' <summary>
        ''' Disposed counts as closed. A disposed handle therefore reports IsClosed True while
        ''' IsOpen and IsClosing are False.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return _state = DRAVOLIOFloatLifecycleState.Closed OrElse
                       _state = DRAVOLIOFloatLifecycleState.Disposed
            End Get
        End Property

        Friend Sub New(id As Long,
                       generation As Long,
                       floatKey As String,
                       ownerKey As String,
                       ownerToken As DRAVOLIOFloatOwnerToken,
                       slot As DRAVOLIOFloatSlot,
                       layer As DRAVOLIOFloatLayerLevel,
                       scope As DRAVOLIOFloatScope,
                       initialState As DRAVOLIOFloatLifecycleState,
                       requestClose As Func(Of DRAVOLIOFloatHandle, DRAVOLIOFloatCloseReason, Boolean))

            ' Id and generation must both be positive; zero and negative values throw.
            If id <= 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(id))
            End If

            If generation <= 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(generation))
            End If

            ' Null, empty or whitespace-only keys throw, but a valid key is stored untrimmed.
            If String.IsNullOrWhiteSpace(floatKey) Then
                Throw New ArgumentException("FloatKey is required.", NameOf(floatKey))
            End If

            ' A supplied token takes precedence, and ownerKey is then overwritten with that
            ' token's key, so OwnerKey always equals OwnerToken.Key. Example: ownerKey " A " with
            ' no token gives token key "A" and OwnerKey "A". Example: ownerKey "B" with a token
            ' for "A" gives OwnerKey "A".
            Dim safeOwnerToken As DRAVOLIOFloatOwnerToken = If(ownerToken, DRAVOLIOFloatOwnerToken.FromKey(ownerKey))
            ownerKey = safeOwnerToken.Key

            Me._Id = id
            Me._Generation = generation
            Me._FloatKey = floatKey
            Me._OwnerKey = ownerKey
            Me._OwnerToken = safeOwnerToken
            Me._Slot = slot
            Me._Layer = layer
            Me._Scope = scope
            ' The initial state is stored without validation.
            Me._state = initialState
            Me._requestClose = requestClose
        End Sub

        ''' <summary>
        ''' The reason defaults to Programmatic when the caller does not pass one.
        ''' </summary>
        Friend Function Close(Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic) As Boolean
            Return Me._requestClose IsNot Nothing AndAlso Me._requestClose(Me, reason)
        End Function

        Friend Sub SetState(state As DRAVOLIOFloatLifecycleState)
            _state = state
        End Sub

        Private Shared Function ToPublicState(state As DRAVOLIOFloatLifecycleState) As DRAVOLIOFloatState
            Select Case state
                Case DRAVOLIOFloatLifecycleState.Requested
                    Return DRAVOLIOFloatState.Requested

                Case DRAVOLIOFloatLifecycleState.Opening
                    Return DRAVOLIOFloatState.Opening

                Case DRAVOLIOFloatLifecycleState.Open
                    Return DRAVOLIOFloatState.Open

                Case DRAVOLIOFloatLifecycleState.Closing
                    Return DRAVOLIOFloatState.Closing

                Case DRAVOLIOFloatLifecycleState.Closed
                    Return DRAVOLIOFloatState.Closed

                Case DRAVOLIOFloatLifecycleState.Disposed
                    Return DRAVOLIOFloatState.Disposed

                ' Any lifecycle value outside the six listed cases is reported publicly as Closed.
                Case Else
                    Return DRAVOLIOFloatState.Closed
            End Select
        End Function

        ''' <summary>
        ''' Formatting uses the invariant culture, so the numbers look the same in every locale.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(
                Globalization.CultureInfo.InvariantCulture,
                "DRAVOLIOFloatHandle(Id={0}, Generation={1}, FloatKey={2}, OwnerKey={3}, Slot={4}, Layer={5}, Scope={6}, State={7})",
                Id,
                Generation,
                FloatKey,
                OwnerKey,
                Slot,
                Layer,
                Scope,
                State)
        End Function

    End Class

End Namespace
