' Routes pointer, wheel, keyboard, text and IME input from a Skia GL control to a list of
' registered input participants, tried in ascending numeric priority order. Each event goes to
' participants one at a time until one returns a result that asks to stop routing, and that
' result's flags can release capture, clear hover or replay the move further down the order. A
' cursor-sync path polls the cursor and turns it into a synthetic move. It remembers the last
' synced point and target kind so repeated polls at the same spot do nothing. Every participant
' call and host callback is wrapped so that an exception is logged and routing carries on.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports ZenleNor.Diagnostics
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Host

    ''' <summary>
    ''' Participants are held in one list kept sorted by priority, and no two of them may share a
    ''' priority. "Below" a priority means a numerically larger priority, which is routed later.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaInputRoutingPipeline

        ''' <summary>
        ''' The host control. Its client area decides whether the cursor is inside, and it converts
        ''' screen coordinates to client pixels.
        ''' </summary>
        Private ReadOnly _sk As SKGLControl
        ''' <summary>
        ''' Polled on every sync and every routed move. While it returns True, moves are not routed
        ''' and hover is cleared instead.
        ''' </summary>
        Private ReadOnly _resizePulseProvider As Func(Of Boolean)
        Private ReadOnly _invalidate As Action
        ''' <summary>
        ''' Kept in ascending Priority order by Register, so iterating it directly gives the routing
        ''' order.
        ''' </summary>
        Private ReadOnly _participants As New List(Of IMASInputParticipant)()
        ''' <summary>
        ''' False means no sync has been recorded, so the next SyncMouseFromCursor can never be
        ''' skipped. Capture release, focus loss and clearing all reset it.
        ''' </summary>
        Private _hasLastSyncedMousePoint As Boolean
        Private _lastSyncedMousePoint As Point
        ''' <summary>
        ''' Stored together with the point. A sync is skipped only when both the point and this
        ''' target kind match the last ones.
        ''' </summary>
        Private _lastSyncedMouseTarget As MouseSyncTarget = MouseSyncTarget.None

        Friend Sub New(sk As SKGLControl, resizePulseProvider As Func(Of Boolean), invalidate As Action)
            If sk Is Nothing Then
                Throw New ArgumentNullException(NameOf(sk))
            End If

            _sk = sk
            ' Null callbacks are replaced with a provider that always returns False and an
            ' invalidate that does nothing, so later code never checks them for Nothing.
            _resizePulseProvider = If(resizePulseProvider, Function() False)
            _invalidate = If(invalidate, Sub()
                                         End Sub)
        End Sub

        Friend Sub Register(participant As IMASInputParticipant)
            If participant Is Nothing Then
                Throw New ArgumentNullException(NameOf(participant))
            End If

            ' Duplicate priorities are rejected before the add, which keeps the sort order
            ' unambiguous and lets priority comparisons pick out exactly one participant.
            For Each existing As IMASInputParticipant In _participants
                If existing.Priority = participant.Priority Then
                    Throw New InvalidOperationException("An input participant is already registered for priority " & participant.Priority.ToString() & ".")
                End If
            Next

            _participants.Add(participant)
            ' Sorting by the difference of the integer priorities puts lower numbers first. For
            ' example, registering priority 5 and then 2 leaves the list ordered 2, 5.
            _participants.Sort(Function(a, b) CInt(a.Priority) - CInt(b.Priority))
        End Sub

        Friend ReadOnly Property HasPointerCapture As Boolean
            Get
                ' True as soon as any participant reports capture. SyncMouseFromCursor uses this
                ' to stand aside while a drag or similar interaction owns the pointer.
                For Each participant As IMASInputParticipant In _participants
                    If participant.HasPointerCapture Then
                        Return True
                    End If
                Next

                Return False
            End Get
        End Property

        Friend Sub ForceReleaseAllCapture()
            For Each participant As IMASInputParticipant In _participants
                ' Each participant is released and cleared through its safe wrapper, so one
                ' throwing participant does not stop the rest from being reset.
                SafeReleaseCapture(participant)
                SafeClearHover(participant)
            Next

            ' Forgetting the last synced point ensures the next cursor sync routes a move even if
            ' the cursor has not moved, which rebuilds hover state after the reset.
            _hasLastSyncedMousePoint = False
            RequestInvalidate()
        End Sub

        Friend Sub HostLostFocus()
            For Each participant As IMASInputParticipant In _participants
                Try
                    ' Every participant is told about focus loss, even when an earlier one throws,
                    ' because the exception is swallowed inside the loop.
                    participant.HostLostFocus()
                Catch ex As Exception
                    Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                        ex,
                        "RootInput.Participant.HostLostFocus." & participant.Name,
                        DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                        "HostLostFocus")
                End Try
            Next

            _hasLastSyncedMousePoint = False
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Returns True when it did something: routed a move, or cleared hover for the resize or
        ''' outside cases. It returns False when capture is held, the conversion fails, or the point
        ''' and target match the last sync.
        ''' </summary>
        Friend Function SyncMouseFromCursor(Optional force As Boolean = False) As Boolean
            ' Returns without updating the remembered point, so the first sync after capture ends
            ' is compared against the pre-capture state.
            If HasPointerCapture Then
                Return False
            End If

            Dim pointPx As Point
            Try
                pointPx = _sk.PointToClient(Cursor.Position)
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.SyncMouseFromCursor.PointToClient",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SyncMouseFromCursor")
                Return False
            End Try

            ' The resize case is checked before the bounds test, so a cursor outside the control
            ' during a resize pulse is recorded as ResizePulse, not OutsideHost.
            If IsResizePulseActive() Then
                ' Force is not applied here or in the outside-host branch. Repeating the same
                ' point in these two states is always skipped.
                If ShouldSkipMouseSync(pointPx, MouseSyncTarget.ResizePulse) Then
                    Return False
                End If

                ' Clears hover on the TopBar priority participant and every participant after it,
                ' without routing a move.
                ClearPointerHoverFrom(DRAVOLIOInputRoutingPriority.TopBar)
                MarkMouseSync(pointPx, MouseSyncTarget.ResizePulse)
                RequestInvalidate()
                Return True
            End If

            ' Client-pixel bounds are half-open. With a 800x600 client size, (799,599) is inside
            ' and (800,0) is outside.
            Dim insideHost As Boolean = pointPx.X >= 0 AndAlso
                                        pointPx.Y >= 0 AndAlso
                                        pointPx.X < _sk.ClientSize.Width AndAlso
                                        pointPx.Y < _sk.ClientSize.Height
            If Not insideHost Then
                If ShouldSkipMouseSync(pointPx, MouseSyncTarget.OutsideHost) Then
                    Return False
                End If

                ClearPointerHoverFrom(DRAVOLIOInputRoutingPriority.TopBar)
                MarkMouseSync(pointPx, MouseSyncTarget.OutsideHost)
                RequestInvalidate()
                Return True
            End If

            ' The target kind is resolved before the skip test because the same point can map to a
            ' different participant after a state change. For example, a panel gaining capture
            ' makes the repeat poll route again.
            Dim targetKind As MouseSyncTarget = ResolveMouseSyncTarget(pointPx.X, pointPx.Y)
            ' Force only bypasses this duplicate check. The capture, resize and outside-host exits
            ' above still apply.
            If Not force AndAlso ShouldSkipMouseSync(pointPx, targetKind) Then
                Return False
            End If

            ' A synthetic move carries no buttons and a zero value at the client point, with the
            ' screen cursor position passed along.
            Dim args As New DRAVOLIOSkiaPointerInputArgs(pointPx.X, pointPx.Y, MouseButtons.None, 0, Cursor.Position)
            RoutePointerMove(args)
            ' Recorded again after routing with the target resolved before routing.
            ' RoutePointerMove has already marked the same point, so both records agree.
            MarkMouseSync(pointPx, targetKind)
            Return True
        End Function

        Friend Function RoutePointerMove(args As DRAVOLIOSkiaPointerInputArgs) As Boolean
            If args Is Nothing Then
                Return False
            End If

            ' During a resize pulse the move is swallowed and reported as handled. The remembered
            ' sync point is left unchanged.
            If IsResizePulseActive() Then
                ClearPointerHoverFrom(DRAVOLIOInputRoutingPriority.TopBar)
                RequestInvalidate()
                Return True
            End If

            ' A routed move counts as synced, so the next frame's sync does not replay it.
            MarkMouseSync(New Point(args.XPx, args.YPx), ResolveMouseSyncTarget(args.XPx, args.YPx))
            ' Passing Nothing as the start priority routes from the first participant in order.
            Return RoutePointerMoveCore(args, Nothing)
        End Function

        Friend Function RoutePointerDown(args As DRAVOLIOSkiaPointerInputArgs) As Boolean
            If args Is Nothing Then
                Return False
            End If

            ' The first participant whose result stops routing decides the return value. If none
            ' stops routing, the down event is reported as not handled.
            For Each participant As IMASInputParticipant In OrderedParticipants()
                Dim result As DRAVOLIOInputRoutingResult = SafePointerDown(participant, args)
                If ApplyResult(participant, result, args) Then
                    Return result.Handled
                End If
            Next

            Return False
        End Function

        Friend Function RoutePointerUp(args As DRAVOLIOSkiaPointerInputArgs) As Boolean
            If args Is Nothing Then
                Return False
            End If

            For Each participant As IMASInputParticipant In OrderedParticipants()
                Dim result As DRAVOLIOInputRoutingResult = SafePointerUp(participant, args)
                If ApplyResult(participant, result, args) Then
                    Return result.Handled
                End If
            Next

            Return False
        End Function

        Friend Function RoutePointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As Boolean
            If args Is Nothing Then
                Return False
            End If

            ' Tracks participants already offered this wheel event, so each participant gets the
            ' event at most once across the four passes below.
            Dim attempted As New List(Of IMASInputParticipant)()
            ' First pass: only participants that both accept wheel and block lower priority, in
            ' priority order.
            For Each participant As IMASInputParticipant In OrderedParticipants()
                Dim caps As DRAVOLIOInputParticipantCapabilities = SafeCapabilities(participant)
                If Not (caps.AcceptsWheel AndAlso caps.BlocksLowerPriority) Then
                    Continue For
                End If

                attempted.Add(participant)
                Dim result As DRAVOLIOInputRoutingResult = SafePointerWheel(participant, args)
                If ApplyResult(participant, result, args) Then
                    Return result.Handled
                End If
            Next

            ' Second pass: participants that accept wheel and currently hold capture, so a
            ' captured scroller beats uncaptured ones.
            For Each participant As IMASInputParticipant In OrderedParticipants()
                If AlreadyRouted(attempted, participant) Then
                    Continue For
                End If

                Dim caps As DRAVOLIOInputParticipantCapabilities = SafeCapabilities(participant)
                If Not (caps.AcceptsWheel AndAlso caps.HasCapture) Then
                    Continue For
                End If

                attempted.Add(participant)
                Dim result As DRAVOLIOInputRoutingResult = SafePointerWheel(participant, args)
                If ApplyResult(participant, result, args) Then
                    Return result.Handled
                End If
            Next

            ' Third pass: any remaining wheel participant that is not marked fallback-only.
            For Each participant As IMASInputParticipant In OrderedParticipants()
                If AlreadyRouted(attempted, participant) Then
                    Continue For
                End If

                Dim caps As DRAVOLIOInputParticipantCapabilities = SafeCapabilities(participant)
                If Not (caps.AcceptsWheel AndAlso Not caps.WheelFallbackOnly) Then
                    Continue For
                End If

                attempted.Add(participant)
                Dim result As DRAVOLIOInputRoutingResult = SafePointerWheel(participant, args)
                If ApplyResult(participant, result, args) Then
                    Return result.Handled
                End If
            Next

            ' Last pass: fallback-only wheel participants, reached only when no earlier
            ' participant stopped routing. For example, a blocker that passes the event on,
            ' followed by a normal scroller that stops routing, means no fallback participant sees
            ' it.
            For Each participant As IMASInputParticipant In OrderedParticipants()
                If AlreadyRouted(attempted, participant) Then
                    Continue For
                End If

                Dim caps As DRAVOLIOInputParticipantCapabilities = SafeCapabilities(participant)
                If Not (caps.AcceptsWheel AndAlso caps.WheelFallbackOnly) Then
                    Continue For
                End If

                attempted.Add(participant)
                Dim result As DRAVOLIOInputRoutingResult = SafePointerWheel(participant, args)
                If ApplyResult(participant, result, args) Then
                    Return result.Handled
                End If
            Next

            ' Returns False when every pass finished without a participant stopping the routing,
            ' including when no participant accepts wheel.
            Return False
        End Function

        Friend Function RoutePointerLeave() As Boolean
            For Each participant As IMASInputParticipant In OrderedParticipants()
                Dim result As DRAVOLIOInputRoutingResult = SafePointerLeave(participant)
                ' Nothing is passed for pointer arguments, so a RefreshLowerPointerHover flag on a
                ' leave result cannot trigger a move replay.
                If ApplyResult(participant, result, Nothing) Then
                    Return result.Handled
                End If
            Next

            ' When no participant stops routing, the leave is still treated as handled and a
            ' redraw is requested.
            RequestInvalidate()
            Return True
        End Function

        ''' <summary>
        ''' Key events go to participants in priority order until one stops routing. With no pointer
        ''' arguments, the refresh-hover flag has no effect here.
        ''' </summary>
        Friend Function RouteKeyDown(e As KeyEventArgs) As Boolean
            If e Is Nothing Then
                Return False
            End If

            For Each participant As IMASInputParticipant In OrderedParticipants()
                Dim result As DRAVOLIOInputRoutingResult = SafeKeyDown(participant, e)
                If ApplyResult(participant, result, Nothing) Then
                    Return result.Handled
                End If
            Next

            Return False
        End Function

        Friend Function RouteKeyUp(e As KeyEventArgs) As Boolean
            If e Is Nothing Then
                Return False
            End If

            For Each participant As IMASInputParticipant In OrderedParticipants()
                Dim result As DRAVOLIOInputRoutingResult = SafeKeyUp(participant, e)
                If ApplyResult(participant, result, Nothing) Then
                    Return result.Handled
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Routes one typed character as a one-character string, for example 'a' as "a". It returns
        ''' False without calling any participant for the excluded keys and any other control
        ''' character.
        ''' </summary>
        Friend Function RouteTextInput(e As KeyPressEventArgs) As Boolean
            If e Is Nothing Then
                Return False
            End If

            Select Case e.KeyChar
                ' These key codes are converted to characters and compared with KeyChar, so
                ' backspace, tab, line feed, enter and escape characters are never routed as text.
                Case ChrW(Keys.Back), ChrW(Keys.Tab), ChrW(Keys.LineFeed), ChrW(Keys.Enter), ChrW(Keys.Escape)
                    Return False
            End Select

            ' Catches the remaining control characters not listed above, so participants receive
            ' only non-control characters.
            If Char.IsControl(e.KeyChar) Then
                Return False
            End If

            Dim text As String = e.KeyChar.ToString()
            For Each participant As IMASInputParticipant In OrderedParticipants()
                Dim result As DRAVOLIOInputRoutingResult = SafeTextInput(participant, e, text)
                If ApplyResult(participant, result, Nothing) Then
                    Return result.Handled
                End If
            Next

            Return False
        End Function

        Friend Function RouteWin32ImeMessage(m As Message) As Boolean
            Select Case m.Msg
                ' Only these three message codes are offered to participants. Any other message
                ' returns False without touching them.
                Case &H10D, &H10E, &H10F
                    For Each participant As IMASInputParticipant In OrderedParticipants()
                        Dim result As DRAVOLIOInputRoutingResult = SafeWin32ImeMessage(participant, m)
                        If ApplyResult(participant, result, Nothing) Then
                            Return result.Handled
                        End If
                    Next
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Shared by normal moves and by hover-refresh replays. A replay passes the priority of the
        ''' participant that asked for it, so only participants after it are visited.
        ''' </summary>
        Private Function RoutePointerMoveCore(args As DRAVOLIOSkiaPointerInputArgs, startAfter As DRAVOLIOInputRoutingPriority?) As Boolean
            For Each participant As IMASInputParticipant In OrderedParticipants()
                ' Participants at or before startAfter are skipped. For example, with priorities
                ' 1, 2, 3 and startAfter 1, only 2 and 3 receive the move.
                If startAfter.HasValue AndAlso participant.Priority <= startAfter.Value Then
                    Continue For
                End If

                ' Each participant's move handling is timed and recorded with its handled and
                ' invalidate flags. A Nothing result is recorded as false for both.
                Dim stamp As Long = DRAVOLIOFrameDiagnostics.Timestamp()
                Dim result As DRAVOLIOInputRoutingResult = SafePointerMove(participant, args)
                DRAVOLIOFrameDiagnostics.RecordInputRoute(
                    participant.Name,
                    stamp,
                    result IsNot Nothing AndAlso result.Handled,
                    result IsNot Nothing AndAlso result.RequiresInvalidate)
                ' ApplyResult can call back into this method with a later start priority, so one
                ' move may recurse once per participant that requests a hover refresh.
                If ApplyResult(participant, result, args) Then
                    Return result.Handled
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Reports empty capabilities for a missing participant, a Nothing result or a throwing
        ''' getter, so the wheel passes and target resolution simply skip that participant.
        ''' </summary>
        Private Shared Function SafeCapabilities(participant As IMASInputParticipant) As DRAVOLIOInputParticipantCapabilities
            If participant Is Nothing Then
                Return DRAVOLIOInputParticipantCapabilities.None()
            End If

            Try
                Dim caps As DRAVOLIOInputParticipantCapabilities = participant.Capabilities
                If caps Is Nothing Then
                    Return DRAVOLIOInputParticipantCapabilities.None()
                End If
                Return caps
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.Capabilities." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafeCapabilities")
                Return DRAVOLIOInputParticipantCapabilities.None()
            End Try
        End Function

        ''' <summary>
        ''' Matches by reference, not by equality, so two distinct participant objects are never
        ''' mistaken for one another.
        ''' </summary>
        Private Shared Function AlreadyRouted(routed As List(Of IMASInputParticipant), participant As IMASInputParticipant) As Boolean
            If routed Is Nothing OrElse participant Is Nothing Then
                Return False
            End If

            For Each existing As IMASInputParticipant In routed
                If Object.ReferenceEquals(existing, participant) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Applies a result's side effects in a fixed order: release lower captures, clear lower
        ''' hover, replay the move below, then invalidate. It returns StopRouting to the routing
        ''' loop, and a Nothing result neither does anything nor stops routing.
        ''' </summary>
        Private Function ApplyResult(participant As IMASInputParticipant, result As DRAVOLIOInputRoutingResult, pointerArgs As DRAVOLIOSkiaPointerInputArgs) As Boolean
            If result Is Nothing Then
                Return False
            End If

            If result.ReleaseLowerPointerCaptures Then
                ' Only participants after this one in priority order are released. The participant
                ' that produced the result keeps any capture it holds.
                ReleasePointerCapturesBelow(participant.Priority)
            End If

            If result.ClearLowerPointerHover Then
                ClearPointerHoverBelow(participant.Priority)
            End If

            ' The replay needs a pointer position, so key, text, IME and leave routing, which pass
            ' Nothing here, never refresh lower hover.
            If result.RefreshLowerPointerHover AndAlso pointerArgs IsNot Nothing Then
                RoutePointerMoveCore(pointerArgs, participant.Priority)
            End If

            If result.RequiresInvalidate Then
                RequestInvalidate()
            End If

            Return result.StopRouting
        End Function

        ''' <summary>
        ''' The first participant wanting hover sync that either blocks lower priority, holds
        ''' capture or wants the point decides the target. If none qualifies, the result is
        ''' Controls.
        ''' </summary>
        Private Function ResolveMouseSyncTarget(xPx As Integer, yPx As Integer) As MouseSyncTarget
            For Each participant As IMASInputParticipant In OrderedParticipants()
                Dim caps As DRAVOLIOInputParticipantCapabilities = SafeCapabilities(participant)
                If Not caps.WantsHoverSync Then
                    Continue For
                End If

                ' BlocksLowerPriority and HasCapture claim the cursor wherever it is. Otherwise
                ' the participant's own hit test decides.
                If caps.BlocksLowerPriority OrElse caps.HasCapture OrElse participant.WantsPointer(xPx, yPx) Then
                    Return MouseSyncTargetFor(participant.Priority)
                End If
            Next

            Return MouseSyncTarget.Controls
        End Function

        ''' <summary>
        ''' Only the FloatRuntime and TopBar priorities get their own target kinds. Every other
        ''' priority is folded into Controls, so moves between two such participants at one point
        ''' compare as the same target.
        ''' </summary>
        Private Shared Function MouseSyncTargetFor(priority As DRAVOLIOInputRoutingPriority) As MouseSyncTarget
            Select Case priority
                Case DRAVOLIOInputRoutingPriority.FloatRuntime
                    Return MouseSyncTarget.FloatRuntime
                Case DRAVOLIOInputRoutingPriority.TopBar
                    Return MouseSyncTarget.TopBar
                Case Else
                    Return MouseSyncTarget.Controls
            End Select
        End Function

        ''' <summary>
        ''' Returns the participant with exactly this priority, or Nothing. Because Register forbids
        ''' duplicate priorities, at most one can match.
        ''' </summary>
        Private Function ParticipantAt(priority As DRAVOLIOInputRoutingPriority) As IMASInputParticipant
            For Each participant As IMASInputParticipant In _participants
                If participant.Priority = priority Then
                    Return participant
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the live list, already sorted by Register. Registering during a routing loop
        ''' would change the list being iterated.
        ''' </summary>
        Private Function OrderedParticipants() As IEnumerable(Of IMASInputParticipant)
            Return _participants
        End Function

        Private Sub ReleasePointerCapturesBelow(priority As DRAVOLIOInputRoutingPriority)
            For Each participant As IMASInputParticipant In _participants
                ' Strictly greater means later in routing order. The participant at the given
                ' priority is left alone.
                If participant.Priority > priority Then
                    SafeReleaseCapture(participant)
                End If
            Next
        End Sub

        Private Sub ClearPointerHoverBelow(priority As DRAVOLIOInputRoutingPriority)
            For Each participant As IMASInputParticipant In _participants
                ' Same strict comparison as the capture release, so the participant that asked for
                ' the clear keeps its own hover.
                If participant.Priority > priority Then
                    SafeClearHover(participant)
                End If
            Next
        End Sub

        Private Sub ClearPointerHoverFrom(priority As DRAVOLIOInputRoutingPriority)
            For Each participant As IMASInputParticipant In _participants
                ' Inclusive comparison, so the participant at the given priority is cleared along
                ' with everything routed after it.
                If participant.Priority >= priority Then
                    SafeClearHover(participant)
                End If
            Next
        End Sub

        ''' <summary>
        ''' A throwing provider is logged and counts as no resize pulse, so input keeps flowing
        ''' normally.
        ''' </summary>
        Private Function IsResizePulseActive() As Boolean
            Try
                Return _resizePulseProvider.Invoke()
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.ResizePulse",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "IsResizePulseActive")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' True only when a previous sync exists and both the point and the target kind match it.
        ''' For example, a last sync of (10,20,TopBar) and a new one of (10,20,Controls) is not
        ''' skipped.
        ''' </summary>
        Private Function ShouldSkipMouseSync(pointPx As Point, target As MouseSyncTarget) As Boolean
            Return _hasLastSyncedMousePoint AndAlso
                   _lastSyncedMouseTarget = target AndAlso
                   _lastSyncedMousePoint.X = pointPx.X AndAlso
                   _lastSyncedMousePoint.Y = pointPx.Y
        End Function

        ''' <summary>
        ''' The flag is set last, after the point and target are stored.
        ''' </summary>
        Private Sub MarkMouseSync(pointPx As Point, target As MouseSyncTarget)
            _lastSyncedMousePoint = pointPx
            _lastSyncedMouseTarget = target
            _hasLastSyncedMousePoint = True
        End Sub

        ''' <summary>
        ''' The callback is wrapped so that a failing redraw request does not abort the routing call
        ''' that triggered it.
        ''' </summary>
        Private Sub RequestInvalidate()
            Try
                _invalidate.Invoke()
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Pipeline.Invalidate",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RequestInvalidate")
            End Try
        End Sub

        Private Shared Sub SafeReleaseCapture(participant As IMASInputParticipant)
            Try
                participant.ReleasePointerCapture()
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.ReleaseCapture." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafeReleaseCapture")
            End Try
        End Sub

        Private Shared Sub SafeClearHover(participant As IMASInputParticipant)
            Try
                participant.ClearPointerHover()
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.ClearHover." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafeClearHover")
            End Try
        End Sub

        Private Shared Function SafePointerMove(participant As IMASInputParticipant, args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            Try
                Return participant.PointerMove(args)
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.PointerMove." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafePointerMove")
                ' The exception is logged and replaced by the ContinueRouting result, so the event
                ' is offered to the next participant in order.
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Try
        End Function

        Private Shared Function SafePointerDown(participant As IMASInputParticipant, args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            Try
                Return participant.PointerDown(args)
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.PointerDown." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafePointerDown")
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Try
        End Function

        Private Shared Function SafePointerUp(participant As IMASInputParticipant, args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            Try
                Return participant.PointerUp(args)
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.PointerUp." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafePointerUp")
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Try
        End Function

        Private Shared Function SafePointerWheel(participant As IMASInputParticipant, args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            Try
                Return participant.PointerWheel(args)
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.PointerWheel." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafePointerWheel")
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Try
        End Function

        Private Shared Function SafePointerLeave(participant As IMASInputParticipant) As DRAVOLIOInputRoutingResult
            Try
                Return participant.PointerLeave()
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.PointerLeave." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafePointerLeave")
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Try
        End Function

        Private Shared Function SafeKeyDown(participant As IMASInputParticipant, e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            Try
                Return participant.KeyDown(e)
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.KeyDown." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafeKeyDown")
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Try
        End Function

        Private Shared Function SafeKeyUp(participant As IMASInputParticipant, e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            Try
                Return participant.KeyUp(e)
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.KeyUp." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafeKeyUp")
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Try
        End Function

        Private Shared Function SafeTextInput(participant As IMASInputParticipant, e As KeyPressEventArgs, text As String) As DRAVOLIOInputRoutingResult
            Try
                Return participant.TextInput(e, text)
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.TextInput." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafeTextInput")
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Try
        End Function

        Private Shared Function SafeWin32ImeMessage(participant As IMASInputParticipant, m As Message) As DRAVOLIOInputRoutingResult
            Try
                Return participant.Win32ImeMessage(m)
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Participant.Win32Ime." & participant.Name,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafeWin32ImeMessage")
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Try
        End Function

        ''' <summary>
        ''' Classifies what the last cursor sync landed on for duplicate detection. None is only the
        ''' initial value. ResizePulse and OutsideHost are recorded without routing a move, while
        ''' the other kinds are recorded after routing one.
        ''' </summary>
        Private Enum MouseSyncTarget
            None = 0
            ResizePulse = 1
            OutsideHost = 2
            FloatRuntime = 3
            TopBar = 4
            Controls = 5
        End Enum

    End Class

End Namespace
