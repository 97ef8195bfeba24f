' Manages the lifecycle of floats. Each show request is resolved and checked by the policy engine,
' then opened, queued behind the slot's current float, used to replace that float, or answered
' with the existing handle. The work happens in two phases. Under _state.SyncRoot, the Prepare
' methods assign ids, update the record and session maps and the slot state, and package an
' OpenWork or CloseWork. Outside the lock, the Execute methods attach or detach content, add or
' remove host records, run transitions and invoke callbacks. Closing a float first closes its
' ParentFloat-scoped children, depth first, and a queue-processing close then opens the next
' allowed request for that slot.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports ZenleNor.Diagnostics
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' All reads and writes of the two identity maps and of slot state happen while holding
    ''' _state.SyncRoot, which is the only lock this class uses.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatCoordinator
        Private ReadOnly _registry As DRAVOLIOFloatRegistry
        Private ReadOnly _state As DRAVOLIOFloatRuntimeState
        Private ReadOnly _policy As DRAVOLIOFloatPolicyEngine
        Private ReadOnly _host As DRAVOLIOFloatHost
        ''' <summary>
        ''' Keyed by GetIdentityKey, so the id and the generation together pick out a record; a
        ''' handle from an earlier generation of the same id finds nothing.
        ''' </summary>
        Private ReadOnly _recordsByIdentity As New Dictionary(Of String, DRAVOLIOFloatLifecycleRecord)(StringComparer.Ordinal)
        ''' <summary>
        ''' Uses the same keys as _recordsByIdentity. Entries are added together in
        ''' PrepareOpenResolvedRequest and removed together in RemoveRecordMaps, so the two maps
        ''' stay in step.
        ''' </summary>
        Private ReadOnly _sessionsByIdentity As New Dictionary(Of String, DRAVOLIOFloatSession)(StringComparer.Ordinal)
        Private ReadOnly _transitionEngine As DRAVOLIOFloatTransitionEngine
        Private ReadOnly _focusManager As DRAVOLIOFloatFocusManager

        ''' <summary>
        ''' Carries what PrepareOpenResolvedRequest built under the lock to ExecuteOpenWork, which
        ''' runs outside it.
        ''' </summary>
        Private NotInheritable Class OpenWork
            Friend Property Record As DRAVOLIOFloatLifecycleRecord
            Friend Property Session As DRAVOLIOFloatSession
        End Class

        ''' <summary>
        ''' Carries a prepared close to ExecuteCloseWork, which runs outside the lock. ProcessQueue
        ''' decides whether the slot's queue is drained after the close completes. ChildCloseWorks
        ''' holds the closes of ParentFloat children, which run before this one.
        ''' </summary>
        Private NotInheritable Class CloseWork
            Friend Property Record As DRAVOLIOFloatLifecycleRecord
            Friend Property Session As DRAVOLIOFloatSession
            Friend Property ProcessQueue As Boolean
            Friend Property QueueSlot As DRAVOLIOFloatSlot
            Friend ReadOnly Property ChildCloseWorks As List(Of CloseWork) = New List(Of CloseWork)()
        End Class

        ''' <summary>
        ''' Every collaborator is required, and a missing one fails at construction rather than at
        ''' first use.
        ''' </summary>
        Friend Sub New(registry As DRAVOLIOFloatRegistry,
                       state As DRAVOLIOFloatRuntimeState,
                       policy As DRAVOLIOFloatPolicyEngine,
                       host As DRAVOLIOFloatHost,
                       transitionEngine As DRAVOLIOFloatTransitionEngine,
                       focusManager As DRAVOLIOFloatFocusManager)
            If registry Is Nothing Then
                Throw New ArgumentNullException(NameOf(registry))
            End If

            If state Is Nothing Then
                Throw New ArgumentNullException(NameOf(state))
            End If

            If policy Is Nothing Then
                Throw New ArgumentNullException(NameOf(policy))
            End If

            If host Is Nothing Then
                Throw New ArgumentNullException(NameOf(host))
            End If

            If transitionEngine Is Nothing Then
                Throw New ArgumentNullException(NameOf(transitionEngine))
            End If

            If focusManager Is Nothing Then
                Throw New ArgumentNullException(NameOf(focusManager))
            End If

            _registry = registry
            _state = state
            _policy = policy
            _host = host
            _transitionEngine = transitionEngine
            _focusManager = focusManager
        End Sub

        ''' <summary>
        ''' Throwing form of ShowEx: a Rejected status becomes an InvalidOperationException carrying
        ''' the policy reason. Queued, Reused and Opened results return whatever handle the result
        ''' carries.
        ''' </summary>
        Friend Function Show(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
            Dim result As DRAVOLIOFloatShowResult = ShowEx(request)
            If result Is Nothing Then
                Return Nothing
            End If

            If result.Status = DRAVOLIOFloatShowStatus.Rejected Then
                Throw New InvalidOperationException("Float show rejected: " & result.Reason)
            End If

            Return result.Handle
        End Function

        ''' <summary>
        ''' Resolution and the registry lookup run before the lock is taken; only the policy
        ''' decision and the state changes run inside it. Every branch that continues past the lock
        ''' leaves at most one of reusedHandle, pendingClose or pendingOpen set, and the code after
        ''' the lock acts on that.
        ''' </summary>
        Friend Function ShowEx(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatShowResult
            If request Is Nothing Then
                Throw New ArgumentNullException(NameOf(request))
            End If

            Dim resolved As DRAVOLIOFloatResolvedRequest = DRAVOLIOFloatResolvedRequest.Create(_registry.Find(request.FloatKey), request)
            Dim pendingOpen As OpenWork = Nothing
            Dim pendingClose As CloseWork = Nothing
            Dim reusedHandle As DRAVOLIOFloatHandle = Nothing
            Dim replacementRequested As Boolean = False

            SyncLock _state.SyncRoot
                ' The decision is made against live state under the lock, so no other show or
                ' close can change the slot between the check and the preparation.
                Dim decision As DRAVOLIOFloatPolicyDecision = _policy.CanShow(_state, resolved)
                If Not decision.Allowed Then
                    Return DRAVOLIOFloatShowResult.Rejected(decision.Reason)
                End If

                Select Case decision.Action
                    Case DRAVOLIOFloatPolicyAction.Allow
                        pendingOpen = PrepareOpenResolvedRequest(resolved)

                    Case DRAVOLIOFloatPolicyAction.Queue
                        ' The request waits in the slot's queue and opens only when a
                        ' queue-processing close empties that slot.
                        EnqueueResolvedRequest(resolved)
                        Return DRAVOLIOFloatShowResult.Queued(decision.Reason)

                    ' The current float is prepared for close with processQueue False. Its close
                    ' therefore does not let a queued request take the slot ahead of this one.
                    ' With an empty slot, or a float already closing there, this case falls through
                    ' to a plain open below.
                    Case DRAVOLIOFloatPolicyAction.Replace
                        Dim slotState As DRAVOLIOFloatSlotState = _state.GetSlotState(resolved.Slot)
                        If slotState.Current IsNot Nothing AndAlso slotState.Current.State <> DRAVOLIOFloatLifecycleState.Closing Then
                            replacementRequested = True
                            pendingClose = PrepareCloseInternal(slotState.Current, DRAVOLIOFloatCloseReason.Replaced, False, Nothing, False)
                        End If

                    ' Handled exactly like Replace: the slot's current float is closed with reason
                    ' Replaced and without draining the queue.
                    Case DRAVOLIOFloatPolicyAction.CloseSameOwnerThenShow
                        Dim slotState As DRAVOLIOFloatSlotState = _state.GetSlotState(resolved.Slot)
                        If slotState.Current IsNot Nothing AndAlso slotState.Current.State <> DRAVOLIOFloatLifecycleState.Closing Then
                            replacementRequested = True
                            pendingClose = PrepareCloseInternal(slotState.Current, DRAVOLIOFloatCloseReason.Replaced, False, Nothing, False)
                        End If

                    ' Returns the handle already in the slot without opening anything. If the slot
                    ' turns out to be empty, reusedHandle stays Nothing and the request falls
                    ' through to a fresh open below.
                    Case DRAVOLIOFloatPolicyAction.Reuse
                        Dim slotState As DRAVOLIOFloatSlotState = _state.GetSlotState(resolved.Slot)
                        If slotState.Current IsNot Nothing Then
                            reusedHandle = slotState.Current.Handle
                        End If

                    Case Else
                        Return DRAVOLIOFloatShowResult.Rejected("Unsupported policy action: " & decision.Action.ToString())
                End Select
            End SyncLock

            If reusedHandle IsNot Nothing Then
                Return DRAVOLIOFloatShowResult.Reused(reusedHandle)
            End If

            ' A replacement was needed but PrepareCloseInternal returned Nothing because the
            ' policy refused the close. The new float is not opened over the old one.
            If replacementRequested AndAlso pendingClose Is Nothing Then
                Return DRAVOLIOFloatShowResult.Rejected("Current Float could not be closed for replacement.")
            End If

            ' The old float's close is started before the new open is prepared. Its completion
            ' clears the slot only if the slot still holds the old handle, so a new float placed
            ' there in the meantime is not removed.
            If pendingClose IsNot Nothing Then
                ExecuteCloseWork(pendingClose)
            End If

            ' The Replace and Reuse paths reach here without prepared open work. The lock is taken
            ' again so the open is prepared against the state left after the close was started.
            If pendingOpen Is Nothing Then
                SyncLock _state.SyncRoot
                    pendingOpen = PrepareOpenResolvedRequest(resolved)
                End SyncLock
            End If

            Return DRAVOLIOFloatShowResult.Opened(ExecuteOpenWork(pendingOpen))
        End Function

        ''' <summary>
        ''' Returns True only when a registered record was found and the policy allowed the close.
        ''' The close is queue-processing, so the next queued request for the slot may open once it
        ''' completes.
        ''' </summary>
        Friend Function Close(handle As DRAVOLIOFloatHandle,
                              reason As DRAVOLIOFloatCloseReason,
                              requestedBySession As Boolean) As Boolean
            If handle Is Nothing Then
                Return False
            End If

            Dim work As CloseWork = Nothing
            SyncLock _state.SyncRoot
                Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
                If Not TryFindRecord(handle, record) Then
                    Return False
                End If

                ' Returns Nothing when the policy refuses, and the method then reports False.
                work = PrepareCloseInternal(record, reason, requestedBySession, Nothing, True)
            End SyncLock

            If work Is Nothing Then
                Return False
            End If

            ExecuteCloseWork(work)
            Return True
        End Function

        ''' <summary>
        ''' Used when content finishes on its own. The close is marked as session-requested, and the
        ''' session's result is stored as the float's result instead of one derived from
        ''' closeReason.
        ''' </summary>
        Friend Sub CompleteFromSession(handle As DRAVOLIOFloatHandle,
                                       result As DRAVOLIOFloatResult,
                                       closeReason As DRAVOLIOFloatCloseReason)
            If handle Is Nothing Then
                Return
            End If

            Dim work As CloseWork = Nothing
            SyncLock _state.SyncRoot
                Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
                If Not TryFindRecord(handle, record) Then
                    Return
                End If

                work = PrepareCloseInternal(record, closeReason, True, result, True)
            End SyncLock

            If work IsNot Nothing Then
                ExecuteCloseWork(work)
            End If
        End Sub

        ''' <summary>
        ''' Returns SKRect.Empty for an unknown or closed handle, so stale sessions cannot read the
        ''' host's area.
        ''' </summary>
        Friend Function GetAvailableBoundsPxFromSession(handle As DRAVOLIOFloatHandle) As SKRect
            If Not IsHandleActive(handle) Then
                Return SKRect.Empty
            End If

            Return _host.AvailableBoundsPx
        End Function

        ''' <summary>
        ''' boundsPx is cleared first, so a caller sees SKRect.Empty whenever this returns False.
        ''' </summary>
        Friend Function TryGetBoundsPxFromSession(handle As DRAVOLIOFloatHandle, ByRef boundsPx As SKRect) As Boolean
            boundsPx = SKRect.Empty
            If Not IsHandleActive(handle) Then
                Return False
            End If

            Return _host.TryGetBoundsPx(handle, boundsPx)
        End Function

        ''' <summary>
        ''' Rejects empty or degenerate rectangles before calling the host. For example, a width of
        ''' 1.0 is refused, while 1.5 by 40 is passed on.
        ''' </summary>
        Friend Function TrySetBoundsPxFromSession(handle As DRAVOLIOFloatHandle, boundsPx As SKRect) As Boolean
            If Not IsHandleActive(handle) Then
                Return False
            End If

            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                Return False
            End If

            Return _host.TrySetBoundsPx(handle, boundsPx)
        End Function

        ''' <summary>
        ''' A session whose float has closed cannot cause a repaint.
        ''' </summary>
        Friend Sub RequestInvalidateFromSession(handle As DRAVOLIOFloatHandle)
            If IsHandleActive(handle) Then
                _host.RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Nothing options resets the shield to a clone of None. The shield is stored on the
        ''' record's resolved request under the lock.
        ''' </summary>
        Friend Sub SetShieldFromSession(handle As DRAVOLIOFloatHandle, options As DRAVOLIOFloatShieldOptions)
            If handle Is Nothing Then
                Return
            End If

            SyncLock _state.SyncRoot
                Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
                If Not TryFindRecord(handle, record) Then
                    Return
                End If

                If record.ResolvedRequest Is Nothing Then
                    Return
                End If

                record.ResolvedRequest.Shield = If(options Is Nothing, DRAVOLIOFloatShieldOptions.None.Clone(), options.Clone())
            End SyncLock
        End Sub

        Friend Function IsOpen(handle As DRAVOLIOFloatHandle) As Boolean
            If handle Is Nothing Then
                Return False
            End If

            SyncLock _state.SyncRoot
                Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
                If Not TryFindRecord(handle, record) Then
                    Return False
                End If

                ' A float still playing its open transition is already on screen and counts as open.
                Return record.State = DRAVOLIOFloatLifecycleState.Open OrElse record.State = DRAVOLIOFloatLifecycleState.Opening
            End SyncLock
        End Function

        ''' <summary>
        ''' Unknown or empty owner keys close nothing and return 0. The count covers only records
        ''' that match the owner and that the policy let close; their ParentFloat children close too
        ''' but are not counted.
        ''' </summary>
        Friend Function CloseByOwner(ownerKey As String, reason As DRAVOLIOFloatCloseReason) As Integer
            Dim owner As DRAVOLIOFloatOwnerToken = DRAVOLIOFloatOwnerToken.FromKey(ownerKey)
            If owner.IsEmpty Then
                Return 0
            End If

            Dim closedCount As Integer = 0
            Dim works As New List(Of CloseWork)()

            SyncLock _state.SyncRoot
                ' The loop walks a snapshot list of the map's values instead of the map itself.
                Dim records As New List(Of DRAVOLIOFloatLifecycleRecord)(_recordsByIdentity.Values)
                For Each record As DRAVOLIOFloatLifecycleRecord In records
                    If record IsNot Nothing AndAlso
                       record.Handle IsNot Nothing AndAlso
                       DRAVOLIOFloatOwnerToken.Same(record.Handle.OwnerToken, owner) Then
                        ' processQueue is False so that no slot refills while this owner's floats
                        ' are still being closed. The queues are drained once, at the end.
                        Dim work As CloseWork = PrepareCloseInternal(record, reason, False, Nothing, False)
                        If work IsNot Nothing Then
                            works.Add(work)
                            closedCount += 1
                        End If
                    End If
                Next
            End SyncLock

            For Each work As CloseWork In works
                ExecuteCloseWork(work)
            Next

            ' A slot whose close transition has not completed yet still has a current record, and
            ' its queue is skipped.
            ProcessAllQueuesOutside()
            Return closedCount
        End Function

        ''' <summary>
        ''' Must be called under _state.SyncRoot. It allocates a fresh id and generation and
        ''' registers the record and session under their identity key. It also makes the record the
        ''' slot's current float, replacing any previous reference. The handle starts in Requested
        ''' state, and the record moves to Opening before any content is attached.
        ''' </summary>
        Private Function PrepareOpenResolvedRequest(resolved As DRAVOLIOFloatResolvedRequest) As OpenWork
            Dim handle As New DRAVOLIOFloatHandle(_state.NextHandleId(),
        _state.NextGeneration(),
        resolved.Request.FloatKey.Trim(),
        resolved.Request.OwnerToken.Key,
        resolved.Request.OwnerToken,
        resolved.Slot,
        resolved.Layer,
        resolved.Scope,
        DRAVOLIOFloatLifecycleState.Requested,
        AddressOf RequestCloseFromHandle)

            Dim record As New DRAVOLIOFloatLifecycleRecord(handle, resolved)
            Dim session As New DRAVOLIOFloatSession(Me, handle)

            Dim key As String = GetIdentityKey(handle)
            _recordsByIdentity(key) = record
            _sessionsByIdentity(key) = session
            _state.GetSlotState(resolved.Slot).Current = record
            record.SetState(DRAVOLIOFloatLifecycleState.Opening)
            Return New OpenWork With {.Record = record, .Session = session}
        End Function
        ''' <summary>
        ''' Content attach and the host add run outside the lock, because content code may call back
        ''' into this coordinator. If the record was closed during those calls, the handle is
        ''' returned without the transition running.
        ''' </summary>
        Private Function ExecuteOpenWork(work As OpenWork) As DRAVOLIOFloatHandle
            If work Is Nothing OrElse work.Record Is Nothing Then
                Return Nothing
            End If

            Try
                ' Throws when the request has no content. The Catch below then undoes the
                ' registration made by PrepareOpenResolvedRequest.
                AttachContentSession(work.Record, work.Session)

                ' Content may close its own float while attaching. In that case the float is never
                ' added to the host.
                If Not IsRecordActive(work.Record) Then
                    Return work.Record.Handle
                End If

                _host.AddRecord(work.Record)

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                Nothing,
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                "ExecuteOpenWork")
                ' Cleanup runs before the rethrow, so a failed open leaves no registered record,
                ' no slot reference and no attached session behind.
                CleanupFailedOpen(work)
                Throw
            End Try

            SyncLock _state.SyncRoot
                If Not IsRecordActiveLocked(work.Record) Then
                    Return work.Record.Handle
                End If

                ' Focus is captured only once the float is in the host, and under the lock so a
                ' concurrent close cannot slip in between the check and the capture.
                _focusManager.CaptureForOpening(work.Record, Nothing)
            End SyncLock
            ' The completion can run after a close has begun. The record becomes Open only if it
            ' is still registered and not Closing, Closed or Disposed. The opened callback runs
            ' outside the lock.
            _transitionEngine.RunOpenTransition(work.Record, Sub()
                                                             SyncLock _state.SyncRoot
                                                                 If Not IsRecordActiveLocked(work.Record) OrElse
                                                                    work.Record.State = DRAVOLIOFloatLifecycleState.Closing Then
                                                                     Return
                                                                 End If

                                                                 work.Record.SetState(DRAVOLIOFloatLifecycleState.Open)
                                                             End SyncLock

                                                             ' IsOpen takes the lock again after it was released.
                                                             ' A close that starts in that gap suppresses the
                                                             ' opened callback.
                                                             If IsOpen(work.Record.Handle) Then
                                                                 InvokeOpenedCallback(work.Record)
                                                             End If
                                                         End Sub)
            Return work.Record.Handle
        End Function

        ''' <summary>
        ''' Queue items get an increasing sequence number from the shared state along with the
        ''' resolved request.
        ''' </summary>
        Private Sub EnqueueResolvedRequest(resolved As DRAVOLIOFloatResolvedRequest)
            Dim slotState As DRAVOLIOFloatSlotState = _state.GetSlotState(resolved.Slot)
            Dim item As New DRAVOLIOFloatQueueItem(_state.NextQueueSequence(), resolved)
            slotState.Enqueue(item)
        End Sub

        ''' <summary>
        ''' Must be called under _state.SyncRoot. It returns Nothing when the policy refuses. On
        ''' success the record is moved to Closing at once, so later shows and IsOpen see it as
        ''' leaving even though the transition has not yet run.
        ''' </summary>
        Private Function PrepareCloseInternal(record As DRAVOLIOFloatLifecycleRecord,
                                         reason As DRAVOLIOFloatCloseReason,
                                         requestedBySession As Boolean,
                                         explicitResult As DRAVOLIOFloatResult,
                                         processQueue As Boolean) As CloseWork
            If record Is Nothing Then
                Return Nothing
            End If

            Dim decision As DRAVOLIOFloatPolicyDecision =
                _policy.CanClose(record, reason, requestedBySession)

            If Not decision.Allowed Then
                Return Nothing
            End If

            ' An explicit result wins. Otherwise a missing or None result is derived from the
            ' reason. An existing result is kept, and only its reason changes: a float already
            ' holding an Accepted result that is then closed by EscapeKey still reports Accepted,
            ' with reason EscapeKey.
            If explicitResult IsNot Nothing Then
                record.SetResult(explicitResult, reason)
            ElseIf record.Result Is Nothing OrElse record.Result.Status = DRAVOLIOFloatResultStatus.None Then
                record.SetResult(ResultFromCloseReason(reason), reason)
            Else
                record.CloseReason = reason
            End If

            record.SetState(DRAVOLIOFloatLifecycleState.Closing)

            Dim identityKey As String = GetIdentityKey(record.Handle)
            Dim session As DRAVOLIOFloatSession = Nothing
            ' The session may already be gone, in which case Session stays Nothing and detach
            ' skips only the session's own Detach.
            _sessionsByIdentity.TryGetValue(identityKey, session)

            Dim work As New CloseWork With {
            .Record = record,
            .Session = session,
            .ProcessQueue = processQueue,
            .QueueSlot = record.Handle.Slot
        }
            ' This recurses through PrepareCloseInternal, so grandchildren end up nested inside
            ' the children's CloseWork.
            AddChildCloseWorks(work)
            Return work
        End Function

        ''' <summary>
        ''' Children are executed before the parent's transition starts, depth first, so a child's
        ''' close begins before its parent's.
        ''' </summary>
        Private Sub ExecuteCloseWork(work As CloseWork)
            If work Is Nothing OrElse work.Record Is Nothing Then
                Return
            End If

            For Each childWork As CloseWork In work.ChildCloseWorks
                ExecuteCloseWork(childWork)
            Next

            ' The completion callback does the state changes under the lock: focus release, slot
            ' and map removal, and the Closed state. Host removal, content detach, the closed
            ' callback and queue processing then run outside the lock.
            _transitionEngine.RunCloseTransition(work.Record, Sub()
                                                                  SyncLock _state.SyncRoot
                                                                      _focusManager.ReleaseForClosing(work.Record.Handle, Nothing)
                                                                      RemoveRecordFromSlot(work.Record)
                                                                      RemoveRecordMaps(work.Record.Handle)
                                                                      work.Record.SetState(DRAVOLIOFloatLifecycleState.Closed)
                                                                  End SyncLock

                                                                  _host.RemoveRecord(work.Record.Handle)
                                                                  DetachContentSession(work.Record, work.Session)
                                                                  InvokeClosedCallback(work.Record)

                                                                  If work.ProcessQueue Then
                                                                      ProcessQueueForSlotOutside(work.QueueSlot)
                                                                  End If
                                                              End Sub)
        End Sub

        ''' <summary>
        ''' Undoes PrepareOpenResolvedRequest and a partial ExecuteOpenWork. Focus is not released
        ''' because it is captured only after the attach and the host add succeed.
        ''' </summary>
        Private Sub CleanupFailedOpen(work As OpenWork)
            If work Is Nothing OrElse work.Record Is Nothing Then
                Return
            End If

            SyncLock _state.SyncRoot
                RemoveRecordFromSlot(work.Record)
                RemoveRecordMaps(work.Record.Handle)
                work.Record.SetState(DRAVOLIOFloatLifecycleState.Closed)
            End SyncLock

            ' Each external step is guarded on its own, so a host failure does not skip the
            ' content detach. The original open exception is what the caller rethrows.
            Try
                _host.RemoveRecord(work.Record.Handle)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                Nothing,
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                "CleanupFailedOpen")
            End Try

            Try
                DetachContentSession(work.Record, work.Session)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                Nothing,
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                "CleanupFailedOpen")
            End Try
        End Sub
        ''' <summary>
        ''' Must be called under _state.SyncRoot. Children close with reason OwnerDisposed and
        ''' without draining their queues, so by default their result is Dismissed. A child whose
        ''' close the policy refuses is left open.
        ''' </summary>
        Private Sub AddChildCloseWorks(parentWork As CloseWork)
            If parentWork Is Nothing OrElse parentWork.Record Is Nothing Then
                Return
            End If

            Dim records As List(Of DRAVOLIOFloatLifecycleRecord)
            ' Works on a snapshot of the map's values rather than the live map.
            records = New List(Of DRAVOLIOFloatLifecycleRecord)(_recordsByIdentity.Values)

            For Each candidate As DRAVOLIOFloatLifecycleRecord In records
                If candidate Is Nothing OrElse candidate.Handle Is Nothing Then
                    Continue For
                End If

                If ReferenceEquals(candidate, parentWork.Record) Then
                    Continue For
                End If

                If Not IsDirectChildOf(candidate, parentWork.Record.Handle) Then
                    Continue For
                End If

                Dim childWork As CloseWork =
                PrepareCloseInternal(candidate,
                                     DRAVOLIOFloatCloseReason.OwnerDisposed,
                                     False,
                                     Nothing,
                                     False)

                If childWork IsNot Nothing Then
                    parentWork.ChildCloseWorks.Add(childWork)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Matches only floats whose own request names parentHandle as their parent, comparing both
        ''' id and generation. Deeper descendants are reached through the recursion in
        ''' AddChildCloseWorks.
        ''' </summary>
        Private Shared Function IsDirectChildOf(candidate As DRAVOLIOFloatLifecycleRecord, parentHandle As DRAVOLIOFloatHandle) As Boolean
            If candidate Is Nothing OrElse
           candidate.ResolvedRequest Is Nothing OrElse
           candidate.ResolvedRequest.Request Is Nothing OrElse
           parentHandle Is Nothing Then
                Return False
            End If

            If candidate.ResolvedRequest.Scope <> DRAVOLIOFloatScope.ParentFloat Then
                Return False
            End If

            Return IsSameHandle(candidate.ResolvedRequest.Request.ParentHandle, parentHandle)
        End Function
        Private Function RequestCloseFromHandle(handle As DRAVOLIOFloatHandle,
                                        reason As DRAVOLIOFloatCloseReason) As Boolean
            Return Close(handle, reason, False)
        End Function

        ''' <summary>
        ''' Attach order is the base session first, then the session-aware interface.
        ''' DetachContentSession undoes them in reverse.
        ''' </summary>
        Private Sub AttachContentSession(record As DRAVOLIOFloatLifecycleRecord, session As DRAVOLIOFloatSession)
            Dim content As IMASFloatContent = record.ResolvedRequest.Request.Content
            If content Is Nothing Then
                Throw New InvalidOperationException("Float content is required.")
            End If

            content.AttachSession(session)

            Dim sessionAware As IMASFloatSessionAware = TryCast(content, IMASFloatSessionAware)
            If sessionAware IsNot Nothing Then
                sessionAware.AttachFloatSession(session)
            End If
        End Sub

        ''' <summary>
        ''' Tolerates records with a missing request, so CleanupFailedOpen can call it on a partly
        ''' built open.
        ''' </summary>
        Private Sub DetachContentSession(record As DRAVOLIOFloatLifecycleRecord, session As DRAVOLIOFloatSession)
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then
                Return
            End If

            If session IsNot Nothing Then
                session.Detach()
            End If

            Dim content As IMASFloatContent = record.ResolvedRequest.Request.Content
            If content IsNot Nothing Then
                Dim sessionAware As IMASFloatSessionAware = TryCast(content, IMASFloatSessionAware)
                If sessionAware IsNot Nothing Then
                    sessionAware.DetachFloatSession()
                End If

                content.DetachSession()
            End If
        End Sub

        ''' <summary>
        ''' Exceptions from the caller's callback are logged and swallowed, so a faulty handler
        ''' cannot stop the lifecycle from finishing.
        ''' </summary>
        Private Sub InvokeOpenedCallback(record As DRAVOLIOFloatLifecycleRecord)
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then
                Return
            End If

            Dim callback As Action(Of DRAVOLIOFloatHandle) = record.ResolvedRequest.Request.OnOpened
            If callback Is Nothing Then
                Return
            End If

            Try
                callback(record.Handle)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOFloatCoordinator.OnOpened")
            End Try
        End Sub

        ''' <summary>
        ''' The args carry the handle, the final result and the close reason that
        ''' PrepareCloseInternal settled on. Exceptions are swallowed as in the opened callback.
        ''' </summary>
        Private Sub InvokeClosedCallback(record As DRAVOLIOFloatLifecycleRecord)
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then
                Return
            End If

            Dim callback As Action(Of DRAVOLIOFloatClosedEventArgs) = record.ResolvedRequest.Request.OnClosed
            If callback Is Nothing Then
                Return
            End If

            Dim args As New DRAVOLIOFloatClosedEventArgs(record.Handle, record.Result, record.CloseReason)
            Try
                callback(args)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOFloatCoordinator.OnClosed")
            End Try
        End Sub

        ''' <summary>
        ''' Clears the slot only if it still points at this handle, so a replacement already placed
        ''' in the slot survives the old float's completion.
        ''' </summary>
        Private Sub RemoveRecordFromSlot(record As DRAVOLIOFloatLifecycleRecord)
            If record Is Nothing Then
                Return
            End If

            Dim slotState As DRAVOLIOFloatSlotState = _state.GetSlotState(record.Handle.Slot)
            If slotState.Current IsNot Nothing AndAlso IsSameHandle(slotState.Current.Handle, record.Handle) Then
                slotState.Current = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Removing a missing key does nothing, so repeated cleanup of the same handle is harmless.
        ''' </summary>
        Private Sub RemoveRecordMaps(handle As DRAVOLIOFloatHandle)
            Dim key As String = GetIdentityKey(handle)
            _recordsByIdentity.Remove(key)
            _sessionsByIdentity.Remove(key)
        End Sub

        ''' <summary>
        ''' Lookup uses the id and generation key. A handle whose record has closed, or one from
        ''' another generation, finds nothing.
        ''' </summary>
        Private Function TryFindRecord(handle As DRAVOLIOFloatHandle, ByRef record As DRAVOLIOFloatLifecycleRecord) As Boolean
            record = Nothing
            If handle Is Nothing Then
                Return False
            End If

            Return _recordsByIdentity.TryGetValue(GetIdentityKey(handle), record)
        End Function

        ''' <summary>
        ''' Counts every registered state except Closed and Disposed, including Requested, Opening
        ''' and Closing. This is wider than IsOpen, so a session can still act during its close
        ''' transition.
        ''' </summary>
        Private Function IsHandleActive(handle As DRAVOLIOFloatHandle) As Boolean
            If handle Is Nothing Then
                Return False
            End If

            SyncLock _state.SyncRoot
                Dim current As DRAVOLIOFloatLifecycleRecord = Nothing
                If Not TryFindRecord(handle, current) Then
                    Return False
                End If

                Return current IsNot Nothing AndAlso
                   current.State <> DRAVOLIOFloatLifecycleState.Closed AndAlso
                   current.State <> DRAVOLIOFloatLifecycleState.Disposed
            End SyncLock
        End Function

        Private Function IsRecordActive(record As DRAVOLIOFloatLifecycleRecord) As Boolean
            If record Is Nothing OrElse record.Handle Is Nothing Then
                Return False
            End If

            SyncLock _state.SyncRoot
                Return IsRecordActiveLocked(record)
            End SyncLock
        End Function

        ''' <summary>
        ''' Caller must hold _state.SyncRoot. ReferenceEquals makes sure the map still holds this
        ''' exact record object and not another one under the same key.
        ''' </summary>
        Private Function IsRecordActiveLocked(record As DRAVOLIOFloatLifecycleRecord) As Boolean
            If record Is Nothing OrElse record.Handle Is Nothing Then
                Return False
            End If

            Dim current As DRAVOLIOFloatLifecycleRecord = Nothing
            If Not TryFindRecord(record.Handle, current) Then
                Return False
            End If

            Return ReferenceEquals(current, record) AndAlso
               record.State <> DRAVOLIOFloatLifecycleState.Closed AndAlso
               record.State <> DRAVOLIOFloatLifecycleState.Disposed
        End Function

        ''' <summary>
        ''' Opens at most one queued request per call. Entries that are empty, refused by the policy
        ''' or given any action other than Allow are dequeued and dropped. For a queue of A
        ''' (refused), B (Allow) and C, A is dropped, B opens and C stays queued.
        ''' </summary>
        Private Sub ProcessQueueForSlotOutside(slot As DRAVOLIOFloatSlot)
            Do
                Dim work As OpenWork = Nothing
                Dim shouldContinue As Boolean = False

                SyncLock _state.SyncRoot
                    Dim slotState As DRAVOLIOFloatSlotState = _state.GetSlotState(slot)
                    ' A slot that already holds a float stops the drain, leaving the queue
                    ' untouched.
                    If slotState.HasCurrent Then
                        Exit Do
                    End If

                    Dim item As DRAVOLIOFloatQueueItem = Nothing
                    If Not slotState.TryDequeue(item) Then
                        Exit Do
                    End If

                    If item Is Nothing OrElse item.ResolvedRequest Is Nothing Then
                        shouldContinue = True
                    Else
                        Dim decision As DRAVOLIOFloatPolicyDecision =
                        _policy.CanShow(_state, item.ResolvedRequest)

                        If Not decision.Allowed Then
                            shouldContinue = True
                        ElseIf decision.Action = DRAVOLIOFloatPolicyAction.Allow Then
                            work = PrepareOpenResolvedRequest(item.ResolvedRequest)
                        Else
                            shouldContinue = True
                        End If
                    End If
                End SyncLock

                If work IsNot Nothing Then
                    ' Runs outside the lock. The loop then ends, since the newly opened float now
                    ' occupies the slot.
                    ExecuteOpenWork(work)
                    Exit Do
                End If

                If Not shouldContinue Then
                    Exit Do
                End If
            Loop
        End Sub
        ''' <summary>
        ''' Slots are collected under the lock, but each queue is processed outside it, because
        ''' ExecuteOpenWork must not run while the lock is held.
        ''' </summary>
        Private Sub ProcessAllQueuesOutside()
            Dim slotsToProcess As New List(Of DRAVOLIOFloatSlot)()
            SyncLock _state.SyncRoot
                For Each slotState As DRAVOLIOFloatSlotState In _state.GetAllSlotStates()
                    slotsToProcess.Add(slotState.Slot)
                Next
            End SyncLock
            For Each slot As DRAVOLIOFloatSlot In slotsToProcess
                ProcessQueueForSlotOutside(slot)
            Next
        End Sub
        ''' <summary>
        ''' Accepted carries no value, and Failed carries an empty message. Any reason not listed
        ''' maps to None, which leaves PrepareCloseInternal's derived result with status None.
        ''' </summary>
        Private Shared Function ResultFromCloseReason(reason As DRAVOLIOFloatCloseReason) As DRAVOLIOFloatResult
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
                Case Else
                    Return DRAVOLIOFloatResult.None
            End Select
        End Function

        ''' <summary>
        ''' Invariant formatting keeps the key text the same whatever the thread culture is. For Id
        ''' 42 and Generation 7, the key is "42:7".
        ''' </summary>
        Private Shared Function GetIdentityKey(handle As DRAVOLIOFloatHandle) As String
            If handle Is Nothing Then
                Return String.Empty
            End If

            Return handle.Id.ToString(CultureInfo.InvariantCulture) &
               ":" &
               handle.Generation.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Two Nothing handles are never treated as the same, so a float without a parent handle
        ''' matches no parent.
        ''' </summary>
        Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            Return left.Id = right.Id AndAlso left.Generation = right.Generation
        End Function

        Private Shared Function NormalizeOwner(ownerKey As String) As String
            Return DRAVOLIOFloatOwnerToken.NormalizeKey(ownerKey)
        End Function
    End Class
End Namespace
