' Decides whether a Float may be shown, closed or replaced, and returns a
' DRAVOLIOFloatPolicyDecision (Allow, Reject, Reuse, Replace, Queue or CloseSameOwnerThenShow)
' rather than acting on it. CanShow first validates the resolved request and checks parent scope.
' It then reads the target slot's current record and branches on whether that record's owner token
' matches the incoming one. CanReplace runs a similar chain for an explicit replace. CanClose and
' the replace checks read the current record's Shield, whose Mode selects a per-reason rule table,
' and the helpers are Shared and work only from their arguments.
Option Strict On
Option Explicit On

Namespace ZenleNor.FloatRuntime
    ' 1. Policy 在 Runtime lock 內被呼叫，這裡不可再鎖任何 Runtime / Registry lock。
    ' 2. Policy 只做同步判斷，不等待使用者輸入，所以不會造成 UI Deadlock。
    Friend NotInheritable Class DRAVOLIOFloatPolicyEngine

        ''' <summary>
        ''' Determines whether an opening request can be admitted for the resolved target slot.
        ''' </summary>
        Friend Function CanShow(ByVal runtimeState As DRAVOLIOFloatRuntimeState, ByVal resolvedRequest As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision
            ' A missing runtime state is a caller error and throws, while a missing request is an
            ' ordinary rejection returned to the caller.
            If runtimeState Is Nothing Then Throw New ArgumentNullException(NameOf(runtimeState))

            If resolvedRequest Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Resolved request is required.")
            End If

            ' Validation runs before any runtime lookup, so a malformed request gets its specific
            ' rejection message even when the target slot is free.
            Dim ResolvedValidation As DRAVOLIOFloatPolicyDecision = ValidateResolvedRequest(resolvedRequest)
            If Not ResolvedValidation.Allowed Then Return ResolvedValidation

            ' ValidateResolvedRequest only ensures ParentHandle is set; this step also requires
            ' that the handle names a record that is currently Open or Opening in some slot.
            If resolvedRequest.Scope = DRAVOLIOFloatScope.ParentFloat AndAlso Not IsValidActiveParent(runtimeState, resolvedRequest.Request.ParentHandle) Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Scope=ParentFloat requires a valid active parent handle.")
            End If

            ' Only the slot chosen during resolution is consulted; records in other slots never
            ' block this request.
            Dim SlotState As DRAVOLIOFloatSlotState = runtimeState.GetSlotState(resolvedRequest.Slot)
            If SlotState Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Slot state could not be resolved.")
            End If

            ' An empty slot and a slot whose Current is Nothing both count as free, so the request
            ' is admitted without any ShowPolicy or Shield check.
            If Not SlotState.HasCurrent Then
                Return DRAVOLIOFloatPolicyDecision.Allow("Slot is available.")
            End If

            Dim CurrentRecord As DRAVOLIOFloatLifecycleRecord = SlotState.Current
            If CurrentRecord Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Allow("Slot is available.")
            End If

            ' Owner identity picks the rule table. The same owner may reuse, close-then-show or
            ' replace, while a different owner is limited to queueing or replacing and is also
            ' subject to the current Shield's higher-layer block.
            If IsSameOwner(CurrentRecord, resolvedRequest) Then
                Return EvaluateSameOwnerShow(CurrentRecord, resolvedRequest)
            End If

            Return EvaluateDifferentOwnerShow(CurrentRecord, resolvedRequest)
        End Function

        ''' <summary>
        ''' Determines whether a lifecycle record can begin its close transition.
        ''' </summary>
        Friend Function CanClose(ByVal record As DRAVOLIOFloatLifecycleRecord, ByVal reason As DRAVOLIOFloatCloseReason, ByVal requestedBySession As Boolean) As DRAVOLIOFloatPolicyDecision
            If record Is Nothing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Lifecycle record is required.")
            End If

            ' Terminal states and an in-progress close are rejected before the Shield is read, so
            ' repeated close requests for such a record never reach the shield rules.
            If record.State = DRAVOLIOFloatLifecycleState.Closed OrElse record.State = DRAVOLIOFloatLifecycleState.Disposed Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Float is already closed or disposed.")
            End If

            If record.State = DRAVOLIOFloatLifecycleState.Closing Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Float is already closing.")
            End If

            ' When the record has no resolved request or Shield, GetShield supplies
            ' DRAVOLIOFloatShieldOptions.None.
            Dim ShieldOptions As DRAVOLIOFloatShieldOptions = GetShield(record)
            ' Example: a Soft Shield with AllowEscape False and reason EscapeKey, not requested by
            ' the session, falls through to IsCloseAllowedForSoftShield and returns False. The
            ' result is the rejection 'Close is blocked by Shield. Reason=EscapeKey,
            ' ShieldMode=Soft.'
            If IsCloseAllowedByShield(ShieldOptions, reason, requestedBySession) Then
                Return DRAVOLIOFloatPolicyDecision.Allow("Close is allowed.")
            End If

            Return DRAVOLIOFloatPolicyDecision.Reject("Close is blocked by Shield. Reason=" & reason.ToString() & ", ShieldMode=" & ShieldOptions.Mode.ToString() & ".")
        End Function

        ''' <summary>
        ''' Determines whether a current active Float may be replaced by an incoming request.
        ''' </summary>
        Friend Function CanReplace(ByVal current As DRAVOLIOFloatLifecycleRecord,
                                   ByVal incoming As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision

            ' Unlike CanShow, a missing argument here is rejected rather than thrown, and the
            ' current record's lifecycle state is not checked.
            If current Is Nothing Then Return DRAVOLIOFloatPolicyDecision.Reject("Current record is required for replace.")
            If incoming Is Nothing Then Return DRAVOLIOFloatPolicyDecision.Reject("Incoming request is required for replace.")

            Dim ResolvedValidation As DRAVOLIOFloatPolicyDecision = ValidateResolvedRequest(incoming)
            If Not ResolvedValidation.Allowed Then Return ResolvedValidation

            ' The Shield consulted is the current record's, not the incoming request's. A
            ' SystemLocked current Float, or a Soft or DecisionRequired one with AllowReplace
            ' False, stops every replace here.
            Dim ShieldOptions As DRAVOLIOFloatShieldOptions = GetShield(current)
            If Not IsReplaceAllowedByShield(ShieldOptions) Then Return DRAVOLIOFloatPolicyDecision.Reject("Replace is blocked by Shield. ShieldMode=" & ShieldOptions.Mode.ToString() & ".")
            ' The incoming descriptor must carry either the Replaceable capability or
            ' CanReplaceSameOwner. Example: with neither set, even a same-owner
            ' CloseSameOwnerThenShow request is rejected at this step.
            If Not incoming.Descriptor.Capabilities.HasFlag(DRAVOLIOFloatCapabilities.Replaceable) AndAlso Not incoming.Descriptor.CanReplaceSameOwner Then Return DRAVOLIOFloatPolicyDecision.Reject("Incoming Float type is not replaceable.")
            ' ReplaceCurrent follows the same owner rules as the show path.
            If incoming.Request.ShowPolicy = DRAVOLIOFloatShowPolicy.ReplaceCurrent Then Return CanReplaceCurrentForIncoming(current, incoming)
            ' The Shield check above is the same one CanCloseCurrentForReplacement makes on the
            ' show path, so no further close check is needed before approving. A different-owner
            ' request with this policy falls through and ends in the final rejection.
            If incoming.Request.ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow AndAlso IsSameOwner(current, incoming) Then Return DRAVOLIOFloatPolicyDecision.CloseSameOwnerThenShow("CloseSameOwnerThenShow policy approved.")
            ' FailIfOccupied, ReuseIfSameOwner, QueueAfterCurrentClosed and any other policy also
            ' reach this line. Only a same owner whose descriptor has CanReplaceSameOwner gets
            ' Replace; everything else falls to the rejection below.
            If IsSameOwner(current, incoming) AndAlso incoming.Descriptor.CanReplaceSameOwner Then Return DRAVOLIOFloatPolicyDecision.Replace("Same-owner replace approved by descriptor.")

            Return DRAVOLIOFloatPolicyDecision.Reject("Replace is not allowed by policy.")
        End Function

        ''' <summary>
        ''' Checks run in a fixed order and the first failure's message is the one returned.
        ''' Descriptor and Request are tested for Nothing first because every later check
        ''' dereferences them.
        ''' </summary>
        Private Shared Function ValidateResolvedRequest(ByVal resolvedRequest As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision
            If resolvedRequest.Descriptor Is Nothing Then Return DRAVOLIOFloatPolicyDecision.Reject("Descriptor is required.")
            If resolvedRequest.Request Is Nothing Then Return DRAVOLIOFloatPolicyDecision.Reject("Request is required.")
            If String.IsNullOrWhiteSpace(resolvedRequest.Descriptor.Key) Then Return DRAVOLIOFloatPolicyDecision.Reject("Descriptor key is required.")
            If String.IsNullOrWhiteSpace(resolvedRequest.Request.FloatKey) Then Return DRAVOLIOFloatPolicyDecision.Reject("Request FloatKey is required.")
            ' Both keys are trimmed and then compared ordinally, so ' Menu ' matches 'Menu' but
            ' 'menu' does not.
            If Not String.Equals(resolvedRequest.Descriptor.Key.Trim(), resolvedRequest.Request.FloatKey.Trim(), StringComparison.Ordinal) Then Return DRAVOLIOFloatPolicyDecision.Reject("Request FloatKey does not match descriptor key.")
            If resolvedRequest.Request.Content Is Nothing Then Return DRAVOLIOFloatPolicyDecision.Reject("Request content is required.")
            ' The owner token is mandatory only when the descriptor demands it. Otherwise an empty
            ' token is accepted and takes part in IsSameOwner comparisons as it stands.
            If resolvedRequest.Descriptor.RequiresOwnerKey AndAlso resolvedRequest.Request.OwnerToken.IsEmpty Then Return DRAVOLIOFloatPolicyDecision.Reject("Owner token is required.")
            If resolvedRequest.Scope = DRAVOLIOFloatScope.ParentFloat AndAlso resolvedRequest.Request.ParentHandle Is Nothing Then Return DRAVOLIOFloatPolicyDecision.Reject("Scope=ParentFloat requires ParentHandle.")
            If resolvedRequest.Presentation Is Nothing Then Return DRAVOLIOFloatPolicyDecision.Reject("Resolved presentation is required.")
            ' A zero duration passes and only negative values fail. The DimOpacity bounds are
            ' inclusive, so 0.0 and 1.0 are both valid while 1.01 is rejected.
            If resolvedRequest.Presentation.DurationMs < 0 Then Return DRAVOLIOFloatPolicyDecision.Reject("Presentation duration cannot be negative.")
            If resolvedRequest.Presentation.DimOpacity < 0.0F OrElse resolvedRequest.Presentation.DimOpacity > 1.0F Then Return DRAVOLIOFloatPolicyDecision.Reject("DimOpacity must be between 0 and 1.")
            ' A resolved request must carry its own Shield, even though GetShield substitutes None
            ' for stored records that lack one.
            If resolvedRequest.Shield Is Nothing Then Return DRAVOLIOFloatPolicyDecision.Reject("Resolved Shield is required.")
            Return DRAVOLIOFloatPolicyDecision.Allow("Resolved request is valid.")
        End Function

        ''' <summary>
        ''' Every slot is searched, not just one, because a parent may live in any slot. A handle
        ''' counts only while its record is Open or Opening; a parent in any other state, such as
        ''' Closing or Closed, makes the child request fail.
        ''' </summary>
        Private Shared Function IsValidActiveParent(ByVal runtimeState As DRAVOLIOFloatRuntimeState,
                                                    ByVal parentHandle As DRAVOLIOFloatHandle) As Boolean

            If runtimeState Is Nothing OrElse parentHandle Is Nothing Then Return False

            For Each SlotState As DRAVOLIOFloatSlotState In runtimeState.GetAllSlotStates()
                If SlotState Is Nothing Then Continue For
                Dim CurrentRecord As DRAVOLIOFloatLifecycleRecord = SlotState.Current

                If CurrentRecord Is Nothing Then Continue For

                If CurrentRecord.State <> DRAVOLIOFloatLifecycleState.Open AndAlso
                   CurrentRecord.State <> DRAVOLIOFloatLifecycleState.Opening Then
                    Continue For
                End If

                ' Id and Generation must both match, so a handle with the right Id but Generation
                ' 2 does not match a current record at Generation 3.
                If IsSameHandle(CurrentRecord.Handle, parentHandle) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Same-owner requests are not subject to the higher-layer block that
        ''' EvaluateDifferentOwnerShow applies; each ShowPolicy maps to exactly one kind of decision
        ''' or a rejection.
        ''' </summary>
        Private Shared Function EvaluateSameOwnerShow(ByVal current As DRAVOLIOFloatLifecycleRecord,
                                                      ByVal incoming As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision

            Select Case incoming.Request.ShowPolicy
                Case DRAVOLIOFloatShowPolicy.FailIfOccupied
                    Return DRAVOLIOFloatPolicyDecision.Reject("Slot is occupied by the same owner.")

                Case DRAVOLIOFloatShowPolicy.ReuseIfSameOwner
                    Return DRAVOLIOFloatPolicyDecision.Reuse("Same owner current Float may be reused.")

                Case DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow
                    ' Closing the current Float to make room for a new one counts as a
                    ' replacement. It is therefore gated by the current Shield's replace rule, not
                    ' by CanClose's per-reason rules.
                    Dim CanCloseDecision As DRAVOLIOFloatPolicyDecision = CanCloseCurrentForReplacement(current)
                    If Not CanCloseDecision.Allowed Then Return CanCloseDecision
                    Return DRAVOLIOFloatPolicyDecision.CloseSameOwnerThenShow("Same owner current Float may be closed before showing incoming Float.")

                Case DRAVOLIOFloatShowPolicy.ReplaceCurrent
                    Dim CanReplaceDecision As DRAVOLIOFloatPolicyDecision = CanReplaceCurrentForIncoming(current, incoming)
                    ' The helper's own decision is returned only when it rejects. On success a
                    ' fresh Replace decision with a same-owner message is returned instead.
                    If Not CanReplaceDecision.Allowed Then Return CanReplaceDecision
                    Return DRAVOLIOFloatPolicyDecision.Replace("Same owner current Float may be replaced.")

                Case DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed
                    ' Queueing ignores the current Shield entirely; only the incoming descriptor's
                    ' CanQueue property or its Queueable capability decides.
                    If CanQueue(incoming) Then Return DRAVOLIOFloatPolicyDecision.Queue("Incoming Float may be queued after current closes.")
                    Return DRAVOLIOFloatPolicyDecision.Reject("Incoming Float is not queueable.")

                ' Any ShowPolicy value not listed above is rejected rather than treated as a show.
                Case Else
                    Return DRAVOLIOFloatPolicyDecision.Reject("Unsupported ShowPolicy.")
            End Select
        End Function

        Private Shared Function EvaluateDifferentOwnerShow(ByVal current As DRAVOLIOFloatLifecycleRecord,
                                                           ByVal incoming As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision

            ' The layer block runs before the ShowPolicy switch, so it also rejects queueing.
            ' Example: a current Float at Layer 2 with BlockHigherLayer rejects an incoming Float
            ' at Layer 3, while an incoming Float at Layer 2 or 1 proceeds to the switch.
            If GetShield(current).BlockHigherLayer AndAlso incoming.Layer > current.Handle.Layer Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Current Shield blocks higher-layer Floats.")
            End If

            Select Case incoming.Request.ShowPolicy
                Case DRAVOLIOFloatShowPolicy.FailIfOccupied
                    Return DRAVOLIOFloatPolicyDecision.Reject("Slot is occupied by a different owner.")

                Case DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed
                    If CanQueue(incoming) Then Return DRAVOLIOFloatPolicyDecision.Queue("Incoming Float may be queued after current closes.")
                    Return DRAVOLIOFloatPolicyDecision.Reject("Incoming Float is not queueable.")

                Case DRAVOLIOFloatShowPolicy.ReplaceCurrent
                    ' A different owner can pass only through the incoming descriptor's
                    ' Replaceable capability, because CanReplaceSameOwner applies only when the
                    ' owners match.
                    Dim CanReplaceDecision As DRAVOLIOFloatPolicyDecision = CanReplaceCurrentForIncoming(current, incoming)
                    If Not CanReplaceDecision.Allowed Then Return CanReplaceDecision
                    Return DRAVOLIOFloatPolicyDecision.Replace("Different-owner current Float may be replaced.")

                ' These two policies need a matching owner, so here they are rejected instead of
                ' being turned into another policy.
                Case DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow
                    Return DRAVOLIOFloatPolicyDecision.Reject("CloseSameOwnerThenShow cannot close a different owner.")

                Case DRAVOLIOFloatShowPolicy.ReuseIfSameOwner
                    Return DRAVOLIOFloatPolicyDecision.Reject("ReuseIfSameOwner cannot reuse a different owner.")

                Case Else
                    Return DRAVOLIOFloatPolicyDecision.Reject("Unsupported ShowPolicy.")
            End Select
        End Function

        ''' <summary>
        ''' Only the Shield's replace rule is consulted here; neither the current record's lifecycle
        ''' state nor CanClose's per-reason rules are checked.
        ''' </summary>
        Private Shared Function CanCloseCurrentForReplacement(ByVal current As DRAVOLIOFloatLifecycleRecord) As DRAVOLIOFloatPolicyDecision
            If Not IsReplaceAllowedByShield(GetShield(current)) Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Current Float cannot be closed for replacement because Shield blocks replace.")
            End If

            Return DRAVOLIOFloatPolicyDecision.Allow("Current Float may be closed for replacement.")
        End Function

        Private Shared Function CanReplaceCurrentForIncoming(ByVal current As DRAVOLIOFloatLifecycleRecord,
                                                             ByVal incoming As DRAVOLIOFloatResolvedRequest) As DRAVOLIOFloatPolicyDecision
            If Not IsReplaceAllowedByShield(GetShield(current)) Then
                Return DRAVOLIOFloatPolicyDecision.Reject("Current Float cannot be replaced because Shield blocks replace.")
            End If

            ' Same-owner permission is tried first, so a same owner with CanReplaceSameOwner needs
            ' no Replaceable flag. Any owner whose incoming descriptor is Replaceable also passes.
            If IsSameOwner(current, incoming) AndAlso incoming.Descriptor.CanReplaceSameOwner Then
                Return DRAVOLIOFloatPolicyDecision.Replace("Same-owner replace allowed by descriptor.")
            End If

            If incoming.Descriptor.Capabilities.HasFlag(DRAVOLIOFloatCapabilities.Replaceable) Then
                Return DRAVOLIOFloatPolicyDecision.Replace("Replace allowed by incoming descriptor capability.")
            End If

            Return DRAVOLIOFloatPolicyDecision.Reject("Incoming Float does not have replace permission.")
        End Function

        ''' <summary>
        ''' Either descriptor flag is enough, and a missing request or descriptor counts as not
        ''' queueable rather than throwing.
        ''' </summary>
        Private Shared Function CanQueue(ByVal incoming As DRAVOLIOFloatResolvedRequest) As Boolean
            If incoming Is Nothing OrElse incoming.Descriptor Is Nothing Then Return False
            If incoming.Descriptor.CanQueue Then Return True
            Return incoming.Descriptor.Capabilities.HasFlag(DRAVOLIOFloatCapabilities.Queueable)
        End Function

        Private Shared Function IsSameOwner(ByVal current As DRAVOLIOFloatLifecycleRecord,
                                            ByVal incoming As DRAVOLIOFloatResolvedRequest) As Boolean
            ' Missing inputs yield False, which sends the caller down the different-owner rules.
            If current Is Nothing OrElse incoming Is Nothing OrElse incoming.Request Is Nothing Then Return False
            ' The owner token on the current record's handle is compared with the token in the
            ' incoming request; what counts as equal is decided by DRAVOLIOFloatOwnerToken.Same.
            Return DRAVOLIOFloatOwnerToken.Same(current.Handle.OwnerToken, incoming.Request.OwnerToken)
        End Function

        Private Shared Function IsSameHandle(ByVal left As DRAVOLIOFloatHandle, ByVal right As DRAVOLIOFloatHandle) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return False
            Return left.Id = right.Id AndAlso left.Generation = right.Generation
        End Function

        Private Shared Function NormalizeOwner(ByVal ownerKey As String) As String

            Return DRAVOLIOFloatOwnerToken.NormalizeKey(ownerKey)
        End Function

        Private Shared Function GetShield(ByVal record As DRAVOLIOFloatLifecycleRecord) As DRAVOLIOFloatShieldOptions
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Shield Is Nothing Then Return DRAVOLIOFloatShieldOptions.None
            Return record.ResolvedRequest.Shield
        End Function

        ''' <summary>
        ''' A Nothing Shield behaves like Mode None. Soft and DecisionRequired defer to
        ''' AllowReplace, while SystemLocked and any unlisted mode refuse.
        ''' </summary>
        Private Shared Function IsReplaceAllowedByShield(ByVal shield As DRAVOLIOFloatShieldOptions) As Boolean
            If shield Is Nothing Then Return True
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
        ''' requestedBySession is not consulted here. User-style dismissals (outside pointer,
        ''' Escape, cancel, replace, close-all) each follow their own Allow flag, owner and runtime
        ''' reasons pass, and unlisted reasons fail.
        ''' </summary>
        Private Shared Function IsCloseAllowedForSoftShield(ByVal shield As DRAVOLIOFloatShieldOptions,
                                           ByVal reason As DRAVOLIOFloatCloseReason,
                                           ByVal requestedBySession As Boolean) As Boolean

            Select Case reason
                Case DRAVOLIOFloatCloseReason.OutsidePointer
                    Return shield.AllowOutsideDismiss

                Case DRAVOLIOFloatCloseReason.EscapeKey
                    Return shield.AllowEscape

                Case DRAVOLIOFloatCloseReason.Cancelled
                    Return shield.AllowCancel

                Case DRAVOLIOFloatCloseReason.Replaced
                    Return shield.AllowReplace

                Case DRAVOLIOFloatCloseReason.CloseAll
                    Return shield.AllowCloseAll

                Case DRAVOLIOFloatCloseReason.Accepted,
                 DRAVOLIOFloatCloseReason.OwnerDisposed,
                 DRAVOLIOFloatCloseReason.SystemShutdown,
                 DRAVOLIOFloatCloseReason.Failed
                    Return True ' DRAVOLIO owner/runtime can close through Soft Shield.
                Case DRAVOLIOFloatCloseReason.Programmatic
                    Return True ' DRAVOLIO owner/runtime can close regardless of Soft Shield state.

                Case Else
                    Return False
            End Select

        End Function
        ''' <summary>
        ''' Evaluates whether Close is allowed by Shield.
        ''' Owner/lower layers may force close; Session accepted, cancelled, failed and shutdown closes are decided first.
        ''' </summary>
        Private Shared Function IsCloseAllowedByShield(ByVal shield As DRAVOLIOFloatShieldOptions,
                                                       ByVal reason As DRAVOLIOFloatCloseReason,
                                                       ByVal requestedBySession As Boolean) As Boolean
            ' Session-requested Accepted, Cancelled, Failed and SystemShutdown closes are settled
            ' before Mode is read, so they bypass the mode tables. For example, a session
            ' Cancelled close under SystemLocked is allowed whenever AllowCancel is True.
            If shield Is Nothing Then Return True
            If requestedBySession Then
                ' Other session reasons, such as EscapeKey, fall out of this Select and are judged
                ' by the Mode rules like any other close.
                Select Case reason
                    Case DRAVOLIOFloatCloseReason.Accepted
                        Return True
                    Case DRAVOLIOFloatCloseReason.Cancelled
                        Return shield.AllowCancel
                    Case DRAVOLIOFloatCloseReason.Failed, DRAVOLIOFloatCloseReason.SystemShutdown
                        Return True ' Session can respect a pre-close decline result.
                End Select
            End If


            ' Mode chooses the rule table, and an unlisted mode refuses every close not already
            ' settled above.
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
        ''' Evaluates DecisionRequired Shield against an allow-list.
        ''' Session may only close after a real accepted decision; Owner/lower close remains allowed.
        ''' </summary>
        Private Shared Function IsCloseAllowedForDecisionRequiredShield(ByVal shield As DRAVOLIOFloatShieldOptions,
                                                                        ByVal reason As DRAVOLIOFloatCloseReason,
                                                                        ByVal requestedBySession As Boolean) As Boolean
            ' Session Accepted, Cancelled and Failed closes return before this method is reached.
            ' So requestedBySession is False whenever those reasons get here, and they are
            ' refused; Programmatic is refused too, unlike under Soft.
            Select Case reason
                Case DRAVOLIOFloatCloseReason.Accepted
                    Return requestedBySession
                Case DRAVOLIOFloatCloseReason.Cancelled
                    Return requestedBySession AndAlso shield.AllowCancel
                Case DRAVOLIOFloatCloseReason.Failed
                    Return requestedBySession
                Case DRAVOLIOFloatCloseReason.SystemShutdown
                    Return True
                Case DRAVOLIOFloatCloseReason.OwnerDisposed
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
                    Return False
                Case Else
                    Return False
            End Select
        End Function

        Private Shared Function IsCloseAllowedForSystemLockedShield(ByVal reason As DRAVOLIOFloatCloseReason,
                                                                    ByVal requestedBySession As Boolean) As Boolean
            ' SystemLocked admits only shutdown, owner disposal and a session-reported failure,
            ' and that failure is already answered True earlier for session calls. Every user
            ' dismissal, replace, close-all and programmatic close is refused.
            Select Case reason
                Case DRAVOLIOFloatCloseReason.SystemShutdown
                    Return True
                Case DRAVOLIOFloatCloseReason.OwnerDisposed
                    Return True
                Case DRAVOLIOFloatCloseReason.Failed
                    Return requestedBySession
                Case Else
                    Return False
            End Select
        End Function
    End Class
End Namespace
