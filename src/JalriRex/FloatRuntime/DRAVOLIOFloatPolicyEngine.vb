' Decides whether a Float may be shown, closed or replaced, and returns a
' DRAVOLIOFloatPolicyDecision for each outcome; the only exception is a missing runtime state in
' CanShow, which throws. CanShow and CanReplace first run ValidateResolvedRequest, then judge the
' request against the record already in the target slot. Ownership splits the show path into
' same-owner and different-owner evaluation, and both branches send replace attempts through the
' same shield and descriptor permission checks. CanClose checks the record's lifecycle state, then
' passes the shield mode and close reason to one of several per-mode helpers. The class has no
' fields, and every private helper is Shared.
Imports System

Namespace JalriRex.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatPolicyEngine
        ''' <summary>
        ''' Checks run in a fixed order and the first failure wins: request validation, then parent
        ''' validity, then slot lookup, then ownership. An empty slot is always allowed; an occupied
        ''' slot is handed to the same-owner or different-owner evaluator.
        ''' </summary>
        Public Function CanShow(runtimeState As DRAVOLIOFloatRuntimeState,
                  resolvedRequest As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision

            ' A missing runtime state is treated as a caller error and throws. A missing request
            ' is instead reported as a Reject decision.
            If runtimeState Is Nothing Then
                Throw New ArgumentNullException(NameOf(runtimeState))
            End If

            If resolvedRequest Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Resolved request is required.")
            End If

            ' A successful validation guarantees that Descriptor, Request, Presentation and Shield
            ' are non-null, so the code below dereferences them without further checks.
            Dim requestDecision = ValidateResolvedRequest(resolvedRequest)
            If Not requestDecision.Allowed Then
                Return requestDecision
            End If

            ' ValidateResolvedRequest has already rejected a ParentFloat request whose
            ' ParentHandle is Nothing. This step only confirms that the handle matches a record
            ' that is currently Opening or Open in some slot.
            If resolvedRequest.Scope = DRAVOLIOFloatScope.ParentFloat AndAlso
               Not IsValidActiveParent(runtimeState, resolvedRequest.Request.ParentHandle) Then

                Return DRAVOLIOFloatPolicyDecision.Reject("Scope=ParentFloat requires a valid active parent handle.")
            End If

            Dim slotState = runtimeState.GetSlotState(resolvedRequest.Slot)
            If slotState Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Slot state could not be resolved.")
            End If

            ' A slot counts as free either when HasCurrent is False or when Current is Nothing, so
            ' the two properties do not have to agree.
            If Not slotState.HasCurrent Then
                Return DRAVOLIOFloatPolicyDecision.Allow("Slot is available.")
            End If

            Dim current = slotState.Current
            If current Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Allow("Slot is available.")
            End If

            ' Owner keys are trimmed, and Nothing is treated as empty. For example, a current
            ' OwnerKey of Nothing and an incoming OwnerKey of " " both become "" and count as the
            ' same owner.
            If IsSameOwner(current, resolvedRequest) Then
                Return EvaluateSameOwnerShow(current, resolvedRequest)
            End If

            Return EvaluateDifferentOwnerShow(current, resolvedRequest)
        End Function

        ''' <summary>
        ''' Rejects any record that is already Closing, Closed or Disposed, so a second close
        ''' request during closing is refused rather than merged. Otherwise the decision rests on
        ''' the record's shield, the reason and requestedBySession.
        ''' </summary>
        Public Function CanClose(record As DRAVOLIOFloatLifecycleRecord,
                   reason As DRAVOLIOFloatCloseReason,
                   requestedBySession As Boolean) As DRAVOLIOFloatPolicyDecision

            If record Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Lifecycle record is required.")
            End If

            If record.State = DRAVOLIOFloatLifecycleState.Closed OrElse
               record.State = DRAVOLIOFloatLifecycleState.Disposed Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Float is already closed or disposed.")
            End If

            If record.State = DRAVOLIOFloatLifecycleState.Closing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Float is already closing.")
            End If

            ' The shield comes from the record's own resolved request, so the options chosen when
            ' the Float was shown still govern its close.
            Dim shield = GetShield(record)
            If Not IsCloseAllowedByShield(shield, reason, requestedBySession) Then
                Return DRAVOLIOFloatPolicyDecision.Reject(
                    "Close is blocked by Shield. Reason=" & reason.ToString() &
                    ", ShieldMode=" & shield.Mode.ToString() & ".")
            End If

            Return DRAVOLIOFloatPolicyDecision.Allow("Close is allowed.")
        End Function

        ''' <summary>
        ''' Checks run in order: request validity, the current record's shield, a permission gate on
        ''' the incoming descriptor, and finally the show policy. Only the shield of the Float being
        ''' replaced matters here, not the incoming one.
        ''' </summary>
        Public Function CanReplace(current As DRAVOLIOFloatLifecycleRecord,
                     incoming As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision

            If current Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Current record is required for replace.")
            End If

            If incoming Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Incoming request is required for replace.")
            End If

            Dim requestDecision = ValidateResolvedRequest(incoming)
            If Not requestDecision.Allowed Then
                Return requestDecision
            End If

            Dim currentShield = GetShield(current)
            If Not IsReplaceAllowedByShield(currentShield) Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Replace is blocked by Shield. ShieldMode=" & currentShield.Mode.ToString() & ".")
            End If

            ' Either the Replaceable capability or CanReplaceSameOwner passes this gate.
            ' CanReplaceSameOwner alone still needs a matching owner further down.
            If Not incoming.Descriptor.Capabilities.HasFlag(DRAVOLIOFloatCapabilities.Replaceable) AndAlso
               Not incoming.Descriptor.CanReplaceSameOwner Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Incoming Float type is not replaceable.")
            End If

            ' ReplaceCurrent follows the same owner rules as the show path.
            If incoming.Request.ShowPolicy = DRAVOLIOFloatShowPolicy.ReplaceCurrent Then
                Dim replaceDecision = CanReplaceCurrentForIncoming(current, incoming)
                If Not replaceDecision.Allowed Then
                    Return replaceDecision
                End If

                Return DRAVOLIOFloatPolicyDecision.Replace("ReplaceCurrent policy approved.")
            End If

            ' No separate close check is made here because the shield's replace permission was
            ' already tested above. Only a matching owner is still required.
            If incoming.Request.ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow AndAlso
               IsSameOwner(current, incoming) Then
                Return DRAVOLIOFloatPolicyDecision.CloseSameOwnerThenShow("CloseSameOwnerThenShow policy approved.")
            End If

            ' Covers every other show policy. Only a same-owner request whose descriptor sets
            ' CanReplaceSameOwner gets a Replace decision; anything else falls through to Reject.
            If IsSameOwner(current, incoming) AndAlso incoming.Descriptor.CanReplaceSameOwner Then
                Return DRAVOLIOFloatPolicyDecision.Replace("Same-owner replace approved by descriptor.")
            End If

            Return DRAVOLIOFloatPolicyDecision.Reject("Replace is not allowed by policy.")
        End Function

        ''' <summary>
        ''' Null checks on Descriptor and Request come first because the checks after them read both
        ''' objects. Each failure returns its own message, and only the first failure is reported.
        ''' </summary>
        Private Shared Function ValidateResolvedRequest(resolvedRequest As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision
            If resolvedRequest.Descriptor Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Descriptor is required.")
            End If

            If resolvedRequest.Request Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Request is required.")
            End If

            If String.IsNullOrWhiteSpace(resolvedRequest.Descriptor.Key) Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Descriptor key is required.")
            End If

            If String.IsNullOrWhiteSpace(resolvedRequest.Request.FloatKey) Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Request FloatKey is required.")
            End If

            ' Both keys are trimmed and then compared ordinally, so case matters. For example,
            ' "Menu " matches "Menu", but "menu" does not.
            If Not String.Equals(resolvedRequest.Descriptor.Key.Trim(), resolvedRequest.Request.FloatKey.Trim(), StringComparison.Ordinal) Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Request FloatKey does not match descriptor key.")
            End If

            If resolvedRequest.Request.Content Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Request content is required.")
            End If

            ' An owner key is required only when the descriptor asks for one. Otherwise empty keys
            ' are accepted, and in IsSameOwner they all compare equal to each other.
            If resolvedRequest.Descriptor.RequiresOwnerKey AndAlso
               String.IsNullOrWhiteSpace(resolvedRequest.Request.OwnerKey) Then
                Return DRAVOLIOFloatPolicyDecision.Reject("OwnerKey is required.")
            End If

            If resolvedRequest.Scope = DRAVOLIOFloatScope.ParentFloat AndAlso
               resolvedRequest.Request.ParentHandle Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Scope=ParentFloat requires ParentHandle.")
            End If

            If resolvedRequest.Presentation Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Resolved presentation is required.")
            End If

            ' Valid ranges are DurationMs of zero or more and DimOpacity from 0 to 1 inclusive.
            ' These are the same bounds the registry enforces on a default presentation at
            ' registration.
            If resolvedRequest.Presentation.DurationMs < 0 Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Presentation duration cannot be negative.")
            End If

            If resolvedRequest.Presentation.DimOpacity < 0.0F OrElse
               resolvedRequest.Presentation.DimOpacity > 1.0F Then
                Return DRAVOLIOFloatPolicyDecision.Reject("DimOpacity must be between 0 and 1.")
            End If

            If resolvedRequest.Shield Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Resolved Shield is required.")
            End If

            Return DRAVOLIOFloatPolicyDecision.Allow("Resolved request is valid.")
        End Function

        ''' <summary>
        ''' Scans every slot linearly and looks only at each slot's Current record. Null slots and
        ''' records that are not Opening or Open are skipped.
        ''' </summary>
        Private Shared Function IsValidActiveParent(runtimeState As DRAVOLIOFloatRuntimeState,
                                              parentHandle As DRAVOLIOFloatHandle) As Boolean
            If runtimeState Is Nothing OrElse parentHandle Is Nothing Then
                Return False
            End If

            For Each slotState In runtimeState.GetAllSlotStates()
                If slotState Is Nothing OrElse slotState.Current Is Nothing Then
                    Continue For
                End If

                Dim record = slotState.Current

                If record.State <> DRAVOLIOFloatLifecycleState.Open AndAlso
               record.State <> DRAVOLIOFloatLifecycleState.Opening Then
                    Continue For
                End If

                ' A match needs both Id and Generation to be equal. A handle that keeps its Id but
                ' has a different Generation is therefore not accepted as the parent.
                If IsSameHandle(record.Handle, parentHandle) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Maps each ShowPolicy to a decision for a slot held by the same owner.
        ''' CloseSameOwnerThenShow checks only the current shield's replace permission.
        ''' ReplaceCurrent also needs a replace permission on the incoming descriptor.
        ''' </summary>
        Private Shared Function EvaluateSameOwnerShow(current As DRAVOLIOFloatLifecycleRecord,
                                                incoming As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision

            Select Case incoming.Request.ShowPolicy
                Case DRAVOLIOFloatShowPolicy.FailIfOccupied
                    Return DRAVOLIOFloatPolicyDecision.Reject("Slot is occupied by the same owner.")

                Case DRAVOLIOFloatShowPolicy.ReuseIfSameOwner
                    Return DRAVOLIOFloatPolicyDecision.Reuse("Same owner current Float may be reused.")

                Case DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow
                    Dim closeDecision = CanCloseCurrentForReplacement(current)
                    If Not closeDecision.Allowed Then
                        Return closeDecision
                    End If

                    Return DRAVOLIOFloatPolicyDecision.CloseSameOwnerThenShow("Same owner current Float may be closed before showing incoming Float.")

                Case DRAVOLIOFloatShowPolicy.ReplaceCurrent
                    Dim replaceDecision = CanReplaceCurrentForIncoming(current, incoming)
                    If Not replaceDecision.Allowed Then
                        Return replaceDecision
                    End If

                    Return DRAVOLIOFloatPolicyDecision.Replace("Same owner current Float may be replaced.")

                ' Queueing needs either the descriptor's CanQueue property or its Queueable
                ' capability; the current shield is not consulted.
                Case DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed
                    If CanQueue(incoming) Then
                        Return DRAVOLIOFloatPolicyDecision.Queue("Incoming Float may be queued after current closes.")
                    End If

                    Return DRAVOLIOFloatPolicyDecision.Reject("Incoming Float is not queueable.")

                Case Else
                    Return DRAVOLIOFloatPolicyDecision.Reject("Unsupported ShowPolicy.")
            End Select
        End Function

        ''' <summary>
        ''' The layer block is checked before the show policy, so it overrides every policy. For
        ''' example, if the current Float is on layer 2 with BlockHigherLayer set, an incoming
        ''' layer-3 request is rejected, while layer 2 or lower continues. The same-owner path does
        ''' not apply this check.
        ''' </summary>
        Private Shared Function EvaluateDifferentOwnerShow(current As DRAVOLIOFloatLifecycleRecord,
                                                 incoming As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision

            Dim currentShield = GetShield(current)

            If currentShield.BlockHigherLayer AndAlso incoming.Layer > current.Handle.Layer Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Current Shield blocks higher-layer Floats.")
            End If

            Select Case incoming.Request.ShowPolicy
                Case DRAVOLIOFloatShowPolicy.FailIfOccupied
                    Return DRAVOLIOFloatPolicyDecision.Reject("Slot is occupied by a different owner.")

                Case DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed
                    If CanQueue(incoming) Then
                        Return DRAVOLIOFloatPolicyDecision.Queue("Incoming Float may be queued after current closes.")
                    End If

                    Return DRAVOLIOFloatPolicyDecision.Reject("Incoming Float is not queueable.")

                Case DRAVOLIOFloatShowPolicy.ReplaceCurrent
                    Dim replaceDecision = CanReplaceCurrentForIncoming(current, incoming)
                    If Not replaceDecision.Allowed Then
                        Return replaceDecision
                    End If

                    Return DRAVOLIOFloatPolicyDecision.Replace("Different-owner current Float may be replaced.")

                ' These two policies apply only to a slot held by the same owner, so here they
                ' always reject.
                Case DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow
                    Return DRAVOLIOFloatPolicyDecision.Reject("CloseSameOwnerThenShow cannot close a different owner.")

                Case DRAVOLIOFloatShowPolicy.ReuseIfSameOwner
                    Return DRAVOLIOFloatPolicyDecision.Reject("ReuseIfSameOwner cannot reuse a different owner.")

                Case Else
                    Return DRAVOLIOFloatPolicyDecision.Reject("Unsupported ShowPolicy.")
            End Select
        End Function

        ''' <summary>
        ''' Decides only from the shield's replace permission. No descriptor flags are involved.
        ''' </summary>
        Private Shared Function CanCloseCurrentForReplacement(current As DRAVOLIOFloatLifecycleRecord) As DRAVOLIOFloatPolicyDecision
            If IsReplaceAllowedByShield(GetShield(current)) Then
                Return DRAVOLIOFloatPolicyDecision.Allow("Current Float may be closed for replacement.")
            End If

            Return DRAVOLIOFloatPolicyDecision.Reject("Current Float cannot be closed for replacement because Shield blocks replace.")
        End Function

        ''' <summary>
        ''' The shield is checked first and can veto both permissions. After that, a same-owner
        ''' CanReplaceSameOwner or the incoming Replaceable capability is enough, and the same-owner
        ''' check is tried first.
        ''' </summary>
        Private Shared Function CanReplaceCurrentForIncoming(current As DRAVOLIOFloatLifecycleRecord,
                                                   incoming As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision

            If Not IsReplaceAllowedByShield(GetShield(current)) Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Current Float cannot be replaced because Shield blocks replace.")
            End If

            If IsSameOwner(current, incoming) AndAlso incoming.Descriptor.CanReplaceSameOwner Then
                Return DRAVOLIOFloatPolicyDecision.Replace("Same-owner replace allowed by descriptor.")
            End If

            If incoming.Descriptor.Capabilities.HasFlag(DRAVOLIOFloatCapabilities.Replaceable) Then
                Return DRAVOLIOFloatPolicyDecision.Replace("Replace allowed by incoming descriptor capability.")
            End If

            Return DRAVOLIOFloatPolicyDecision.Reject("Incoming Float does not have replace permission.")
        End Function

        ''' <summary>
        ''' Returns False for a null request or descriptor instead of throwing, because CanQueue is
        ''' only a yes/no test.
        ''' </summary>
        Private Shared Function CanQueue(incoming As DRAVOLIOFloatResolvedRequest) As Boolean
            If incoming Is Nothing OrElse incoming.Descriptor Is Nothing Then
                Return False
            End If

            If incoming.Descriptor.CanQueue Then
                Return True
            End If

            Return incoming.Descriptor.Capabilities.HasFlag(DRAVOLIOFloatCapabilities.Queueable)
        End Function

        ''' <summary>
        ''' Compares the current handle's OwnerKey with the incoming request's OwnerKey ordinally
        ''' after NormalizeOwner. A null record, request or inner Request counts as a different
        ''' owner.
        ''' </summary>
        Private Shared Function IsSameOwner(current As DRAVOLIOFloatLifecycleRecord,
                                            incoming As DRAVOLIOFloatResolvedRequest) As Boolean
            If current Is Nothing OrElse incoming Is Nothing OrElse incoming.Request Is Nothing Then
                Return False
            End If

            Return String.Equals(NormalizeOwner(current.Handle.OwnerKey),
                                 NormalizeOwner(incoming.Request.OwnerKey),
                                 StringComparison.Ordinal)
        End Function

        Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            Return left.Id = right.Id AndAlso
               left.Generation = right.Generation
        End Function

        ''' <summary>
        ''' Trims the key and maps Nothing to String.Empty. Because of this, a missing key and a
        ''' whitespace key count as the same owner.
        ''' </summary>
        Private Shared Function NormalizeOwner(ownerKey As String) As String
            If ownerKey Is Nothing Then
                Return String.Empty
            End If

            Return ownerKey.Trim()
        End Function

        ''' <summary>
        ''' A record without a resolved shield is treated as DRAVOLIOFloatShieldOptions.None rather
        ''' than Nothing.
        ''' </summary>
        Private Shared Function GetShield(record As DRAVOLIOFloatLifecycleRecord) As DRAVOLIOFloatShieldOptions
            If record Is Nothing OrElse
               record.ResolvedRequest Is Nothing OrElse
               record.ResolvedRequest.Shield Is Nothing Then
                Return DRAVOLIOFloatShieldOptions.None
            End If

            Return record.ResolvedRequest.Shield
        End Function

        ''' <summary>
        ''' A Nothing shield and mode None both allow replace. Soft and DecisionRequired defer to
        ''' AllowReplace. SystemLocked and any unlisted mode deny.
        ''' </summary>
        Private Shared Function IsReplaceAllowedByShield(shield As DRAVOLIOFloatShieldOptions) As Boolean
            If shield Is Nothing Then
                Return True
            End If

            Select Case shield.Mode
                Case DRAVOLIOFloatShieldMode.None
                    Return True

                Case DRAVOLIOFloatShieldMode.Soft
                    Return shield.AllowReplace

                Case DRAVOLIOFloatShieldMode.DecisionRequired
                    Return shield.AllowReplace

                Case DRAVOLIOFloatShieldMode.SystemLocked
                    Return False

                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' When the session requested the close, Accepted, SystemShutdown and OwnerDisposed succeed
        ''' at once, and Cancelled depends only on AllowCancel, whatever the mode. For example, a
        ''' SystemLocked shield with AllowCancel True allows a session Cancel. The same Cancel
        ''' without the session falls through to the SystemLocked helper and is denied.
        ''' </summary>
        Private Shared Function IsCloseAllowedByShield(shield As DRAVOLIOFloatShieldOptions,
                                                       reason As DRAVOLIOFloatCloseReason,
                                                 requestedBySession As Boolean) As Boolean
            If shield Is Nothing Then
                Return True
            End If

            If requestedBySession Then
                Select Case reason
                    Case DRAVOLIOFloatCloseReason.Accepted,
                         DRAVOLIOFloatCloseReason.SystemShutdown,
                         DRAVOLIOFloatCloseReason.OwnerDisposed
                        Return True

                    Case DRAVOLIOFloatCloseReason.Cancelled
                        Return shield.AllowCancel
                End Select
            End If

            ' Every other combination is judged by the shield mode. Modes not listed here deny the
            ' close.
            Select Case shield.Mode
                Case DRAVOLIOFloatShieldMode.None
                    Return True

                Case DRAVOLIOFloatShieldMode.Soft
                    Return IsCloseAllowedForSoftShield(shield, reason, requestedBySession)

                Case DRAVOLIOFloatShieldMode.DecisionRequired
                    Return IsCloseAllowedForDecisionRequiredShield(shield, reason, requestedBySession)

                Case DRAVOLIOFloatShieldMode.SystemLocked
                    Return IsCloseAllowedForSystemLockedShield(reason, requestedBySession)

                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' User dismissals map to their own flags: EscapeKey to AllowEscape, OutsidePointer to
        ''' AllowOutsideDismiss, and so on. Explicit and forced reasons, including Programmatic, are
        ''' always allowed. Unlisted reasons deny.
        ''' </summary>
        Private Shared Function IsCloseAllowedForSoftShield(shield As DRAVOLIOFloatShieldOptions,
                                                  reason As DRAVOLIOFloatCloseReason,
                                                  requestedBySession As Boolean) As Boolean
            Select Case reason
                Case DRAVOLIOFloatCloseReason.EscapeKey
                    Return shield.AllowEscape

                Case DRAVOLIOFloatCloseReason.OutsidePointer
                    Return shield.AllowOutsideDismiss

                Case DRAVOLIOFloatCloseReason.Cancelled
                    Return shield.AllowCancel

                Case DRAVOLIOFloatCloseReason.Replaced
                    Return shield.AllowReplace

                Case DRAVOLIOFloatCloseReason.CloseAll
                    Return shield.AllowCloseAll

                Case DRAVOLIOFloatCloseReason.Accepted,
                     DRAVOLIOFloatCloseReason.SystemShutdown,
                     DRAVOLIOFloatCloseReason.OwnerDisposed,
                     DRAVOLIOFloatCloseReason.Failed,
                     DRAVOLIOFloatCloseReason.Programmatic
                    Return True

                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Session-requested Accepted and Cancelled closes are already settled in
        ''' IsCloseAllowedByShield, so those two cases here are reached only when requestedBySession
        ''' is False, and they then deny.
        ''' </summary>
        Private Shared Function IsCloseAllowedForDecisionRequiredShield(
            shield As DRAVOLIOFloatShieldOptions,
            reason As DRAVOLIOFloatCloseReason,
            requestedBySession As Boolean) As Boolean

            Select Case reason
                Case DRAVOLIOFloatCloseReason.Accepted
                    ' Accepted is expected from the explicit Accept action.
                    ' It must not come from Escape/backdrop/cross close.
                    Return requestedBySession

                Case DRAVOLIOFloatCloseReason.Cancelled
                    ' Cancel is an explicit user/session action.
                    ' It is allowed only when Shield allows Cancel.
                    Return requestedBySession AndAlso shield.AllowCancel

                Case DRAVOLIOFloatCloseReason.Failed
                    ' Failed is an explicit session/API failure.
                    ' ESC/backdrop/cross must not map to Failed.
                    Return requestedBySession

                Case DRAVOLIOFloatCloseReason.SystemShutdown
                    ' System shutdown is forced by application lifetime.
                    Return True

                Case DRAVOLIOFloatCloseReason.OwnerDisposed
                    ' Owner disposal is forced by caller/business owner lifetime.
                    Return True

                Case DRAVOLIOFloatCloseReason.EscapeKey
                    Return shield.AllowEscape

                Case DRAVOLIOFloatCloseReason.OutsidePointer
                    Return shield.AllowOutsideDismiss

                Case DRAVOLIOFloatCloseReason.Replaced
                    Return shield.AllowReplace

                Case DRAVOLIOFloatCloseReason.CloseAll
                    Return shield.AllowCloseAll

                Case DRAVOLIOFloatCloseReason.Programmatic
                    ' Generic Programmatic close would bypass decision semantics.
                    Return False

                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Allows only the forced lifetime reasons, plus Failed when it comes from the session.
        ''' Every other reason is denied, even if the shield's flags would allow it, because this
        ''' helper never reads the shield.
        ''' </summary>
        Private Shared Function IsCloseAllowedForSystemLockedShield(
            reason As DRAVOLIOFloatCloseReason,
            requestedBySession As Boolean) As Boolean

            Select Case reason
                Case DRAVOLIOFloatCloseReason.SystemShutdown,
                     DRAVOLIOFloatCloseReason.OwnerDisposed
                    Return True

                Case DRAVOLIOFloatCloseReason.Failed
                    Return requestedBySession

                Case Else
                    Return False
            End Select
        End Function
    End Class

End Namespace
