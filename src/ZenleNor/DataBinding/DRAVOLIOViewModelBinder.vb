' Binds one view-model object to a set of targets for one session, copying source property values
' into targets and pushing two-way target values back. It also registers commands in a command
' registry through per-session leases and records lifecycle facts for snapshots. Bind and its
' typed aliases add slots and refresh them at once. After that, source PropertyChanged events,
' RefreshAll, RefreshPath and PushTargetValuesToSource drive updates. Every update runs inside a
' depth guard shared by refresh and push, so an update started while another is running is refused
' and counted instead of nested. Dispose detaches the notification handler and releases every
' command lease.
Namespace ZenleNor.DataBinding
''' <summary>
''' Session-scoped ViewModel binder for the DRAVOLIO data binding foundation.
''' </summary>
Friend NotInheritable Class DRAVOLIOViewModelBinder
    Implements IDisposable

    Friend Const OfficialSystemName As String = "ZenleNor Data Binding / ViewModel Binding Foundation"

    ''' <summary>
    ''' Wraps the raw view-model and performs the path reads and writes and the change-notification
    ''' lookup; the lifecycle snapshot reads its reflection cache counters.
    ''' </summary>
    Private ReadOnly _source As DRAVOLIOViewModelBindingSource
    ''' <summary>
    ''' One slot per Bind call, including calls that failed validation, so BindingCount counts
    ''' rejected bindings as well.
    ''' </summary>
    Private ReadOnly _bindings As List(Of BindingSlot)
    Private ReadOnly _commandBindings As List(Of DRAVOLIOViewModelCommandBindingRecord)
    ''' <summary>
    ''' Leases are kept after release, so the lifecycle snapshot can still report them and the
    ''' duplicate check in BindCommand can skip them.
    ''' </summary>
    Private ReadOnly _commandLeases As List(Of DRAVOLIOViewModelCommandBindingLease)
    Private ReadOnly _lifecycleRecords As List(Of DRAVOLIOViewModelBindingLifecycleRecord)
    ''' <summary>
    ''' True only while OnSourcePropertyChanged is attached to the notifier; Dispose uses it to
    ''' remove the handler at most once.
    ''' </summary>
    Private _sourceNotificationActive As Boolean
    ''' <summary>
    ''' Refresh and push each check both depth counters, so at most one refresh or push is active at
    ''' a time.
    ''' </summary>
    Private _refreshDepth As Integer
    Private _pushDepth As Integer
    ''' <summary>
    ''' Counts refreshes refused by the guard, including change events raised by the view-model
    ''' during a push or refresh.
    ''' </summary>
    Private _blockedReentrantRefreshCount As Integer
    Private _blockedReentrantPushCount As Integer
    Private _disposed As Boolean

    ' Store source, bindings, notification state, and diagnostic lifecycle facts for one session.
    Private Sub New(source As Object, sourceName As String)
        _bindings = New List(Of BindingSlot)()
        _commandBindings = New List(Of DRAVOLIOViewModelCommandBindingRecord)()
        _commandLeases = New List(Of DRAVOLIOViewModelCommandBindingLease)()
        _lifecycleRecords = New List(Of DRAVOLIOViewModelBindingLifecycleRecord)()
        _source = New DRAVOLIOViewModelBindingSource(source, sourceName)
        _lifecycleRecords.Add(New DRAVOLIOViewModelBindingLifecycleRecord(DRAVOLIOViewModelBindingLifecycleStatus.Active, "Binding session is active."))
        If _source.Notifier IsNot Nothing Then
            AddHandler _source.Notifier.PropertyChanged, AddressOf OnSourcePropertyChanged
            _sourceNotificationActive = True
            _lifecycleRecords.Add(New DRAVOLIOViewModelBindingLifecycleRecord(DRAVOLIOViewModelBindingLifecycleStatus.SourceNotificationSubscribed, "ViewModel property notification is subscribed."))
            Return
        End If

        _lifecycleRecords.Add(New DRAVOLIOViewModelBindingLifecycleRecord(DRAVOLIOViewModelBindingLifecycleStatus.EvidenceOnly, "ViewModel does not expose INotifyPropertyChanged; no subscription was required."))
    End Sub

    ' Expose the session count so service-level tests can assert deterministic binding registration.
    Friend ReadOnly Property BindingCount As Integer
        Get
            Return _bindings.Count
        End Get
    End Property

    ' Expose command binding count without revealing Core binding or registry storage internals.
    Friend ReadOnly Property CommandBindingCount As Integer
        Get
            Return _commandBindings.Count
        End Get
    End Property

    ' Create a binder session without making construction part of the public data binding surface.
    Friend Shared Function Create(source As Object, Optional sourceName As String = "") As DRAVOLIOViewModelBinder
        Return New DRAVOLIOViewModelBinder(source, sourceName)
    End Function

    ' Register a validated source path and target binding, then evaluate the initial value when possible.
    Friend Function Bind(sourcePath As String, target As DRAVOLIOViewModelBindingTarget, Optional mode As DRAVOLIOViewModelBindingMode = DRAVOLIOViewModelBindingMode.OneWayToTarget) As DRAVOLIOViewModelBinder
        EnsureNotDisposed()
        If target Is Nothing Then
            _bindings.Add(New BindingSlot(sourcePath, Nothing, mode, DRAVOLIOViewModelBindingStatus.MissingTarget, "A binding target is required."))
            Return Me
        End If

        If target.Kind = DRAVOLIOViewModelBindingKind.Command Then
            _bindings.Add(New BindingSlot(sourcePath, target, mode, DRAVOLIOViewModelBindingStatus.Failed, "Use BindCommand for command bindings."))
            Return Me
        End If

        If String.IsNullOrWhiteSpace(sourcePath) Then
            _bindings.Add(New BindingSlot(sourcePath, target, mode, DRAVOLIOViewModelBindingStatus.MissingSourcePath, "A source property path is required."))
            Return Me
        End If

        If Not target.CanWrite Then
            _bindings.Add(New BindingSlot(sourcePath, target, mode, DRAVOLIOViewModelBindingStatus.MissingTargetWriter, "The binding target does not expose a writer."))
            Return Me
        End If

        _bindings.Add(New BindingSlot(sourcePath, target, mode, DRAVOLIOViewModelBindingStatus.Ready, String.Empty))
        ' Goes through RefreshBinding rather than RefreshBindingCore so the first write is guarded
        ' like any other refresh.
        RefreshBinding(_bindings(_bindings.Count - 1))
        Return Me
    End Function

    ' Bind text semantics to the generic binding entry for a text target.
    Friend Function BindText(sourcePath As String, target As DRAVOLIOViewModelBindingTarget, Optional mode As DRAVOLIOViewModelBindingMode = DRAVOLIOViewModelBindingMode.OneWayToTarget) As DRAVOLIOViewModelBinder
        Return Bind(sourcePath, target, mode)
    End Function

    ' Bind enabled semantics to the generic binding entry for a Boolean enabled target.
    Friend Function BindEnabled(sourcePath As String, target As DRAVOLIOViewModelBindingTarget, Optional mode As DRAVOLIOViewModelBindingMode = DRAVOLIOViewModelBindingMode.OneWayToTarget) As DRAVOLIOViewModelBinder
        Return Bind(sourcePath, target, mode)
    End Function

    ' Bind selection semantics to the generic binding entry for a selected-index target.
    Friend Function BindSelection(sourcePath As String, target As DRAVOLIOViewModelBindingTarget, Optional mode As DRAVOLIOViewModelBindingMode = DRAVOLIOViewModelBindingMode.OneWayToTarget) As DRAVOLIOViewModelBinder
        Return Bind(sourcePath, target, mode)
    End Function

    ' Bind list semantics to the generic binding entry while reusing list item conversion in targets.
    Friend Function BindList(sourcePath As String, target As DRAVOLIOViewModelBindingTarget, Optional mode As DRAVOLIOViewModelBindingMode = DRAVOLIOViewModelBindingMode.OneWayToTarget) As DRAVOLIOViewModelBinder
        Return Bind(sourcePath, target, mode)
    End Function

    ' Register a command through CommandActionSystem and bind execute/canExecute members.
    Friend Function BindCommand(registry As ZenleNor.CommandActions.DRAVOLIOCommandRegistry, commandId As String, text As String, executeMemberName As String, Optional canExecuteMemberName As String = "", Optional shortcut As ZenleNor.CommandActions.DRAVOLIOCommandShortcutGesture = Nothing, Optional category As String = "", Optional description As String = "") As DRAVOLIOViewModelBinder
        EnsureNotDisposed()
        If registry Is Nothing Then
            _commandBindings.Add(New DRAVOLIOViewModelCommandBindingRecord(commandId, executeMemberName, canExecuteMemberName, DRAVOLIOViewModelBindingStatus.MissingCommandRegistry, "A CommandActionSystem registry is required.", DRAVOLIOViewModelBindingLifecycleStatus.EvidenceOnly, False, False))
            Return Me
        End If

        If String.IsNullOrWhiteSpace(commandId) OrElse String.IsNullOrWhiteSpace(executeMemberName) Then
            _commandBindings.Add(New DRAVOLIOViewModelCommandBindingRecord(commandId, executeMemberName, canExecuteMemberName, DRAVOLIOViewModelBindingStatus.MissingSourcePath, "A command id and execute member are required.", DRAVOLIOViewModelBindingLifecycleStatus.EvidenceOnly, False, False))
            Return Me
        End If

        Dim normalizedCommandId As String = ZenleNor.CommandActions.DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
        ' Duplicates are checked only against this session's unreleased leases, comparing
        ' normalized ids without regard to case, so "Save" and "save" collide here once
        ' normalized. A released lease no longer blocks rebinding the same id.
        If _commandLeases.FirstOrDefault(Function(existingCommandLease) String.Equals(existingCommandLease.CommandId, normalizedCommandId, StringComparison.OrdinalIgnoreCase) AndAlso Not existingCommandLease.IsReleased) IsNot Nothing Then
            _commandBindings.Add(New DRAVOLIOViewModelCommandBindingRecord(normalizedCommandId, executeMemberName, canExecuteMemberName, DRAVOLIOViewModelBindingStatus.Failed, "A command binding already exists for this session command id.", DRAVOLIOViewModelBindingLifecycleStatus.CommandRegistered, True, True))
            Return Me
        End If

        Dim commandLease As DRAVOLIOViewModelCommandBindingLease = New DRAVOLIOViewModelCommandBindingLease(registry, _source, normalizedCommandId, executeMemberName, canExecuteMemberName)
        ' The lease is stored only after Register returns, so if Register throws, no lease and no
        ' command record are kept for that id.
        registry.Register(normalizedCommandId, text, Sub(context) commandLease.Execute(context), Function(context) commandLease.CanExecute(context), shortcut, category, description)
        _commandLeases.Add(commandLease)
        _commandBindings.Add(New DRAVOLIOViewModelCommandBindingRecord(normalizedCommandId, executeMemberName, canExecuteMemberName, DRAVOLIOViewModelBindingStatus.Ready, String.Empty, DRAVOLIOViewModelBindingLifecycleStatus.CommandRegistered, True, True))
        Return Me
    End Function

    ' Refresh every ready binding from the source into its target.
    Friend Function RefreshAll() As Integer
        EnsureNotDisposed()
        If Not TryEnterRefresh() Then
            Return 0
        End If

        Try
            Dim updatedCount As Integer = 0
            For Each slot As BindingSlot In _bindings
                If RefreshBindingCore(slot) Then
                    updatedCount += 1
                End If
            Next
            Return updatedCount
        Finally
            ExitRefresh()
        End Try
    End Function

    ' Refresh only bindings whose source path can affect the supplied property path.
    Friend Function RefreshPath(sourcePath As String) As Integer
        EnsureNotDisposed()
        If Not TryEnterRefresh() Then
            Return 0
        End If

        Try
            Dim updatedCount As Integer = 0
            For Each slot As BindingSlot In _bindings
                If DRAVOLIOViewModelBindingSource.SourcePathMatches(sourcePath, slot.SourcePath) Then
                    If RefreshBindingCore(slot) Then
                        updatedCount += 1
                    End If
                End If
            Next
            Return updatedCount
        Finally
            ExitRefresh()
        End Try
    End Function

    ' Push target values back to two-way bindings while avoiding source notification reentry loops.
    Friend Function PushTargetValuesToSource() As Integer
        EnsureNotDisposed()
        If Not TryEnterPush() Then
            Return 0
        End If

        Try
            Dim updatedCount As Integer = 0
            For Each slot As BindingSlot In _bindings
                If slot.Mode <> DRAVOLIOViewModelBindingMode.TwoWay Then
                    Continue For
                End If

                If slot.Target Is Nothing Then
                    slot.UpdateStatus(DRAVOLIOViewModelBindingStatus.MissingTarget, "A binding target is required.")
                    Continue For
                End If
                If Not slot.Target.CanRead Then
                    slot.UpdateStatus(DRAVOLIOViewModelBindingStatus.MissingTargetReader, "The binding target does not expose a reader.")
                    Continue For
                End If

                Dim targetValue As Object = Nothing
                Dim pushStatusMessage As String = String.Empty
                If Not slot.Target.TryRead(targetValue, pushStatusMessage) Then
                    slot.UpdateStatus(DRAVOLIOViewModelBindingStatus.Failed, pushStatusMessage)
                ElseIf _source.TrySetValue(slot.SourcePath, targetValue, pushStatusMessage) Then
                    slot.UpdateStatus(DRAVOLIOViewModelBindingStatus.Ready, String.Empty)
                    updatedCount += 1
                Else
                    slot.UpdateStatus(DRAVOLIOViewModelBindingStatus.Failed, pushStatusMessage)
                End If
            Next
            Return updatedCount
        Finally
            ExitPush()
        End Try
    End Function

    ' Create an immutable diagnostic snapshot without exposing Core implementation types.
    Friend Function CreateSnapshot() As DRAVOLIOViewModelBindingSnapshot
        Dim bindingRecords() As DRAVOLIOViewModelBindingRecord = _bindings.Select(Function(slot) slot.ToRecord()).ToArray()
        Return New DRAVOLIOViewModelBindingSnapshot(_source.SourceName, bindingRecords, _commandBindings.ToArray(), CreateLifecycleSnapshot())
    End Function

    ' Create immutable lifecycle, cache, and reentrancy facts for regression tests and evidence output.
    Friend Function CreateLifecycleSnapshot() As DRAVOLIOViewModelBindingLifecycleSnapshot
        Dim records As New List(Of DRAVOLIOViewModelBindingLifecycleRecord)()
        records.AddRange(_lifecycleRecords)
        records.Add(New DRAVOLIOViewModelBindingLifecycleRecord(If(_disposed, DRAVOLIOViewModelBindingLifecycleStatus.Disposed, DRAVOLIOViewModelBindingLifecycleStatus.Active), If(_disposed, "Binding session has been disposed.", "Binding session is active.")))
        records.Add(New DRAVOLIOViewModelBindingLifecycleRecord(If(_sourceNotificationActive, DRAVOLIOViewModelBindingLifecycleStatus.SourceNotificationSubscribed, DRAVOLIOViewModelBindingLifecycleStatus.SourceNotificationUnsubscribed), If(_sourceNotificationActive, "ViewModel property notification is currently subscribed.", "ViewModel property notification is detached or not required.")))
        records.Add(New DRAVOLIOViewModelBindingLifecycleRecord(DRAVOLIOViewModelBindingLifecycleStatus.EvidenceOnly, "Refresh and push calls are protected by reentrant update guards.", String.Empty, False, False, True, False))
        records.Add(New DRAVOLIOViewModelBindingLifecycleRecord(DRAVOLIOViewModelBindingLifecycleStatus.EvidenceOnly, "ViewModel reflection lookup cache is owned by the binding source session.", String.Empty, False, False, False, True))
        records.AddRange(_commandLeases.Select(Function(commandLease) commandLease.ToRecord()))
        Return New DRAVOLIOViewModelBindingLifecycleSnapshot(records.ToArray(), _bindings.Count, _commandBindings.Count, _disposed, _sourceNotificationActive, _blockedReentrantRefreshCount, _blockedReentrantPushCount, _source.ReflectionCacheEntryCount, _source.ReflectionCacheHitCount, _source.ReflectionCacheMissCount)
    End Function

    ''' <summary>
    ''' Guarded single-slot refresh used by Bind. It returns False both when the guard refuses and
    ''' when the slot itself does not update.
    ''' </summary>
    Private Function RefreshBinding(slot As BindingSlot) As Boolean
        If Not TryEnterRefresh() Then
            Return False
        End If

        Try
            Return RefreshBindingCore(slot)
        Finally
            ExitRefresh()
        End Try
    End Function

    ''' <summary>
    ''' Rechecks target and writer because the slot's earlier status is not trusted. A OneTime slot
    ''' stops updating once it has been written and is still Ready. If its status later changes, for
    ''' example to Failed after a push, the next refresh writes it again.
    ''' </summary>
    Private Function RefreshBindingCore(slot As BindingSlot) As Boolean
        If slot Is Nothing Then
            Return False
        End If

        If slot.Target Is Nothing Then
            slot.UpdateStatus(DRAVOLIOViewModelBindingStatus.MissingTarget, "A binding target is required.")
            Return False
        End If

        If Not slot.Target.CanWrite Then
            slot.UpdateStatus(DRAVOLIOViewModelBindingStatus.MissingTargetWriter, "The binding target does not expose a writer.")
            Return False
        End If

        If slot.Mode = DRAVOLIOViewModelBindingMode.OneTime AndAlso slot.HasAppliedOnce AndAlso slot.Status = DRAVOLIOViewModelBindingStatus.Ready Then
            Return False
        End If

        Dim sourceValue As Object = Nothing
        Dim statusMessage As String = String.Empty
        ' A read failure is recorded as MissingSourcePath, whatever reason the source gives in
        ' statusMessage.
        If Not _source.TryGetValue(slot.SourcePath, sourceValue, statusMessage) Then
            slot.UpdateStatus(DRAVOLIOViewModelBindingStatus.MissingSourcePath, statusMessage)
            Return False
        End If

        If slot.Target.TryWrite(sourceValue, statusMessage) Then
            slot.HasAppliedOnce = True
            slot.UpdateStatus(DRAVOLIOViewModelBindingStatus.Ready, String.Empty)
            Return True
        End If

        slot.UpdateStatus(DRAVOLIOViewModelBindingStatus.Failed, statusMessage)
        Return False
    End Function

    ''' <summary>
    ''' Ignores events after Dispose, in case one arrives from a handler list that was already being
    ''' raised. A null event argument becomes an empty path, and RefreshPath decides what that
    ''' matches.
    ''' </summary>
    Private Sub OnSourcePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If _disposed Then
            Return
        End If

        ' Checks the guard here as well as in RefreshPath, so each blocked event adds exactly one
        ' blocked record, because this method returns before calling RefreshPath.
        If _refreshDepth > 0 OrElse _pushDepth > 0 Then
            RememberBlockedRefresh()
            Return
        End If

        Dim propertyName As String = If(e Is Nothing, String.Empty, e.PropertyName)
        RefreshPath(propertyName)
    End Sub

    ''' <summary>
    ''' A refresh is refused while a push is running as well as during another refresh, and each
    ''' refusal is counted and logged.
    ''' </summary>
    Private Function TryEnterRefresh() As Boolean
        If _refreshDepth > 0 OrElse _pushDepth > 0 Then
            RememberBlockedRefresh()
            Return False
        End If

        _refreshDepth += 1
        Return True
    End Function

    ''' <summary>
    ''' Clamped at zero so an extra exit cannot push the counter negative and wrongly allow nested
    ''' updates.
    ''' </summary>
    Private Sub ExitRefresh()
        If _refreshDepth > 0 Then
            _refreshDepth -= 1
        End If
    End Sub

    Private Function TryEnterPush() As Boolean
        ' A push is refused when nested in another push or started during a refresh.
        If _pushDepth > 0 OrElse _refreshDepth > 0 Then
            _blockedReentrantPushCount += 1
            _lifecycleRecords.Add(New DRAVOLIOViewModelBindingLifecycleRecord(DRAVOLIOViewModelBindingLifecycleStatus.ReentrantPushBlocked, "A nested target-to-source push was blocked.", String.Empty, False, False, True, False))
            Return False
        End If

        _pushDepth += 1
        Return True
    End Function

    Private Sub ExitPush()
        If _pushDepth > 0 Then
            _pushDepth -= 1
        End If
    End Sub

    Private Sub RememberBlockedRefresh()
        _blockedReentrantRefreshCount += 1
        _lifecycleRecords.Add(New DRAVOLIOViewModelBindingLifecycleRecord(DRAVOLIOViewModelBindingLifecycleStatus.ReentrantRefreshBlocked, "A nested source-to-target refresh was blocked.", String.Empty, False, False, True, False))
    End Sub

    ''' <summary>
    ''' Called at the start of every public mutating or refresh entry point. Count properties and
    ''' snapshot methods skip it.
    ''' </summary>
    Private Sub EnsureNotDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(NameOf(DRAVOLIOViewModelBinder))
        End If
    End Sub

    ' Dispose releases the source notification subscription and every command binding lease once.
    ' 等待释放时清理源通知订阅和所有命令绑定租约，避免会话对象停留后仍写入旧目标。
    Friend Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If

        If _source.Notifier IsNot Nothing AndAlso _sourceNotificationActive Then
            RemoveHandler _source.Notifier.PropertyChanged, AddressOf OnSourcePropertyChanged
            _sourceNotificationActive = False
            _lifecycleRecords.Add(New DRAVOLIOViewModelBindingLifecycleRecord(DRAVOLIOViewModelBindingLifecycleStatus.SourceNotificationUnsubscribed, "ViewModel property notification was unsubscribed."))
        End If
        For Each commandLease As DRAVOLIOViewModelCommandBindingLease In _commandLeases.ToArray()
            commandLease.Release()
        Next

        ' Set only after cleanup, so a lease Release that throws leaves the session not disposed
        ' and Dispose can be called again.
        _disposed = True
        _lifecycleRecords.Add(New DRAVOLIOViewModelBindingLifecycleRecord(DRAVOLIOViewModelBindingLifecycleStatus.Disposed, "Binding session disposed; command leases released."))
    End Sub

    ''' <summary>
    ''' Mutable per-binding state. Path, target and mode are fixed at creation, while status,
    ''' message and the first-write flag change on each refresh or push.
    ''' </summary>
    Private NotInheritable Class BindingSlot
        Friend ReadOnly Property SourcePath As String
        Friend ReadOnly Property Target As DRAVOLIOViewModelBindingTarget
        Friend ReadOnly Property Mode As DRAVOLIOViewModelBindingMode
        Friend Property Status As DRAVOLIOViewModelBindingStatus
        Friend Property Message As String
        Friend Property HasAppliedOnce As Boolean

        Friend Sub New(sourcePath As String, target As DRAVOLIOViewModelBindingTarget, mode As DRAVOLIOViewModelBindingMode, status As DRAVOLIOViewModelBindingStatus, message As String)
            ' The path is trimmed once here, so refresh, push and path matching all see " Name "
            ' as "Name". A null path is stored as an empty string.
            Me.SourcePath = If(sourcePath, String.Empty).Trim()
            Me.Target = target
            Me.Mode = mode
            Me.Status = status
            Me.Message = If(message, String.Empty)
        End Sub

        Friend Sub UpdateStatus(status As DRAVOLIOViewModelBindingStatus, message As String)
            Me.Status = status
            Me.Message = If(message, String.Empty)
        End Sub

        Friend Function ToRecord() As DRAVOLIOViewModelBindingRecord
            ' A slot created without a target reports the Text kind and an empty target name, so
            ' snapshot records are never null.
            Return New DRAVOLIOViewModelBindingRecord(If(Target Is Nothing, DRAVOLIOViewModelBindingKind.Text, Target.Kind), SourcePath, If(Target Is Nothing, String.Empty, Target.TargetName), Mode, Status, Message)
        End Function
    End Class
End Class
End Namespace
