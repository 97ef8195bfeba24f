Namespace ZenleNor.DataBinding

    ''' <summary>
    ''' Result of setting up one command binding. Text fields are trimmed and never null.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOViewModelCommandBindingRecord

        ''' <summary>
        ''' Holds the trimmed command id; IsReady needs it to be non-empty, so an id of only spaces
        ''' is stored as "" and makes the record not ready.
        ''' </summary>
        Private _CommandId As String
        Private _ExecuteMemberName As String
        Private _CanExecuteMemberName As String
        ''' <summary>
        ''' Only the Ready value of this status lets IsReady, and through it IsLifecycleHardened,
        ''' return True.
        ''' </summary>
        Private _Status As DRAVOLIOViewModelBindingStatus
        Private _Message As String
        ''' <summary>
        ''' Set to EvidenceOnly when the caller omits the argument, so records built without an
        ''' explicit lifecycle are not hardened.
        ''' </summary>
        Private _LifecycleStatus As DRAVOLIOViewModelBindingLifecycleStatus
        ''' <summary>
        ''' This flag and CanRelease default to False, so a record built with only the five required
        ''' arguments can be ready but never lifecycle-hardened.
        ''' </summary>
        Private _UsesWeakSourceReference As Boolean
        Private _CanRelease As Boolean

        ''' <summary>
        ''' All values are set here and the class has no setters, so each record is a read-only
        ''' snapshot once constructed.
        ''' </summary>
        Friend Sub New(commandId As String,
                       executeMemberName As String,
                       canExecuteMemberName As String,
                       status As DRAVOLIOViewModelBindingStatus,
                       message As String,
                       Optional lifecycleStatus As DRAVOLIOViewModelBindingLifecycleStatus = DRAVOLIOViewModelBindingLifecycleStatus.EvidenceOnly,
                       Optional usesWeakSourceReference As Boolean = False,
                       Optional canRelease As Boolean = False)
            ' Normalizing at construction lets the readiness checks read Length directly without
            ' null guards; for example " cmd " is stored as "cmd".
            _CommandId = Normalize(commandId)
            _ExecuteMemberName = Normalize(executeMemberName)
            _CanExecuteMemberName = Normalize(canExecuteMemberName)
            _Status = status
            _Message = Normalize(message)
            _LifecycleStatus = lifecycleStatus
            _UsesWeakSourceReference = usesWeakSourceReference
            _CanRelease = canRelease
        End Sub

        Friend ReadOnly Property CommandId As String
            Get
                Return _CommandId
            End Get
        End Property

        Friend ReadOnly Property ExecuteMemberName As String
            Get
                Return _ExecuteMemberName
            End Get
        End Property

        Friend ReadOnly Property CanExecuteMemberName As String
            Get
                Return _CanExecuteMemberName
            End Get
        End Property

        Friend ReadOnly Property Status As DRAVOLIOViewModelBindingStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property Message As String
            Get
                Return _Message
            End Get
        End Property

        Friend ReadOnly Property LifecycleStatus As DRAVOLIOViewModelBindingLifecycleStatus
            Get
                Return _LifecycleStatus
            End Get
        End Property

        Friend ReadOnly Property UsesWeakSourceReference As Boolean
            Get
                Return _UsesWeakSourceReference
            End Get
        End Property

        Friend ReadOnly Property CanRelease As Boolean
            Get
                Return _CanRelease
            End Get
        End Property

        ''' <summary>
        ''' Only the command id and the execute member are required. An empty CanExecuteMemberName
        ''' still counts as ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' AndAlso short-circuits, so a status other than Ready returns False before either
                ' string length is read.
                Return Status = DRAVOLIOViewModelBindingStatus.Ready AndAlso
                       CommandId.Length > 0 AndAlso
                       ExecuteMemberName.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' Needs readiness, a weak source reference, releasability, and a Registered or Released
        ''' lifecycle. Any other lifecycle status, such as EvidenceOnly, fails.
        ''' </summary>
        Friend ReadOnly Property IsLifecycleHardened As Boolean
            Get
                ' Builds on IsReady, so a record that fails readiness is never hardened whatever
                ' its flags; for example Ready, weak reference True, CanRelease True but an
                ' EvidenceOnly lifecycle still gives False.
                Return IsReady AndAlso
                       UsesWeakSourceReference AndAlso
                       CanRelease AndAlso
                       (LifecycleStatus = DRAVOLIOViewModelBindingLifecycleStatus.CommandRegistered OrElse
                        LifecycleStatus = DRAVOLIOViewModelBindingLifecycleStatus.CommandReleased)
            End Get
        End Property

        ''' <summary>
        ''' Maps Nothing to an empty string before trimming, so Trim is never called on a null
        ''' reference; "  " and Nothing both yield "".
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
