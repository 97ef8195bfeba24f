' Represents one shown float to callers. Its identity is fixed at construction: a positive id and
' generation, a required float key, an owner key, a slot, a layer and a scope. Its lifecycle state
' lives in a single internal field that only friend code changes, through SetState. State, IsOpen,
' IsClosing and IsClosed all read that field. Close does not set the state itself; it passes the
' handle and a reason to the callback given at construction and returns that callback's answer.
Imports System.Globalization

Namespace JalriRex.FloatRuntime
    Public NotInheritable Class DRAVOLIOFloatHandle
        ''' <summary>
        ''' Comes from the creator and may be Nothing, in which case Close always returns False.
        ''' </summary>
        Private ReadOnly _requestClose As Func(Of DRAVOLIOFloatHandle, DRAVOLIOFloatCloseReason, Boolean)
        Private _state As DRAVOLIOFloatLifecycleState

        Public ReadOnly Property Id As Long
        ''' <summary>
        ''' Must be positive, as the constructor checks.
        ''' </summary>
        Public ReadOnly Property Generation As Long
        Public ReadOnly Property FloatKey As String
        Public ReadOnly Property OwnerKey As String
        Public ReadOnly Property Slot As DRAVOLIOFloatSlot
        Public ReadOnly Property Layer As DRAVOLIOFloatLayerLevel
        Public ReadOnly Property Scope As DRAVOLIOFloatScope

        ''' <summary>
        ''' Maps the lifecycle value through ToPublicState, so any value outside the six known cases
        ''' reports Closed.
        ''' </summary>
        Public ReadOnly Property State As DRAVOLIOFloatState
            Get
                Return ToPublicState(_state)
            End Get
        End Property

        ''' <summary>
        ''' Gives friend code the raw lifecycle value, with no mapping applied.
        ''' </summary>
        Friend ReadOnly Property LifecycleStateCore As DRAVOLIOFloatLifecycleState
            Get
                Return _state
            End Get
        End Property

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _state = DRAVOLIOFloatLifecycleState.Open
            End Get
        End Property

        Public ReadOnly Property IsClosing As Boolean
            Get
                Return _state = DRAVOLIOFloatLifecycleState.Closing
            End Get
        End Property

        ''' <summary>
        ''' Treats Disposed as closed as well, so a disposed handle reports True here.
        ''' </summary>
        Public ReadOnly Property IsClosed As Boolean
            Get
                Return _state = DRAVOLIOFloatLifecycleState.Closed OrElse _state = DRAVOLIOFloatLifecycleState.Disposed
            End Get
        End Property

        ''' <summary>
        ''' requestClose is not checked, so a handle can be built with no way to close it.
        ''' </summary>
        Friend Sub New(id As Long,
                       generation As Long,
                       floatKey As String,
                       ownerKey As String,
                       slot As DRAVOLIOFloatSlot,
                       layer As DRAVOLIOFloatLayerLevel,
                       scope As DRAVOLIOFloatScope,
                       initialState As DRAVOLIOFloatLifecycleState,
                       requestClose As Func(Of DRAVOLIOFloatHandle, DRAVOLIOFloatCloseReason, Boolean))

            If id <= 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(id))
            End If

            If generation <= 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(generation))
            End If

            If String.IsNullOrWhiteSpace(floatKey) Then
                Throw New ArgumentException("FloatKey is required.", NameOf(floatKey))
            End If

            ' A missing owner key becomes an empty string, so OwnerKey is never Nothing after
            ' construction.
            If ownerKey Is Nothing Then
                ownerKey = String.Empty
            End If

            Me._Id = id
            Me._Generation = generation
            Me._FloatKey = floatKey
            Me._OwnerKey = ownerKey
            Me._Slot = slot
            Me._Layer = layer
            Me._Scope = scope

            ' initialState is stored as given, with no check that it is a starting state.
            _state = initialState
            _requestClose = requestClose
        End Sub

        ''' <summary>
        ''' For example, handle.Close() passes Programmatic and returns the callback's True or False
        ''' unchanged.
        ''' </summary>
        Public Function Close(Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic) As Boolean
            If _requestClose Is Nothing Then
                Return False
            End If

            Return _requestClose(Me, reason)
        End Function

        ''' <summary>
        ''' Overwrites the state with no transition check, so any state may follow any other.
        ''' </summary>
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
                ' Any lifecycle value not matched above falls back to Closed.
                Case Else
                    Return DRAVOLIOFloatState.Closed
            End Select
        End Function

        ''' <summary>
        ''' Uses the invariant culture so the numbers format the same on every machine. The enum
        ''' values print by name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(
                CultureInfo.InvariantCulture,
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
