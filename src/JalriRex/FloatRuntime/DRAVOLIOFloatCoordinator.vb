' Coordinates the lifecycle of floats: each show request is checked by the policy engine and then
' opened, queued, reused, or used to replace the float currently in its slot. Each close runs
' policy, result assignment and child closing before the transition, host removal and callbacks.
' Every operation is split into two steps. A prepare step runs under _state.SyncRoot and updates
' the identity maps, slot state and record states; an execute step runs outside that lock and
' drives the transition engine, the host, the content session and user callbacks. Records and
' sessions are keyed by an "Id:Generation" string. A record counts as active only while that key
' maps to the same instance and the record is neither Closed nor Disposed, which lets execute
' steps notice a float that was closed in the meantime. After a queue-processing close finishes,
' the slot's queue is drained until one waiting request opens.
Imports System.Globalization

Namespace JalriRex.FloatRuntime

    ''' <summary>
    ''' Routes public Show/Close/IsOpen calls, applies policy and queueing, records,
    ''' transitions callbacks, and exposes only a small internal-session API.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatCoordinator

        ''' <summary>
        ''' Carries a registered record and its new session from the locked prepare step of an open
        ''' to the unlocked execute step.
        ''' </summary>
        Private NotInheritable Class OpenWork
            Public Property Record As DRAVOLIOFloatLifecycleRecord
            Public Property Session As DRAVOLIOFloatSession
        End Class

        ''' <summary>
        ''' Carries a prepared close out of the lock. ProcessQueue and QueueSlot say whether and
        ''' where to promote a queued request afterwards, and ChildCloseWorks holds the nested
        ''' closes of direct child floats, which run before this one.
        ''' </summary>
        Private NotInheritable Class CloseWork
            Public Property Record As DRAVOLIOFloatLifecycleRecord
            Public Property Session As DRAVOLIOFloatSession
            Public Property ProcessQueue As Boolean
            Public Property QueueSlot As DRAVOLIOFloatSlot
            Public ReadOnly Property ChildCloseWorks As New List(Of CloseWork)
        End Class

        Private ReadOnly _registry As DRAVOLIOFloatRegistry
        Private ReadOnly _state As DRAVOLIOFloatRuntimeState
        Private ReadOnly _policy As DRAVOLIOFloatPolicyEngine
        Private ReadOnly _host As DRAVOLIOFloatHost
        ''' <summary>
        ''' Both maps share the "Id:Generation" key from GetIdentityKey and are added to and removed
        ''' from together, so a record and its session are found or missing as a pair.
        ''' </summary>
        Private ReadOnly _recordsByIdentity As New Dictionary(Of String, DRAVOLIOFloatLifecycleRecord)(StringComparer.Ordinal)
        Private ReadOnly _sessionsByIdentity As New Dictionary(Of String, DRAVOLIOFloatSession)(StringComparer.Ordinal)
        Private ReadOnly _transitionEngine As DRAVOLIOFloatTransitionEngine
        Private ReadOnly _focusManager As DRAVOLIOFloatFocusManager

        Public Sub New(registry As DRAVOLIOFloatRegistry,
                       state As DRAVOLIOFloatRuntimeState,
                       policy As DRAVOLIOFloatPolicyEngine,
                       host As DRAVOLIOFloatHost,
                       transitionEngine As DRAVOLIOFloatTransitionEngine,
                       focusManager As DRAVOLIOFloatFocusManager)

            ' Every collaborator is required, so a missing one fails at construction rather than
            ' on first use.
            If registry Is Nothing Then Throw New ArgumentNullException(NameOf(registry))
            If state Is Nothing Then Throw New ArgumentNullException(NameOf(state))
            If policy Is Nothing Then Throw New ArgumentNullException(NameOf(policy))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            If transitionEngine Is Nothing Then Throw New ArgumentNullException(NameOf(transitionEngine))
            If focusManager Is Nothing Then Throw New ArgumentNullException(NameOf(focusManager))

            _registry = registry
            _state = state
            _policy = policy
            _host = host
            _transitionEngine = transitionEngine
            _focusManager = focusManager
        End Sub

        ''' <summary>
        ''' Resolves the request, applies policy, and coordinates open behavior for reuse, replacement, or queueing.
        ''' </summary>
        Public Function Show(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
            ' Returns the existing handle on Reuse, Nothing when the request is queued, and
            ' otherwise the handle of a newly opened float; a policy rejection throws
            ' InvalidOperationException.
            If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

            ' The request is resolved against the registry entry for its key before the lock is
            ' taken, so the registry lookup does not hold the runtime lock.
            Dim resolved = DRAVOLIOFloatResolvedRequest.Create(_registry.Find(request.FloatKey), request)
            Dim pendingOpen As OpenWork = Nothing
            Dim pendingClose As CloseWork = Nothing
            Dim reuseHandle As DRAVOLIOFloatHandle = Nothing
            Dim replacesCurrent As Boolean = False

            SyncLock _state.SyncRoot
                Dim decision = _policy.CanShow(_state, resolved)
                If Not decision.Allowed Then Throw New InvalidOperationException("Float show rejected: " & decision.Reason)

                ' Only bookkeeping happens inside the lock; closes and opens are executed after it
                ' is released, because transitions, the host and callbacks run outside it.
                Select Case decision.Action
                    Case DRAVOLIOFloatPolicyAction.Allow
                        pendingOpen = PrepareOpenResolvedRequest(resolved)
                    Case DRAVOLIOFloatPolicyAction.Queue
                        EnqueueResolvedRequest(resolved)
                        Return Nothing
                    ' Replacing closes the current float with reason Replaced and processQueue
                    ' False, so the freed slot is not handed to a queued request before this
                    ' request opens in it. With no current float this becomes a plain open.
                    Case DRAVOLIOFloatPolicyAction.Replace
                        Dim slotState = _state.GetSlotState(resolved.Slot)
                        If slotState.Current IsNot Nothing Then
                            replacesCurrent = True
                            pendingClose = PrepareCloseInternal(slotState.Current,
                                                                DRAVOLIOFloatCloseReason.Replaced,
                                                                requestedBySession:=False,
                                                                explicitResult:=Nothing,
                                                                processQueue:=False)
                        End If
                    ' Handled the same way as Replace within this method.
                    Case DRAVOLIOFloatPolicyAction.CloseSameOwnerThenShow
                        Dim slotState = _state.GetSlotState(resolved.Slot)
                        If slotState.Current IsNot Nothing Then
                            replacesCurrent = True
                            pendingClose = PrepareCloseInternal(slotState.Current,
                                                                DRAVOLIOFloatCloseReason.Replaced,
                                                                requestedBySession:=False,
                                                                explicitResult:=Nothing,
                                                                processQueue:=False)
                        End If
                    ' When Reuse finds no current float in the slot, reuseHandle stays Nothing and
                    ' the request is opened as a new float below.
                    Case DRAVOLIOFloatPolicyAction.Reuse
                        Dim slotState = _state.GetSlotState(resolved.Slot)
                        If slotState.Current IsNot Nothing Then
                            reuseHandle = slotState.Current.Handle
                        End If
                    Case Else
                        Throw New InvalidOperationException("Unsupported policy action: " & decision.Action.ToString())
                End Select
            End SyncLock

            If reuseHandle IsNot Nothing Then Return reuseHandle
            ' The current float existed but its close policy refused, so the request cannot take
            ' the slot and is rejected.
            If replacesCurrent AndAlso pendingClose Is Nothing Then
                Throw New InvalidOperationException("Float show rejected: current Float could not be closed for replacement.")
            End If

            ' The old float is fully closed, including its callbacks, before the new one is
            ' prepared, and the lock is not held across this step.
            If pendingClose IsNot Nothing Then ExecuteCloseWork(pendingClose)

            ' The Replace, CloseSameOwnerThenShow and Reuse-without-current paths have no prepared
            ' open yet, so the record is registered now in a fresh lock section after the old
            ' float has left the slot.
            If pendingOpen Is Nothing Then
                SyncLock _state.SyncRoot
                    pendingOpen = PrepareOpenResolvedRequest(resolved)
                End SyncLock
            End If

            Return ExecuteOpenWork(pendingOpen)
        End Function

        ''' <summary>
        ''' Validates identity and close policy, prepares internal close ordering, and detaches the session.
        ''' </summary>
        Public Function Close(handle As DRAVOLIOFloatHandle,
                              reason As DRAVOLIOFloatCloseReason,
                              requestedBySession As Boolean) As Boolean
            ' Returns False for a null or unknown handle, which includes a float that is already
            ' closed, or when close policy refuses. True means the close has been carried out,
            ' children first.
            If handle Is Nothing Then Return False

            Dim pendingClose As CloseWork = Nothing
            SyncLock _state.SyncRoot
                Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
                If Not TryFindRecord(handle, record) Then Return False
                pendingClose = PrepareCloseInternal(record,
                                                    reason,
                                                    requestedBySession,
                                                    explicitResult:=Nothing,
                                                    processQueue:=True)
            End SyncLock

            If pendingClose Is Nothing Then Return False
            ExecuteCloseWork(pendingClose)
            Return True
        End Function

        Friend Sub CompleteFromSession(handle As DRAVOLIOFloatHandle,
                                       result As DRAVOLIOFloatResult,
                                       closeReason As DRAVOLIOFloatCloseReason)
            ' Called by a float's session to finish it. Unlike Close, the session's result is
            ' stored as given instead of being derived from the reason, and the call counts as
            ' session-requested for policy. Unknown handles are ignored.
            If handle Is Nothing Then Return

            Dim pendingClose As CloseWork = Nothing
            SyncLock _state.SyncRoot
                Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
                If Not TryFindRecord(handle, record) Then Return
                pendingClose = PrepareCloseInternal(record,
                                                    closeReason,
                                                    requestedBySession:=True,
                                                    explicitResult:=result,
                                                    processQueue:=True)
            End SyncLock

            If pendingClose IsNot Nothing Then ExecuteCloseWork(pendingClose)
        End Sub

        Friend Sub SetShieldFromSession(handle As DRAVOLIOFloatHandle, options As DRAVOLIOFloatShieldOptions)
            If handle Is Nothing Then Return

            ' Replaces the shield options on the record's resolved request. Nothing becomes a
            ' clone of None, and a clone of the supplied options is stored rather than the
            ' caller's instance.
            SyncLock _state.SyncRoot
                Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
                If Not TryFindRecord(handle, record) Then Return
                If record.ResolvedRequest Is Nothing Then Return
                record.ResolvedRequest.Shield = If(options Is Nothing, DRAVOLIOFloatShieldOptions.None.Clone(), options.Clone())
            End SyncLock
        End Sub

        Public Function IsOpen(handle As DRAVOLIOFloatHandle) As Boolean
            If handle Is Nothing Then Return False

            SyncLock _state.SyncRoot
                Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
                If Not TryFindRecord(handle, record) Then Return False
                ' Only the fully open state counts, so a float that is still Opening or already
                ' Closing reports False.
                Return record.State = DRAVOLIOFloatLifecycleState.Open
            End SyncLock
        End Function

        ''' <summary>
        ''' Closes all active records for an owner through the same internal close-preparation path.
        ''' </summary>
        Public Function CloseByOwner(ownerKey As String, reason As DRAVOLIOFloatCloseReason) As Integer
            ' Blank or whitespace owner keys match nothing and close nothing.
            If String.IsNullOrWhiteSpace(ownerKey) Then Return 0

            Dim closed = 0
            Dim closeWorks As New List(Of CloseWork)()

            SyncLock _state.SyncRoot
                Dim snapshot As New List(Of DRAVOLIOFloatLifecycleRecord)(_recordsByIdentity.Values)
                For Each record In snapshot
                    If record Is Nothing OrElse record.Handle Is Nothing Then Continue For
                    ' Both sides are trimmed and null becomes empty before an ordinal comparison,
                    ' so " ownerA " matches "ownerA" but "OwnerA" does not.
                    If Not String.Equals(NormalizeOwner(record.Handle.OwnerKey), NormalizeOwner(ownerKey), StringComparison.Ordinal) Then Continue For

                    ' processQueue is False for each close, so no queued request is promoted while
                    ' other floats of the same owner are still closing; all queues are processed
                    ' once at the end.
                    Dim pendingClose = PrepareCloseInternal(record,
                                                            reason,
                                                            requestedBySession:=False,
                                                            explicitResult:=Nothing,
                                                            processQueue:=False)
                    If pendingClose IsNot Nothing Then
                        closeWorks.Add(pendingClose)
                        ' The count covers only top-level records whose close policy allowed
                        ' closing; child floats closed along with them are not counted.
                        closed += 1
                    End If
                Next
            End SyncLock

            For Each pendingClose In closeWorks
                ExecuteCloseWork(pendingClose)
            Next
            ProcessAllQueuesOutside()
            Return closed
        End Function

        Private Function PrepareOpenResolvedRequest(resolved As DRAVOLIOFloatResolvedRequest) As OpenWork
            ' The handle gets a fresh Id and Generation from the runtime state, a trimmed float
            ' key, a normalized owner, and RequestCloseFromHandle as its close delegate, so a
            ' close started through the handle goes through Close.
            Dim handle = New DRAVOLIOFloatHandle(_state.NextHandleId(),
                                            _state.NextGeneration(),
                                            resolved.Request.FloatKey.Trim(),
                                            NormalizeOwner(resolved.Request.OwnerKey),
                                            resolved.Slot,
                                            resolved.Layer,
                                            resolved.Scope,
                                            DRAVOLIOFloatLifecycleState.Requested,
                                            AddressOf RequestCloseFromHandle)
            Dim record = New DRAVOLIOFloatLifecycleRecord(handle, resolved)
            Dim session = New DRAVOLIOFloatSession(Me, handle)
            Dim key = GetIdentityKey(handle)

            ' Must be called with _state.SyncRoot held. The record becomes visible in both maps
            ' and as the slot's current float in one step, which is what later lets
            ' IsRecordActiveLocked and the slot checks see it.
            _recordsByIdentity(key) = record
            _sessionsByIdentity(key) = session
            _state.GetSlotState(resolved.Slot).Current = record

            ' The handle starts as Requested and the record moves to Opening here; it becomes Open
            ' only when the open transition completes.
            record.SetState(DRAVOLIOFloatLifecycleState.Opening)
            Return New OpenWork With {
                .Record = record,
                .Session = session
            }
        End Function

        Private Function ExecuteOpenWork(work As OpenWork) As DRAVOLIOFloatHandle
            If work Is Nothing OrElse work.Record Is Nothing Then Return Nothing

            Try
                ' Attaching the session runs content code, which may already close the float. The
                ' active check afterwards then skips host registration and returns the handle of
                ' the closed float.
                AttachContentSession(work.Record, work.Session)
                If Not IsRecordActive(work.Record) Then Return work.Record.Handle
                _host.AddRecord(work.Record)
            Catch
                CleanupFailedOpen(work)
                Throw
            End Try

            SyncLock _state.SyncRoot
                ' Focus is captured only if the float is still registered. This is checked again
                ' under the lock because the float may have been closed since the host step.
                If Not IsRecordActiveLocked(work.Record) Then Return work.Record.Handle
                _focusManager.CaptureForOpening(work.Record, Nothing)
            End SyncLock

            ' The completion delegate sets Open only if the record is still active, so a close
            ' started during the transition is not overwritten back to Open.
            _transitionEngine.RunOpenTransition(work.Record,
                                                Sub()
                                                    SyncLock _state.SyncRoot
                                                        If Not IsRecordActiveLocked(work.Record) Then Return
                                                        work.Record.SetState(DRAVOLIOFloatLifecycleState.Open)
                                                    End SyncLock
                                                End Sub)
            ' The opened callback is skipped for a float closed during opening; the handle is
            ' returned either way.
            If IsRecordActive(work.Record) Then InvokeOpenedCallback(work.Record)
            Return work.Record.Handle
        End Function

        ''' <summary>
        ''' Enqueues a freshly resolved policy-accepted request.
        ''' </summary>
        Private Sub EnqueueResolvedRequest(resolved As DRAVOLIOFloatResolvedRequest)
            ' The queue item takes the next sequence number from the runtime state. No record or
            ' handle exists until ProcessQueueForSlotOutside promotes the item.
            Dim slotState = _state.GetSlotState(resolved.Slot)
            Dim item = New DRAVOLIOFloatQueueItem(_state.NextQueueSequence(), resolved)
            slotState.Enqueue(item)
        End Sub

        ''' <summary>
        ''' Applies close policy and determines parent/child close ordering inside the runtime lock.
        ''' </summary>
        Private Function PrepareCloseInternal(record As DRAVOLIOFloatLifecycleRecord,
                                              reason As DRAVOLIOFloatCloseReason,
                                              requestedBySession As Boolean,
                                              explicitResult As DRAVOLIOFloatResult,
                                              processQueue As Boolean) As CloseWork
            ' Must run under _state.SyncRoot. Returns Nothing when close policy refuses, leaving
            ' the record unchanged.
            If record Is Nothing Then Return Nothing

            Dim decision = _policy.CanClose(record, reason, requestedBySession)
            If Not decision.Allowed Then Return Nothing

            ' An explicit result always wins; otherwise a result is derived from the reason only
            ' when none is set or its status is None. For example, a record that already holds an
            ' Accepted result and is closed as Programmatic keeps Accepted and only records
            ' Programmatic as the reason.
            If explicitResult IsNot Nothing Then
                record.SetResult(explicitResult, reason)
            ElseIf record.Result Is Nothing OrElse record.Result.Status = DRAVOLIOFloatResultStatus.None Then
                record.SetResult(ResultFromCloseReason(reason), reason)
            Else
                record.CloseReason = reason
            End If

            ' The record is Closing but stays in the maps and slot until the close transition
            ' completes, so IsRecordActiveLocked still treats it as active.
            record.SetState(DRAVOLIOFloatLifecycleState.Closing)
            Dim identity = GetIdentityKey(record.Handle)
            Dim session As DRAVOLIOFloatSession = Nothing
            _sessionsByIdentity.TryGetValue(identity, session)

            Dim pendingClose = New CloseWork With {
                .Record = record,
                .Session = session,
                .ProcessQueue = processQueue,
                .QueueSlot = record.Handle.Slot
            }
            ' Child preparation recurses through PrepareCloseInternal, so grandchildren end up
            ' nested inside each child's work.
            AddChildCloseWorks(pendingClose)
            Return pendingClose
        End Function

        Private Sub ExecuteCloseWork(work As CloseWork)
            If work Is Nothing OrElse work.Record Is Nothing Then Return

            ' Children close first, depth first, so a child's closed callback runs before its
            ' parent's transition starts.
            For Each childWork In work.ChildCloseWorks
                ExecuteCloseWork(childWork)
            Next

            ' Focus release, slot and map removal and the Closed state are applied together under
            ' the lock in the transition's completion delegate.
            _transitionEngine.RunCloseTransition(work.Record,
                                                 Sub()
                                                     SyncLock _state.SyncRoot
                                                         Dim previousWindow As Object = Nothing
                                                         _focusManager.ReleaseForClosing(work.Record.Handle, previousWindow)
                                                         RemoveRecordFromSlot(work.Record)
                                                         RemoveRecordMaps(work.Record.Handle)
                                                         work.Record.SetState(DRAVOLIOFloatLifecycleState.Closed)
                                                     End SyncLock
                                                 End Sub)

            ' Host removal, session detachment and the closed callback follow outside the lock;
            ' the callback sees the result and reason stored during preparation.
            _host.RemoveRecord(work.Record.Handle)
            DetachContentSession(work.Record, work.Session)
            InvokeClosedCallback(work.Record)

            ' Only works prepared with processQueue True promote a queued request; child closes,
            ' replacements and owner closes leave this to their callers.
            If work.ProcessQueue Then ProcessQueueForSlotOutside(work.QueueSlot)
        End Sub

        Private Sub CleanupFailedOpen(work As OpenWork)
            If work Is Nothing OrElse work.Record Is Nothing Then Return

            ' Unregisters first so that nothing finds the half-opened float, then marks it Closed.
            SyncLock _state.SyncRoot
                RemoveRecordFromSlot(work.Record)
                RemoveRecordMaps(work.Record.Handle)
                work.Record.SetState(DRAVOLIOFloatLifecycleState.Closed)
            End SyncLock

            ' Host and detach failures during cleanup are swallowed, so the exception that broke
            ' the open is the one ExecuteOpenWork rethrows.
            Try
                _host.RemoveRecord(work.Record.Handle)
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(CleanupFailedOpen))
            End Try

            Try
                DetachContentSession(work.Record, work.Session)
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, , NameOf(CleanupFailedOpen))
            End Try
        End Sub

        ' Parent closure also owns direct child closure. Children use ParentFloat
        ' scope and point back at the parent handle, so the coordinator closes them
        ' through the same policy and callback flow as owner-disposed close.
        ''' <summary>
        ''' Adds direct parent-scoped child records as child close work.
        ''' </summary>
        Private Sub AddChildCloseWorks(parentWork As CloseWork)
            ' Must run under _state.SyncRoot, since it reads the record map and prepares closes.
            ' Each child is closed with reason OwnerDisposed and processQueue False.
            If parentWork Is Nothing OrElse parentWork.Record Is Nothing Then Return

            Dim snapshot As New List(Of DRAVOLIOFloatLifecycleRecord)(_recordsByIdentity.Values)
            For Each candidate In snapshot
                If candidate Is Nothing OrElse candidate.Handle Is Nothing Then Continue For
                If ReferenceEquals(candidate, parentWork.Record) Then Continue For
                If Not IsDirectChildOf(candidate, parentWork.Record.Handle) Then Continue For

                Dim childWork = PrepareCloseInternal(candidate,
                                                     DRAVOLIOFloatCloseReason.OwnerDisposed,
                                                     requestedBySession:=False,
                                                     explicitResult:=Nothing,
                                                     processQueue:=False)
                If childWork IsNot Nothing Then parentWork.ChildCloseWorks.Add(childWork)
            Next
        End Sub

        ''' <summary>
        ''' Checks whether a record is directly declared as a child of the supplied parent handle.
        ''' </summary>
        Private Shared Function IsDirectChildOf(candidate As DRAVOLIOFloatLifecycleRecord,
                                                parentHandle As DRAVOLIOFloatHandle) As Boolean
            If candidate Is Nothing OrElse
               candidate.ResolvedRequest Is Nothing OrElse
               candidate.ResolvedRequest.Request Is Nothing OrElse
               parentHandle Is Nothing Then
                Return False
            End If
            ' Only requests scoped to ParentFloat count, and their ParentHandle must match the
            ' parent's Id and Generation. Records further down the tree are reached through the
            ' recursion in PrepareCloseInternal, not here.
            If candidate.ResolvedRequest.Scope <> DRAVOLIOFloatScope.ParentFloat Then Return False
            Return IsSameHandle(candidate.ResolvedRequest.Request.ParentHandle, parentHandle)
        End Function

        Private Function RequestCloseFromHandle(handle As DRAVOLIOFloatHandle, reason As DRAVOLIOFloatCloseReason) As Boolean
            ' Used as the handle's close delegate, so a close started from a handle is not treated
            ' as session-requested by the policy.
            Return Close(handle, reason, requestedBySession:=False)
        End Function

        Private Sub AttachContentSession(record As DRAVOLIOFloatLifecycleRecord, session As DRAVOLIOFloatSession)
            ' Content is required, and the InvalidOperationException thrown here is caught by
            ' ExecuteOpenWork, which cleans up the record. Content implementing
            ' IMASFloatSessionAware receives the session through both attach calls.
            Dim content = record.ResolvedRequest.Request.Content
            If content Is Nothing Then Throw New InvalidOperationException("Float content is required.")
            content.AttachSession(session)
            Dim sessionAware = TryCast(content, IMASFloatSessionAware)
            If sessionAware IsNot Nothing Then sessionAware.AttachFloatSession(session)
        End Sub

        Private Sub DetachContentSession(record As DRAVOLIOFloatLifecycleRecord, session As DRAVOLIOFloatSession)
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then Return
            ' Detaches in the reverse order of AttachContentSession: the session first, then the
            ' session-aware interface, then the content itself. Missing record parts are tolerated
            ' because this also runs from failure cleanup.
            If session IsNot Nothing Then session.Detach()
            Dim content = record.ResolvedRequest.Request.Content
            If content IsNot Nothing Then
                Dim sessionAware = TryCast(content, IMASFloatSessionAware)
                If sessionAware IsNot Nothing Then sessionAware.DetachFloatSession()
                content.DetachSession()
            End If
        End Sub

        Private Sub InvokeOpenedCallback(record As DRAVOLIOFloatLifecycleRecord)
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then Return
            Dim callback = record.ResolvedRequest.Request.OnOpened
            If callback Is Nothing Then Return
            ' Callback exceptions are swallowed, so a throwing callback cannot abort the open
            ' after the float is already shown.
            Try
                callback(record.Handle)
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOFloatCoordinator.OnOpened", NameOf(InvokeOpenedCallback))
            End Try
        End Sub

        Private Sub InvokeClosedCallback(record As DRAVOLIOFloatLifecycleRecord)
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then Return
            Dim callback = record.ResolvedRequest.Request.OnClosed
            If callback Is Nothing Then Return
            ' The args are built from the result and reason set during PrepareCloseInternal.
            Dim args = New DRAVOLIOFloatClosedEventArgs(record.Handle, record.Result, record.CloseReason)
            ' Swallowing here lets ExecuteCloseWork go on to promote the queue even when the
            ' callback throws.
            Try
                callback(args)
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOFloatCoordinator.OnClosed", NameOf(InvokeClosedCallback))
            End Try
        End Sub

        Private Sub RemoveRecordFromSlot(record As DRAVOLIOFloatLifecycleRecord)
            If record Is Nothing Then Return

            Dim slotState = _state.GetSlotState(record.Handle.Slot)
            ' The slot is cleared only if it still points at this handle, so a float that has
            ' already taken the slot is left in place.
            If slotState.Current IsNot Nothing AndAlso IsSameHandle(slotState.Current.Handle, record.Handle) Then slotState.Current = Nothing
        End Sub

        Private Sub RemoveRecordMaps(handle As DRAVOLIOFloatHandle)
            Dim key = GetIdentityKey(handle)
            _recordsByIdentity.Remove(key)
            _sessionsByIdentity.Remove(key)
        End Sub

        Private Function TryFindRecord(handle As DRAVOLIOFloatHandle, ByRef record As DRAVOLIOFloatLifecycleRecord) As Boolean
            record = Nothing
            If handle Is Nothing Then Return False
            ' Lookup is by Id and Generation only, so a different handle instance with the same
            ' pair finds the registered record.
            Return _recordsByIdentity.TryGetValue(GetIdentityKey(handle), record)
        End Function

        Private Function IsRecordActive(record As DRAVOLIOFloatLifecycleRecord) As Boolean
            If record Is Nothing OrElse record.Handle Is Nothing Then Return False
            ' Takes the lock itself; callers that already hold it use IsRecordActiveLocked.
            SyncLock _state.SyncRoot
                Return IsRecordActiveLocked(record)
            End SyncLock
        End Function

        Private Function IsRecordActiveLocked(record As DRAVOLIOFloatLifecycleRecord) As Boolean
            If record Is Nothing OrElse record.Handle Is Nothing Then Return False
            Dim existing As DRAVOLIOFloatLifecycleRecord = Nothing
            If Not TryFindRecord(record.Handle, existing) Then Return False
            ' Requires the map entry for the key to be this very instance and the state to be
            ' neither Closed nor Disposed, so Opening and Closing both count as active.
            Return ReferenceEquals(existing, record) AndAlso record.State <> DRAVOLIOFloatLifecycleState.Closed AndAlso record.State <> DRAVOLIOFloatLifecycleState.Disposed
        End Function

        ''' <summary>
        ''' Promotes queued requests outside the runtime lock after opening them through the normal pipeline.
        ''' </summary>
        Private Sub ProcessQueueForSlotOutside(slot As DRAVOLIOFloatSlot)
            ' Opens at most one queued request per call. Each pass stops if the slot is occupied
            ' or the queue is empty. Items that are null, rejected by policy, or given any action
            ' other than Allow are dropped, and the next item is tried. For example, with queue [A
            ' rejected, B allowed], A is discarded and B is opened.
            Dim pendingOpen As OpenWork
            Dim discarded As Boolean
            Do
                pendingOpen = Nothing
                discarded = False
                SyncLock _state.SyncRoot
                    Dim slotState = _state.GetSlotState(slot)
                    If slotState.HasCurrent Then Return

                    Dim item As DRAVOLIOFloatQueueItem = Nothing
                    If Not slotState.TryDequeue(item) Then Return
                    If item Is Nothing OrElse item.ResolvedRequest Is Nothing Then
                        discarded = True
                        ' Continue Do leaves the lock and re-evaluates Loop While with discarded
                        ' True, so the next item is tried.
                        Continue Do
                    End If

                    Dim decision = _policy.CanShow(_state, item.ResolvedRequest)
                    If Not decision.Allowed Then
                        discarded = True
                        Continue Do
                    End If

                    Select Case decision.Action
                        Case DRAVOLIOFloatPolicyAction.Allow
                            pendingOpen = PrepareOpenResolvedRequest(item.ResolvedRequest)
                        Case Else
                            discarded = True
                    End Select
                End SyncLock
            Loop While discarded

            ' The open runs outside the lock with its own failure handling, and an exception it
            ' rethrows propagates to whichever close triggered the promotion.
            If pendingOpen IsNot Nothing Then ExecuteOpenWork(pendingOpen)
        End Sub

        ''' <summary>
        ''' Processes queues in deterministic first-seen slot order.
        ''' </summary>
        Private Sub ProcessAllQueuesOutside()
            ' The slots are copied under the lock and processed afterwards, since each
            ' ProcessQueueForSlotOutside call takes the lock itself and may open floats outside
            ' it.
            Dim slots = New List(Of DRAVOLIOFloatSlot)()
            SyncLock _state.SyncRoot
                For Each slotState In _state.GetAllSlotStates()
                    slots.Add(slotState.Slot)
                Next
            End SyncLock

            For Each slot In slots
                ProcessQueueForSlotOutside(slot)
            Next
        End Sub

        Private Shared Function ResultFromCloseReason(reason As DRAVOLIOFloatCloseReason) As DRAVOLIOFloatResult
            ' Maps close reasons to default results. Accepted gives Accepted with no value,
            ' Cancelled gives Cancelled, Failed gives a Failed result, and the listed dismissal
            ' reasons such as EscapeKey or Replaced give Dismissed.
            Select Case reason
                Case DRAVOLIOFloatCloseReason.Accepted
                    Return DRAVOLIOFloatResult.Accepted(Nothing)
                Case DRAVOLIOFloatCloseReason.Cancelled
                    Return DRAVOLIOFloatResult.Cancelled()
                Case DRAVOLIOFloatCloseReason.Programmatic,
                     DRAVOLIOFloatCloseReason.EscapeKey,
                     DRAVOLIOFloatCloseReason.OutsidePointer,
                     DRAVOLIOFloatCloseReason.Replaced,
                     DRAVOLIOFloatCloseReason.OwnerDisposed,
                     DRAVOLIOFloatCloseReason.CloseAll,
                     DRAVOLIOFloatCloseReason.SystemShutdown
                    Return DRAVOLIOFloatResult.Dismissed()
                Case DRAVOLIOFloatCloseReason.Failed
                    Return DRAVOLIOFloatResult.Failed(String.Empty)
                ' Reasons that are not listed yield DRAVOLIOFloatResult.None.
                Case Else
                    Return DRAVOLIOFloatResult.None
            End Select
        End Function

        Private Shared Function GetIdentityKey(handle As DRAVOLIOFloatHandle) As String
            If handle Is Nothing Then Return String.Empty
            ' The invariant culture keeps the key stable across locales. For example, Id 7 with
            ' Generation 3 gives "7:3", while the same Id with Generation 4 is a different float.
            Return handle.Id.ToString(CultureInfo.InvariantCulture) & ":" & handle.Generation.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return False
            ' Compares Id and Generation only, matching GetIdentityKey, so it agrees with map
            ' lookups.
            Return left.Id = right.Id AndAlso left.Generation = right.Generation
        End Function

        Private Shared Function NormalizeOwner(ownerKey As String) As String
            ' Null becomes empty and surrounding whitespace is removed, so owner keys compare the
            ' same when stored and when searched.
            Return If(ownerKey Is Nothing, String.Empty, ownerKey.Trim())
        End Function

    End Class

End Namespace
