' Tracks the lifecycle of a command bound to a ViewModel. DRAVOLIOViewModelCommandBindingLease
' holds weak references to a command registry and a binding source, and passes CanExecute and
' Execute to the source while the source is still alive. Release frees the command in the
' registry. ToRecord turns the lease's current state into an immutable
' DRAVOLIOViewModelBindingLifecycleRecord, whose derived flags class it as command evidence or
' source-subscription evidence. Once a lease is released, CanExecute answers False and Execute
' does nothing, so callers must finish using a lease before they release it.
Option Explicit On

Imports ZenleNor.CommandActions

Namespace ZenleNor.DataBinding
    ''' <summary>
    ''' Immutable record of one lifecycle event. Text fields are trimmed and Nothing becomes an
    ''' empty string, so CommandId.Length below can be read without a null check.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOViewModelBindingLifecycleRecord

        Friend Sub New(status As DRAVOLIOViewModelBindingLifecycleStatus,
                       detail As String,
                       Optional commandId As String = "",
                       Optional usesWeakSourceReference As Boolean = False,
                       Optional canRelease As Boolean = False,
                       Optional isLoopGuardEvidence As Boolean = False,
                       Optional isReflectionCacheEvidence As Boolean = False)
            Me._Status = status
            Me._Detail = Normalize(detail)
            Me._CommandId = Normalize(commandId)
            Me._UsesWeakSourceReference = usesWeakSourceReference
            Me._CanRelease = canRelease
            Me._IsLoopGuardEvidence = isLoopGuardEvidence
            Me._IsReflectionCacheEvidence = isReflectionCacheEvidence
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOViewModelBindingLifecycleStatus

        Friend ReadOnly Property Detail As String

        Friend ReadOnly Property CommandId As String

        Friend ReadOnly Property UsesWeakSourceReference As Boolean

        Friend ReadOnly Property CanRelease As Boolean

        Friend ReadOnly Property IsLoopGuardEvidence As Boolean

        Friend ReadOnly Property IsReflectionCacheEvidence As Boolean

        ''' <summary>
        ''' True only when all four conditions hold. Example: ToRecord on a lease whose source was
        ''' collected gives status SourceUnavailable, so this is False even though the lease is weak
        ''' and can be released.
        ''' </summary>
        Friend ReadOnly Property IsCommandLifecycleEvidence As Boolean
            Get
                Return CommandId.Length > 0 AndAlso
                       UsesWeakSourceReference AndAlso
                       CanRelease AndAlso
                       (Status = DRAVOLIOViewModelBindingLifecycleStatus.CommandRegistered OrElse
                        Status = DRAVOLIOViewModelBindingLifecycleStatus.CommandReleased)
            End Get
        End Property

        ''' <summary>
        ''' Depends only on Status; the other flags are not consulted.
        ''' </summary>
        Friend ReadOnly Property IsSourceSubscriptionEvidence As Boolean
            Get
                Return Status = DRAVOLIOViewModelBindingLifecycleStatus.SourceNotificationSubscribed OrElse
                       Status = DRAVOLIOViewModelBindingLifecycleStatus.SourceNotificationUnsubscribed
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Binds one command id to named execute and can-execute members on a source. Both references
    ''' are weak, so the lease keeps neither the registry nor the source alive.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOViewModelCommandBindingLease

        Friend Sub New(registry As DRAVOLIOCommandRegistry,
                       source As DRAVOLIOViewModelBindingSource,
                       commandId As String,
                       executeMemberName As String,
                       canExecuteMemberName As String)
            If registry Is Nothing Then
                Throw New ArgumentNullException(NameOf(registry))
            End If

            If source Is Nothing Then
                Throw New ArgumentNullException(NameOf(source))
            End If

            _registry = New WeakReference(registry)
            _source = New WeakReference(source)
            ' The id goes through the registry's own normalization, and Release later passes this
            ' same value to ReleaseRegisteredCommand.
            _CommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            _ExecuteMemberName = Normalize(executeMemberName)
            _CanExecuteMemberName = Normalize(canExecuteMemberName)
        End Sub

        Friend ReadOnly Property CommandId As String

        Friend ReadOnly Property ExecuteMemberName As String

        Friend ReadOnly Property CanExecuteMemberName As String

        Friend ReadOnly Property UsesWeakSourceReference As Boolean
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property CanRelease As Boolean
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property IsReleased As Boolean
            Get
                Return _released
            End Get
        End Property

        ''' <summary>
        ''' Released takes precedence, so a released lease reports CommandReleased even after its
        ''' source has been collected. Otherwise a collected source gives SourceUnavailable.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOViewModelBindingLifecycleStatus
            Get
                If _released Then
                    Return DRAVOLIOViewModelBindingLifecycleStatus.CommandReleased
                End If

                If _source.Target Is Nothing Then
                    Return DRAVOLIOViewModelBindingLifecycleStatus.SourceUnavailable
                End If

                Return DRAVOLIOViewModelBindingLifecycleStatus.CommandRegistered
            End Get
        End Property

        ''' <summary>
        ''' Answers False rather than throwing when the lease is released or the source is gone.
        ''' </summary>
        Friend Function CanExecute(context As DRAVOLIOCommandExecutionContext) As Boolean
            If _released Then
                Return False
            End If

            Dim source As DRAVOLIOViewModelBindingSource = TryCast(_source.Target, DRAVOLIOViewModelBindingSource)
            Return source IsNot Nothing AndAlso source.EvaluateCanExecute(CanExecuteMemberName, context)
        End Function

        ''' <summary>
        ''' Unlike CanExecute, a collected source is an error here and raises
        ''' ObjectDisposedException, while a released lease returns silently. A failed member
        ''' invocation surfaces as InvalidOperationException carrying the detail text from
        ''' TryInvokeCommandAction.
        ''' </summary>
        Friend Sub Execute(context As DRAVOLIOCommandExecutionContext)
            If _released Then
                Return
            End If

            Dim source As DRAVOLIOViewModelBindingSource = TryCast(_source.Target, DRAVOLIOViewModelBindingSource)
            If source Is Nothing Then
                Throw New ObjectDisposedException("DRAVOLIOViewModelBinder")
            End If

            Dim failureDetail As String = String.Empty
            If Not source.TryInvokeCommandAction(ExecuteMemberName, context, failureDetail) Then
                Throw New InvalidOperationException(failureDetail)
            End If
        End Sub

        ''' <summary>
        ''' A second call returns CommandReleased without touching the registry. If the registry has
        ''' been collected, the lease is still marked released. _released is set only after
        ''' ReleaseRegisteredCommand returns, so if that call throws, the lease stays active and can
        ''' be released again.
        ''' </summary>
        Friend Function Release() As DRAVOLIOViewModelBindingLifecycleStatus
            If _released Then
                Return DRAVOLIOViewModelBindingLifecycleStatus.CommandReleased
            End If

            Dim registry As DRAVOLIOCommandRegistry = TryCast(_registry.Target, DRAVOLIOCommandRegistry)
            If registry IsNot Nothing Then
                registry.ReleaseRegisteredCommand(CommandId)
            End If

            _released = True
            Return DRAVOLIOViewModelBindingLifecycleStatus.CommandReleased
        End Function

        ''' <summary>
        ''' The detail text depends only on _released, while the status comes from Status. A lease
        ''' with a collected source therefore yields SourceUnavailable with the unreleased wording.
        ''' </summary>
        Friend Function ToRecord() As DRAVOLIOViewModelBindingLifecycleRecord
            Return New DRAVOLIOViewModelBindingLifecycleRecord(status:=Status,
                                                          detail:=If(_released,
                                                                     "Command binding lease has been released.",
                                                                     "Command binding lease uses a weak ViewModel source route."),
                                                          commandId:=CommandId,
                                                          usesWeakSourceReference:=UsesWeakSourceReference,
                                                          canRelease:=CanRelease)
        End Function

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        Private ReadOnly _registry As WeakReference
        Private ReadOnly _source As WeakReference
        ''' <summary>
        ''' Set only by Release and never cleared; CanExecute, Execute and Release check it first.
        ''' </summary>
        Private _released As Boolean
    End Class
End Namespace
