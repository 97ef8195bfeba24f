Imports System.ComponentModel
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.TextInput

Namespace ZenleNor.Application
''' <summary>
''' Facade over the root host's controls layer. It tracks which controls a retained layout owns, so
''' layout changes can dispose them, and keeps at most one retained layout session of any kind.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationWindowControls
    ''' <summary>
    ''' The root host is used for the layout sessions, for the theme and DPI context of direct
    ''' placement, for popovers and drawers, and for menu-bar drop-downs. The controls layer is read
    ''' from it once in the constructor and cached in _layer.
    ''' </summary>
    Private ReadOnly _rootHost As Host.DRAVOLIOSkiaRootHost
    ''' <summary>
    ''' Every structural operation goes to this single layer: add, remove, clear, reorder, focus and
    ''' snapshot. It holds consumer-added and layout-owned controls in one list.
    ''' </summary>
    Private ReadOnly _layer As Controls.ControlsLayer
    ''' <summary>
    ''' At most one of the three session fields is non-null at any time. Each one is assigned only
    ''' right after ClearRetainedLayoutSessionsInternal has disposed all three and set them to
    ''' Nothing.
    ''' </summary>
    Private _layoutPageSession As DRAVOLIOApplicationControlsLayoutSession
    Private _layoutRegionsSession As DRAVOLIOApplicationControlsRegionLayoutSession
    Private _layoutApplicationSurfaceSession As DRAVOLIOApplicationControlsApplicationSurfaceLayoutSession
    ''' <summary>
    ''' These are the controls the retained layout owns and may dispose. Entries join through build
    ''' admission or through reconcile. They leave through reconcile, through release, or when a
    ''' consumer adds the control directly. The set can still hold a control that is no longer in
    ''' the layer, and release disposes that control too.
    ''' </summary>
    Private ReadOnly _layoutHostedControls As New HashSet(Of Controls.DRAVOLIOControlBase)()
    ''' <summary>
    ''' This is the nesting depth of open build admission scopes. Begin raises it by one and End
    ''' lowers it but clamps at zero. Admission counts as active whenever the depth is above zero.
    ''' </summary>
    Private _retainedLayoutBuildAdmissionDepth As Integer

    ''' <summary>
    ''' Both the host and its controls layer are required. After construction the layer is never
    ''' null.
    ''' </summary>
    Friend Sub New(rootHost As Host.DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        _rootHost = rootHost
        ' The layer is read only once. If the host's ControlsLayerCore changes later, this facade
        ' keeps using the layer it captured here.
        _layer = rootHost.ControlsLayerCore
        ' The exception names the host property instead of a parameter, so the message points at
        ' the missing layer rather than at rootHost.
        If _layer Is Nothing Then Throw New ArgumentNullException(NameOf(Host.DRAVOLIOSkiaRootHost.ControlsLayerCore))
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            ' The count comes straight from the layer, so it includes layout-owned and
            ' consumer-added controls alike. Popovers and drawers created by this facade are never
            ' added to the layer, so they are not counted.
            Return _layer.Count
        End Get
    End Property

    ''' <summary>
    ''' The release runs whether or not the control is in the layer and whether or not the layout
    ''' owns it. Removing even a consumer-added control therefore ends the retained layout.
    ''' </summary>
    Public Sub Remove(control As Controls.DRAVOLIOControlBase)
        ' A null control returns before any release happens, so Remove(Nothing) leaves the
        ' retained sessions and owned controls intact.
        If control Is Nothing Then Return
        ' Releasing retained layout comes before the removal, so layout-owned controls are
        ' disposed first and no session keeps managing the layer afterwards.
        ReleaseRetainedLayoutForDirectMutationInternal()
        _layer.Remove(control)
    End Sub

    ''' <summary>
    ''' Clear also ends the retained layout. The release disposes the layout-owned controls, and the
    ''' layer's Clear then handles whatever is still hosted.
    ''' </summary>
    Public Sub Clear()
        ReleaseRetainedLayoutForDirectMutationInternal()
        _layer.Clear()
    End Sub

    ''' <summary>
    ''' Z-order changes keep the retained layout.
    ''' </summary>
    Public Sub BringToFront(control As Controls.DRAVOLIOControlBase)
        ' A null control is ignored here, as it is in Remove, Place and Focus.
        If control Is Nothing Then Return
        ' Unlike Remove and Clear, reordering never calls
        ' ReleaseRetainedLayoutForDirectMutationInternal. A later reconcile may restack the
        ' desired controls back into the layout's order.
        _layer.BringToFront(control)
    End Sub

    ''' <summary>
    ''' EndUpdate runs in Finally, so an exception in the action does not leave the layer in update
    ''' mode.
    ''' </summary>
    Public Sub PerformUpdate(updateAction As Action(Of DRAVOLIOApplicationWindowControls))
        ' The null check runs before BeginUpdateInternal, so a missing action never opens an
        ' update on the layer.
        If updateAction Is Nothing Then Throw New ArgumentNullException(NameOf(updateAction))

        ' The layer's batch opens before the action runs. Calls the action makes can open their
        ' own brackets inside this one, for example a Remove that releases the retained layout.
        _layer.BeginUpdateInternal()
        Try
            ' The action receives this facade, not the raw layer. Add, Remove, Clear and Place
            ' called inside it follow the same ownership and release rules as they do outside it.
            updateAction(Me)
        Finally
            _layer.EndUpdateInternal()
        End Try
    End Sub

    ''' <summary>
    ''' This overload passes Nothing, so the session is created without a fixed size profile.
    ''' </summary>
    Public Function LayoutPage(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As Boolean
        Return LayoutPageInternal(buildAction, Nothing)
    End Function

    Public Function LayoutPage(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder),
                               density As DRAVOLIOControlDensity) As Boolean
        ' The density is turned into a size profile. The sizeProfile overload normalizes the
        ' profile it is given, and the parameterless overload passes no fixed profile.
        Return LayoutPageInternal(buildAction, DRAVOLIOSizeProfile.FromDensity(density))
    End Function

    Public Function LayoutPage(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder),
                               sizeProfile As DRAVOLIOSizeProfile) As Boolean
        Return LayoutPageInternal(buildAction, DRAVOLIOSizeProfile.Normalize(sizeProfile))
    End Function

    Private Function LayoutPageInternal(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder),
                                        fixedSizeProfile As DRAVOLIOSizeProfile) As Boolean
        ' A null build action throws before any session exists, so nothing is disposed and the
        ' retained layout stays as it was.
        If buildAction Is Nothing Then Throw New ArgumentNullException(NameOf(buildAction))

        ' The new session is applied before any retained session is touched. If it throws or
        ' reports failure, only the new session is disposed and the previous layout stays in
        ' force.
        Dim session As New DRAVOLIOApplicationControlsLayoutSession(_rootHost, Me, buildAction, fixedSizeProfile)
        ' applied starts as False and becomes True only from ApplyNow's return value. On the
        ' exception path the value is never read because the exception is rethrown.
        Dim applied As Boolean = False
        Try
            ' ApplyNow runs the build immediately. The session is given both the root host and
            ' this facade, so during the apply it has access to the Friend admission, reconcile
            ' and plan members of this class.
            applied = session.ApplyNow()
        Catch ex As Exception
            ' The new session is disposed before the exception continues. Throw with no argument
            ' rethrows the same exception object.
            session.Dispose()
            Throw
        End Try

        ' For example, if ApplyNow returns False the policy returns True, the new session is
        ' disposed and LayoutPage returns False. Whichever page, region or surface session was
        ' stored before stays stored.
        If ShouldRetainExistingLayoutSessionAfterFailedApply(applied) Then
            session.Dispose()
            Return False
        End If

        ' Only one retained session of any kind is kept. A successful page layout disposes any
        ' page, region or surface session before it is stored.
        ClearRetainedLayoutSessionsInternal()
        ' ClearRetainedLayoutSessionsInternal does not modify _layoutHostedControls itself. The
        ' owned set therefore stays as the new session's apply left it.
        _layoutPageSession = session
        ' True means this call's session applied and is now the only retained session.
        Return True
    End Function

    ''' <summary>
    ''' These overloads are Friend and hidden as Advanced in editors. They are otherwise shaped like
    ''' the LayoutPage overloads, and Nothing again means no fixed size profile.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function LayoutRegions(buildAction As Action(Of DRAVOLIOApplicationLayoutRegionsBuilder)) As Boolean
        Return LayoutRegionsInternal(buildAction, Nothing)
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function LayoutRegions(buildAction As Action(Of DRAVOLIOApplicationLayoutRegionsBuilder),
                                  density As DRAVOLIOControlDensity) As Boolean
        Return LayoutRegionsInternal(buildAction, DRAVOLIOSizeProfile.FromDensity(density))
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function LayoutRegions(buildAction As Action(Of DRAVOLIOApplicationLayoutRegionsBuilder),
                                  sizeProfile As DRAVOLIOSizeProfile) As Boolean
        Return LayoutRegionsInternal(buildAction, DRAVOLIOSizeProfile.Normalize(sizeProfile))
    End Function

    Private Function LayoutRegionsInternal(buildAction As Action(Of DRAVOLIOApplicationLayoutRegionsBuilder),
                                           fixedSizeProfile As DRAVOLIOSizeProfile) As Boolean
        ' A null build action throws before a region session is created.
        If buildAction Is Nothing Then Throw New ArgumentNullException(NameOf(buildAction))

        ' Same rule as the page layout: the retained region session is replaced only after the new
        ' one applies, and a failed or throwing apply disposes only the new session.
        Dim session As New DRAVOLIOApplicationControlsRegionLayoutSession(_rootHost, Me, buildAction, fixedSizeProfile)
        Dim applied As Boolean = False
        Try
            applied = session.ApplyNow()
        Catch ex As Exception
            session.Dispose()
            Throw
        End Try

        If ShouldRetainExistingLayoutSessionAfterFailedApply(applied) Then
            session.Dispose()
            Return False
        End If

        ' This step also disposes a retained page or surface session. Switching between layout
        ' kinds therefore replaces the retained session instead of adding a second one.
        ClearRetainedLayoutSessionsInternal()
        _layoutRegionsSession = session
        Return True
    End Function

    ''' <summary>
    ''' This is the public entry for surface layouts. It takes the same route as LayoutPage, but the
    ''' session is stored in the surface field.
    ''' </summary>
    Public Function LayoutApplicationSurface(buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder)) As Boolean
        Return LayoutApplicationSurfaceInternal(buildAction, Nothing)
    End Function

    Public Function LayoutApplicationSurface(buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder),
                                             density As DRAVOLIOControlDensity) As Boolean
        Return LayoutApplicationSurfaceInternal(buildAction, DRAVOLIOSizeProfile.FromDensity(density))
    End Function

    Public Function LayoutApplicationSurface(buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder),
                                             sizeProfile As DRAVOLIOSizeProfile) As Boolean
        Return LayoutApplicationSurfaceInternal(buildAction, DRAVOLIOSizeProfile.Normalize(sizeProfile))
    End Function

    Private Function LayoutApplicationSurfaceInternal(buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder),
                                                      fixedSizeProfile As DRAVOLIOSizeProfile) As Boolean
        If buildAction Is Nothing Then Throw New ArgumentNullException(NameOf(buildAction))

        ' Same rule as the page layout: the retained surface session is replaced only after the
        ' new one applies, and a failed or throwing apply disposes only the new session.
        Dim session As New DRAVOLIOApplicationControlsApplicationSurfaceLayoutSession(_rootHost, Me, buildAction, fixedSizeProfile)
        Dim applied As Boolean = False
        Try
            applied = session.ApplyNow()
        Catch ex As Exception
            session.Dispose()
            Throw
        End Try

        If ShouldRetainExistingLayoutSessionAfterFailedApply(applied) Then
            session.Dispose()
            Return False
        End If

        ClearRetainedLayoutSessionsInternal()
        ' After this assignment, _layoutPageSession and _layoutRegionsSession are both Nothing.
        _layoutApplicationSurfaceSession = session
        Return True
    End Function

    ''' <summary>
    ''' Policy for a layout attempt: a failed apply keeps whatever session is already retained.
    ''' </summary>
    Friend Shared Function ShouldRetainExistingLayoutSessionAfterFailedApply(applied As Boolean) As Boolean
        ' For example, applied True gives False, so the caller keeps the new session and disposes
        ' the old one.
        Return Not applied
    End Function

    ''' <summary>
    ''' Disposes sessions only. Layout-owned controls stay in the layer and stay in the owned set.
    ''' Fields are cleared after disposal, so a second call does nothing.
    ''' </summary>
    Friend Sub ClearRetainedLayoutSessionsInternal()
        ' Each field is disposed and then set to Nothing. If a Dispose throws, that field and
        ' every field checked after it keep their current values.
        If _layoutPageSession IsNot Nothing Then
            _layoutPageSession.Dispose()
            _layoutPageSession = Nothing
        End If
        If _layoutRegionsSession IsNot Nothing Then
            _layoutRegionsSession.Dispose()
            _layoutRegionsSession = Nothing
        End If
        If _layoutApplicationSurfaceSession IsNot Nothing Then
            _layoutApplicationSurfaceSession.Dispose()
            _layoutApplicationSurfaceSession = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A direct structural change leaves layout mode. Every retained session is disposed and every
    ''' layout-owned control is disposed and dropped. Leftover owned controls count as retained
    ''' state even when no session remains. Returns False only when nothing was retained, and True
    ''' otherwise.
    ''' </summary>
    Friend Function ReleaseRetainedLayoutForDirectMutationInternal() As Boolean
        Dim hadRetainedLayoutState =
            _layoutPageSession IsNot Nothing OrElse
            _layoutRegionsSession IsNot Nothing OrElse
            _layoutApplicationSurfaceSession IsNot Nothing OrElse
            _layoutHostedControls.Count > 0
        ' When nothing is retained, the method returns False before any update bracket is opened
        ' on the layer.
        If Not ShouldReleaseRetainedLayoutForDirectMutation(hadRetainedLayoutState) Then Return False
        ClearRetainedLayoutSessionsInternal()
        ' Example: no session is stored and two controls are owned, one still in the layer.
        ' Clearing sessions does nothing. Both controls are disposed, so hostedControlsChanged is
        ' True and the method returns True.
        Dim hostedControlsChanged = ReleaseLayoutHostedControlsInternal()
        Return ShouldReportRetainedLayoutStateReleased(hadRetainedLayoutState, hostedControlsChanged)
    End Function

    Friend Shared Function ShouldReleaseRetainedLayoutForDirectMutation(hasRetainedLayoutState As Boolean) As Boolean
        ' This policy returns its input unchanged. A release happens exactly when some session or
        ' owned control exists.
        Return hasRetainedLayoutState
    End Function

    Friend Shared Function ShouldReportRetainedLayoutStateReleased(hadRetainedLayoutState As Boolean,
                                                                   hostedControlsChanged As Boolean) As Boolean
        ' Reached only when state was retained, so this always yields True there.
        Return If(hadRetainedLayoutState, True, hostedControlsChanged)
    End Function

    ''' <summary>
    ''' Build admission nests. Each Begin must be paired with an End, and admission stays active
    ''' while any scope is open.
    ''' </summary>
    Friend Sub BeginRetainedLayoutBuildAdmissionInternal()
        ' Example: Begin, Begin, End leaves the depth at 1, so admission stays active until the
        ' second End.
        _retainedLayoutBuildAdmissionDepth += 1
    End Sub

    Friend Sub EndRetainedLayoutBuildAdmissionInternal()
        ' An unmatched End is clamped at zero instead of going negative. Otherwise a later Begin
        ' would not reopen admission.
        If _retainedLayoutBuildAdmissionDepth <= 0 Then
            _retainedLayoutBuildAdmissionDepth = 0
            Return
        End If

        _retainedLayoutBuildAdmissionDepth -= 1
    End Sub

    Friend Function IsRetainedLayoutBuildAdmissionActiveInternal() As Boolean
        Return _retainedLayoutBuildAdmissionDepth > 0
    End Function

    Friend Function AdmitRetainedLayoutBuildControlInternal(control As Controls.DRAVOLIOControlBase,
                                                            wasAlreadyHosted As Boolean) As Boolean
        ' A null control, or a call made while no admission scope is open, returns False and
        ' leaves the owned set unchanged.
        If control Is Nothing Then Return False
        If Not IsRetainedLayoutBuildAdmissionActiveInternal() Then Return False
        ' A control that was already in the layer before this Add is claimed only if the layout
        ' already owned it. A build therefore never takes over a control the consumer added
        ' directly. The result is True only when the control is newly added to the owned set, so a
        ' duplicate admit returns False.
        If wasAlreadyHosted AndAlso Not _layoutHostedControls.Contains(control) Then Return False
        ' Example: admitting a new control A returns True, and admitting A again returns False
        ' because HashSet.Add finds it. A consumer control B that was already in the layer returns
        ' False and stays unowned.
        Return _layoutHostedControls.Add(control)
    End Function

    ''' <summary>
    ''' Makes the owned set match the next layout's controls. Null entries are skipped. Duplicates
    ''' keep their first position. A null sequence means no desired controls, which releases every
    ''' owned control.
    ''' </summary>
    Friend Function ReconcileLayoutHostedControlsInternal(controls As IEnumerable(Of ZenleNor.Controls.DRAVOLIOControlBase)) As Boolean
        ' The input is filtered before any change to the layer. If enumerating it throws, the
        ' layer and the owned set are left as they were.
        Dim desiredControls As New List(Of ZenleNor.Controls.DRAVOLIOControlBase)()
        Dim seen As New HashSet(Of ZenleNor.Controls.DRAVOLIOControlBase)()
        If controls IsNot Nothing Then
            For Each control In controls
                If control Is Nothing Then Continue For
                ' Example: the input A, Nothing, B, A becomes the desired list A, B.
                If seen.Add(control) Then desiredControls.Add(control)
            Next
        End If

        ' changed reports membership changes only. It is set by a stale owned control that was
        ' still hosted, or by a control newly added to the layer.
        Dim changed As Boolean = False
        ' All removals, additions and restacking happen inside one update bracket. The bracket is
        ' closed in Finally even if a step throws.
        _layer.BeginUpdateInternal()
        Try
            ' Iterates over a copy because owned entries are removed inside the loop. Disposing a
            ' stale control counts as a change only if it was still in the layer.
            For Each retained In _layoutHostedControls.ToArray()
                ' The first argument is True because every item here comes from the owned set. The
                ' decision therefore depends only on whether the next layout still wants the
                ' control.
                If ShouldRemoveStaleLayoutHostedControl(True, seen.Contains(retained)) Then
                    ' Membership is read before disposal, because a hosted control is disposed
                    ' through the layer's RemoveAndDispose.
                    Dim wasHosted = Contains(retained)
                    DisposeLayoutHostedControlInternal(retained)
                    If wasHosted Then changed = True
                    ' The entry leaves the owned set after disposal, whether or not it was still
                    ' hosted.
                    _layoutHostedControls.Remove(retained)
                End If
            Next

            ' A desired control that is already in the layer is neither re-added nor claimed.
            ' Consumer-added controls therefore stay consumer-owned.
            For Each control In desiredControls
                ' This checks the layer, not the owned set. An owned control that is still hosted
                ' is left in place without another Add.
                If Contains(control) Then Continue For
                _layer.Add(control)
                ' Only controls that this loop adds to the layer become owned here.
                _layoutHostedControls.Add(control)
                changed = True
            Next

            ' Stacking follows the order of the desired list. This runs for every desired control,
            ' including ones that were already present. Reordering alone does not set the result.
            ' Layers already stacked in that order are left alone: every pass of a retained layout
            ' (one per painted frame) would otherwise ask for another frame.
            Dim snapshot = _layer.GetSnapshot()
            ' With an empty desired list this starts True and the loop does nothing, so no
            ' restacking happens.
            Dim stacked As Boolean = snapshot.Length >= desiredControls.Count
            For index = 0 To desiredControls.Count - 1
                ' The check compares the last N snapshot entries with the desired list, position
                ' by position. Example: with snapshot A, B, C, D and desired C, D, positions 2 and
                ' 3 match. With desired D, C they do not match, so BringToFront is called for D
                ' and then for C.
                If stacked Then stacked = ReferenceEquals(snapshot(snapshot.Length - desiredControls.Count + index), desiredControls(index))
            Next
            If Not stacked Then
                For Each control In desiredControls
                    _layer.BringToFront(control)
                Next
            End If
        Finally
            _layer.EndUpdateInternal()
        End Try

        ' A pass that only restacks controls returns False.
        Return changed
    End Function

    ''' <summary>
    ''' Every owned control is disposed and the set is emptied, including controls no longer in the
    ''' layer. The result is True only if at least one of them was still in the layer.
    ''' </summary>
    Friend Function ReleaseLayoutHostedControlsInternal() As Boolean
        Dim changed As Boolean = False
        _layer.BeginUpdateInternal()
        Try
            ' The loop runs over an array of the set's current entries because controls are
            ' disposed during the loop. The set itself is cleared once, afterwards.
            For Each control In _layoutHostedControls.ToArray()
                If control Is Nothing Then Continue For
                ' Membership is read before disposal, so the result can tell a control that was
                ' still hosted from one the layer had already dropped.
                Dim wasHosted = Contains(control)
                DisposeLayoutHostedControlInternal(control)
                If wasHosted Then changed = True
            Next
            ' Clearing after the loop removes every entry from the owned set in one step, hosted
            ' or not.
            _layoutHostedControls.Clear()
        Finally
            _layer.EndUpdateInternal()
        End Try
        Return changed
    End Function

    ''' <summary>
    ''' Only a control the layout owns and the next layout does not want is removed.
    ''' </summary>
    Friend Shared Function ShouldRemoveStaleLayoutHostedControl(isLayoutHosted As Boolean,
                                                                isDesiredByNextLayout As Boolean) As Boolean
        ' Example: owned and not desired gives True. Owned and desired gives False, and not owned
        ' gives False.
        Return isLayoutHosted AndAlso Not isDesiredByNextLayout
    End Function

    ''' <summary>
    ''' A control still in the layer is removed and disposed through the layer. Otherwise it is
    ''' disposed directly, and a throwing Dispose is swallowed so the caller's cleanup loop carries
    ''' on with the remaining controls.
    ''' </summary>
    Private Sub DisposeLayoutHostedControlInternal(control As Controls.DRAVOLIOControlBase)
        If control Is Nothing Then Return

        ' Contains reads a new snapshot of the layer. A control that other code has already
        ' removed from the layer therefore takes the direct-dispose path below.
        If Contains(control) Then
            ' This branch has no Try block, so an exception from RemoveAndDispose reaches the
            ' calling loop. In reconcile and release, the Finally still closes the update bracket.
            _layer.RemoveAndDispose(control)
            Return
        End If

        Try
            control.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, NameOf(DRAVOLIOApplicationWindowControls) & ".LayoutHostedControlDispose", NameOf(DisposeLayoutHostedControlInternal), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowControls.LayoutOwnership.vb", 221)
        End Try
    End Sub

    ''' <summary>
    ''' When a consumer directly adds a control the layout owned, ownership passes to the consumer,
    ''' so the layout will not dispose it later. Returns True only if the control was layout-owned.
    ''' </summary>
    Friend Function AdoptConsumerOwnedControlInternal(control As Controls.DRAVOLIOControlBase) As Boolean
        If control Is Nothing Then Return False
        ' If the control is not owned, the policy returns False and the method returns False
        ' without touching the set.
        If Not ShouldReleaseLayoutOwnershipForDirectAdd(_layoutHostedControls.Contains(control)) Then Return False
        ' Remove returns True here because the line above has just found the control in the set.
        Return _layoutHostedControls.Remove(control)
    End Function

    ''' <summary>
    ''' Only a layout-owned control has ownership to give up on a direct add.
    ''' </summary>
    Friend Shared Function ShouldReleaseLayoutOwnershipForDirectAdd(isLayoutHosted As Boolean) As Boolean
        Return isLayoutHosted
    End Function

    Private Function ApplySizeLayoutPlanCore(plan As DRAVOLIOLayoutPlan,
                               Optional clipBounds As IDictionary(Of Controls.DRAVOLIOControlBase, SkiaSharp.SKRect) = Nothing) As Boolean
        ' A null plan changes nothing and leaves the layer outside update mode.
        If plan Is Nothing Then Return False

        ' applied becomes True at the first control whose placement changes, and it stays True for
        ' the rest of the loop.
        Dim applied As Boolean = False
        _layer.BeginUpdateInternal()
        Try
            ' Each slot entry pairs a control with the slot it should take.
            For Each pair In plan.Slots
                ' An entry with no control or no slot is skipped and changes nothing.
                If pair.Key Is Nothing OrElse pair.Value Is Nothing Then Continue For

                ' When a clip map is given but has no entry for a control, that control's clip is
                ' set to none. Without a map, every placed control ends with no clip.
                Dim clip As SkiaSharp.SKRect? = Nothing
                If clipBounds IsNot Nothing Then
                    ' SKRect.Empty only seeds the out argument. clip stays Nothing unless
                    ' TryGetValue finds an entry for the control.
                    Dim desiredClip As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
                    If clipBounds.TryGetValue(pair.Key, desiredClip) Then clip = desiredClip
                End If

                ' A control is touched only when its slot or clip actually differs within
                ' tolerance. The result is True if at least one control was changed.
                If Not IsSamePlacement(pair.Key.LastLayoutSlotInternal,
                                       pair.Value,
                                       pair.Key.ClipBoundsLogicalInternal,
                                       clip) Then
                    applied = True
                    ' The slot and the resolved clip are set together. A control whose slot is
                    ' unchanged but whose clip differs is still updated.
                    pair.Key.SetLayoutPlacementInternal(pair.Value, clip)
                End If
            Next
        Finally
            _layer.EndUpdateInternal()
        End Try

        Return applied
    End Function

    ''' <summary>
    ''' If no bag is given, only a missing plan blocks the apply. If a bag is given, any error
    ''' already in it blocks the apply as well.
    ''' </summary>
    Friend Function TryApplySizeLayoutPlanInternal(plan As DRAVOLIOLayoutPlan,
                                                   diagnostics As DRAVOLIOSizeLayoutDiagnosticBag,
                                                   Optional clipBounds As IDictionary(Of Controls.DRAVOLIOControlBase, SkiaSharp.SKRect) = Nothing) As Boolean
        ' Errors already in the bag block the apply, so a plan built alongside failed diagnostics
        ' never changes geometry.
        If diagnostics IsNot Nothing AndAlso diagnostics.HasErrors Then Return False

        ' A missing plan is recorded as an error, when a bag is given, and blocks the apply.
        If ShouldBlockMissingApplicationLayoutPlan(plan, diagnostics) Then
            ' Example: a Nothing plan with an empty bag records the ApplicationPlanMissing error
            ' and returns False. With no bag it returns False and records nothing.
            Return False
        End If

        If diagnostics IsNot Nothing AndAlso diagnostics.HasErrors Then Return False
        ' The clip map is passed on unchanged. This is the only step in this method that changes
        ' geometry, and it runs after both error checks.
        Return ApplySizeLayoutPlanCore(plan, clipBounds)
    End Function

    ''' <summary>
    ''' Returns True whenever the plan is missing, even without a bag. The error is added only if
    ''' the bag has no errors yet, so an earlier, more specific error stays the first one reported.
    ''' </summary>
    Friend Shared Function ShouldBlockMissingApplicationLayoutPlan(plan As DRAVOLIOLayoutPlan,
                                                                   diagnostics As DRAVOLIOSizeLayoutDiagnosticBag) As Boolean
        ' A plan that is present never blocks and never touches the bag.
        If plan IsNot Nothing Then Return False

        If diagnostics IsNot Nothing AndAlso Not diagnostics.HasErrors Then
            diagnostics.AddError(
                "DRAVOLIOLayout.ApplicationPlanMissing",
                "DRAVOLIOLayout did not produce an Application layout plan.",
                "Application layout recipes must fail without hosting controls or mutating geometry when no plan is available.")
        End If

        Return True
    End Function

    Friend Shared Function ShouldBlockMissingApplicationRegionLayoutPlan(plan As DRAVOLIOLayoutPlan,
                                                                         diagnostics As DRAVOLIOSizeLayoutDiagnosticBag,
                                                                         code As String,
                                                                         detail As String) As Boolean
        ' This works like the application-plan check, except that the caller supplies the error
        ' code and detail.
        If plan IsNot Nothing Then Return False

        If diagnostics IsNot Nothing AndAlso Not diagnostics.HasErrors Then
            ' A null or whitespace code falls back to the default region code. The detail falls
            ' back only when it is Nothing, so an empty detail string is recorded as given.
            diagnostics.AddError(
                If(String.IsNullOrWhiteSpace(code), "DRAVOLIOLayout.ApplicationRegionPlanMissing", code),
                "DRAVOLIOLayout did not produce an Application region layout plan.",
                If(detail, "Application region layout recipes must fail without hosting controls or replacing retained sessions when a region emits no plan."))
        End If

        Return True
    End Function

    ''' <summary>
    ''' Plan application and direct placement both call this method, so both use the same tolerance
    ''' rules.
    ''' </summary>
    Private Shared Function IsSamePlacement(currentSlot As DRAVOLIOLayoutSlot,
                                            newSlot As DRAVOLIOLayoutSlot,
                                            currentClip As SkiaSharp.SKRect?,
                                            newClip As SkiaSharp.SKRect?) As Boolean
        ' The slots are compared first. The clips are compared only when the slots match.
        If Not IsSameSlot(currentSlot, newSlot) Then Return False
        Return IsSameNullableRect(currentClip, newClip)
    End Function

    ''' <summary>
    ''' Two absent slots are equal, and one absent slot never matches. Bounds and baseline use a
    ''' 0.01 tolerance; for example, a left edge of 10.000 against 10.008 matches, but against 10.02
    ''' it does not. Z-order hint and navigation order must match exactly.
    ''' </summary>
    Private Shared Function IsSameSlot(left As DRAVOLIOLayoutSlot, right As DRAVOLIOLayoutSlot) As Boolean
        If left Is Nothing AndAlso right Is Nothing Then Return True
        If left Is Nothing OrElse right Is Nothing Then Return False
        ' Example: baselines of 12.000 and 12.005 match. A ZOrderHint of 1 against 2 fails even
        ' when every rectangle matches.
        Return IsSameRect(left.OuterBounds, right.OuterBounds) AndAlso
               IsSameRect(left.VisualBounds, right.VisualBounds) AndAlso
               IsSameRect(left.ContentBounds, right.ContentBounds) AndAlso
               IsSameRect(left.HitBounds, right.HitBounds) AndAlso
               IsSameRect(left.FocusBounds, right.FocusBounds) AndAlso
               IsSameRect(left.FloatAnchorBounds, right.FloatAnchorBounds) AndAlso
               Math.Abs(left.Baseline - right.Baseline) <= 0.01F AndAlso
               left.ZOrderHint = right.ZOrderHint AndAlso
               left.NavigationOrder = right.NavigationOrder
    End Function

    ''' <summary>
    ''' Two absent clips are equal, and a present clip never equals an absent one.
    ''' </summary>
    Private Shared Function IsSameNullableRect(left As SkiaSharp.SKRect?, right As SkiaSharp.SKRect?) As Boolean
        ' Example: Nothing against a zero-size rectangle is a mismatch, so removing a clip counts
        ' as a change.
        If left.HasValue <> right.HasValue Then Return False
        If Not left.HasValue Then Return True
        Return IsSameRect(left.Value, right.Value)
    End Function

    Private Shared Function IsSameRect(left As SkiaSharp.SKRect, right As SkiaSharp.SKRect) As Boolean
        ' Each edge is checked on its own with <=. A rectangle shifted 0.005 to the right on both
        ' Left and Right still matches.
        Return Math.Abs(left.Left - right.Left) <= 0.01F AndAlso
               Math.Abs(left.Top - right.Top) <= 0.01F AndAlso
               Math.Abs(left.Right - right.Right) <= 0.01F AndAlso
               Math.Abs(left.Bottom - right.Bottom) <= 0.01F
    End Function

    ''' <summary>
    ''' The context is rebuilt on every call from the current theme context, runtime size profile
    ''' and host DPI, so direct placement follows live DPI and profile changes.
    ''' </summary>
    Private Function CreateDirectPlacementSlot(control As Controls.DRAVOLIOControlBase, bounds As SkiaSharp.SKRect) As DRAVOLIOLayoutSlot
        Dim context = DRAVOLIOSizeLayoutIntegrationGateway.Create(
            _rootHost.ThemeHostCore.TryGetContext(),
            DRAVOLIORuntimeSizeProfileService.Current,
            _rootHost.GetDpi(),
            Nothing)
        ' The slot is built from the control's own SizeIntent and the bounds the caller has
        ' already put in order.
        Return DRAVOLIOLayoutSlotFactory.CreateForControl(control, bounds, context, control.SizeIntent, 0)
    End Function

    ''' <summary>
    ''' This method is Friend and marked Advanced. Unlike Add, it ends the retained layout even when
    ''' the control was never owned by the layout.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Sub Place(control As Controls.DRAVOLIOControlBase, bounds As SkiaSharp.SKRect)
        ' A null control returns before the retained layout is released.
        If control Is Nothing Then Return
        ' Direct placement leaves layout mode. Retained sessions and layout-owned controls are
        ' released before the slot is built.
        ReleaseRetainedLayoutForDirectMutationInternal()
        ' Inverted bounds are swapped into order. For example, (100, 50, 20, 10) becomes (20, 10,
        ' 100, 50).
        If bounds.Left > bounds.Right OrElse bounds.Top > bounds.Bottom Then
            bounds = New SkiaSharp.SKRect(
                Math.Min(bounds.Left, bounds.Right),
                Math.Min(bounds.Top, bounds.Bottom),
                Math.Max(bounds.Left, bounds.Right),
                Math.Max(bounds.Top, bounds.Bottom))
        End If
        Dim slot = CreateDirectPlacementSlot(control, bounds)
        ' The control's current clip is kept. When the slot is unchanged within tolerance, nothing
        ' is set and no redraw is requested.
        If IsSamePlacement(control.LastLayoutSlotInternal, slot, control.ClipBoundsLogicalInternal, control.ClipBoundsLogicalInternal) Then Return
        control.SetLayoutPlacementInternal(slot, control.ClipBoundsLogicalInternal)
        ' A redraw is requested on the layer only when the placement was actually set. Place does
        ' not check that the control is in the layer.
        _layer.RequestVisualUpdateInternal()
    End Sub

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Sub Place(control As Controls.DRAVOLIOControlBase, x As Single, y As Single, width As Single, height As Single)
        ' Negative sizes are clamped to zero, so the rectangle collapses instead of inverting. For
        ' example, x = 10 with width -5 gives left = right = 10.
        Place(control, New SkiaSharp.SKRect(x, y, x + Math.Max(0F, width), y + Math.Max(0F, height)))
    End Sub

    Public Sub Add(control As Controls.DRAVOLIOControlBase)
        ' A null control throws here, while Remove, BringToFront, Place and Focus ignore null.
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
        ' Read before the add so it reflects whether the control was in the layer before this
        ' call. Admission relies on that earlier state.
        Dim wasAlreadyHosted = Contains(control)
        ' While a layout build is admitting controls, a newly added control becomes layout-owned.
        ' Outside a build, a direct Add drops any layout ownership first, so later reconciles or
        ' releases will not dispose the control. Unlike Remove, Clear and Place, Add leaves
        ' retained layout sessions in place.
        If IsRetainedLayoutBuildAdmissionActiveInternal() Then
            ' The control joins the layer first. Admission then decides ownership from the
            ' membership state read before the add.
            _layer.Add(control)
            ' The admission result is ignored. A control that was already hosted but not owned
            ' simply stays consumer-owned.
            AdmitRetainedLayoutBuildControlInternal(control, wasAlreadyHosted)
            Return
        End If
        ' This runs before the layer Add, and its Boolean result is ignored. For a control the
        ' layout never owned it changes nothing.
        AdoptConsumerOwnedControlInternal(control)
        _layer.Add(control)
    End Sub

    ''' <summary>
    ''' Configure runs before the control joins the layer. The Add* helpers pass Nothing because
    ''' their Create* step has already applied configure.
    ''' </summary>
    Public Function AddControl(Of TControl As Controls.DRAVOLIOControlBase)(control As TControl,
                                                                       Optional configure As Action(Of TControl) = Nothing) As TControl
        ' The null check comes first, so configure never receives Nothing.
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
        If configure IsNot Nothing Then configure(control)
        ' Adding through Add applies the admission or adoption rules, depending on whether a build
        ' scope is open.
        Add(control)
        ' The same instance is returned, typed as TControl, so calls can be chained.
        Return control
    End Function

    ''' <summary>
    ''' Factory arguments are applied first and configure runs last, so configure can override them.
    ''' </summary>
    Private Shared Function ConfigureControl(Of TControl As Controls.DRAVOLIOControlBase)(control As TControl,
                                                               configure As Action(Of TControl)) As TControl
        ' A factory that returned Nothing throws here, before configure runs.
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
        If configure IsNot Nothing Then configure(control)
        Return control
    End Function

    Friend Function CreateButton(Optional text As String = Nothing,
                                 Optional configure As Action(Of Controls.DRAVOLIOButton) = Nothing) As Controls.DRAVOLIOButton
        Return ConfigureControl(Controls.DRAVOLIOButton.Create(text), configure)
    End Function

    ''' <summary>
    ''' Every Add helper has this shape. Create builds the control and runs configure, and
    ''' AddControl then adds it through Add with no second configure.
    ''' </summary>
    Public Function AddButton(Optional text As String = Nothing,
                              Optional configure As Action(Of Controls.DRAVOLIOButton) = Nothing) As Controls.DRAVOLIOButton
        Return AddControl(CreateButton(text, configure), Nothing)
    End Function

    Friend Function CreateSplitButton(Optional text As String = Nothing,
                                      Optional configure As Action(Of DRAVOLIOSplitButton) = Nothing) As DRAVOLIOSplitButton
        Return ConfigureControl(DRAVOLIOSplitButton.Create(text), configure)
    End Function

    Public Function AddSplitButton(Optional text As String = Nothing,
                                   Optional configure As Action(Of DRAVOLIOSplitButton) = Nothing) As DRAVOLIOSplitButton
        Return AddControl(CreateSplitButton(text, configure), Nothing)
    End Function

    Friend Function CreateCheckBox(Optional text As String = Nothing,
                                   Optional checked As Boolean = False,
                                   Optional configure As Action(Of DRAVOLIOCheckBox) = Nothing) As DRAVOLIOCheckBox
        Return ConfigureControl(DRAVOLIOCheckBox.Create(text, checked), configure)
    End Function

    Public Function AddCheckBox(Optional text As String = Nothing,
                                Optional checked As Boolean = False,
                                Optional configure As Action(Of DRAVOLIOCheckBox) = Nothing) As DRAVOLIOCheckBox
        Return AddControl(CreateCheckBox(text, checked, configure), Nothing)
    End Function

    Friend Function CreateRadioButton(Optional text As String = Nothing,
                                      Optional groupName As String = Nothing,
                                      Optional checked As Boolean = False,
                                      Optional configure As Action(Of DRAVOLIORadioButton) = Nothing) As DRAVOLIORadioButton
        ' The group is set only for a non-empty name, and checked is applied only when True, so
        ' the control's defaults otherwise hold.
        Dim radio = Components.DRAVOLIORadioButton.Create().WithText(text)
        ' The text goes through WithText even when it is Nothing. Only the group and the checked
        ' state are conditional.
        If Not String.IsNullOrEmpty(groupName) Then radio.WithGroup(groupName)
        ' A checked value of False never calls CheckedState, so it cannot clear a check that the
        ' control starts with.
        If checked Then radio.CheckedState(True)
        Return ConfigureControl(radio, configure)
    End Function

    Public Function AddRadioButton(Optional text As String = Nothing,
                                   Optional groupName As String = Nothing,
                                   Optional checked As Boolean = False,
                                   Optional configure As Action(Of DRAVOLIORadioButton) = Nothing) As DRAVOLIORadioButton
        Return AddControl(CreateRadioButton(text, groupName, checked, configure), Nothing)
    End Function

    Friend Function CreateToggleSwitch(Optional text As String = Nothing,
                                       Optional checked As Boolean = False,
                                       Optional configure As Action(Of DRAVOLIOToggleSwitch) = Nothing) As DRAVOLIOToggleSwitch
        Return ConfigureControl(DRAVOLIOToggleSwitch.Create(text, checked), configure)
    End Function

    Public Function AddToggleSwitch(Optional text As String = Nothing,
                                    Optional checked As Boolean = False,
                                    Optional configure As Action(Of DRAVOLIOToggleSwitch) = Nothing) As DRAVOLIOToggleSwitch
        Return AddControl(CreateToggleSwitch(text, checked, configure), Nothing)
    End Function

    Friend Function CreateRating(Optional value As Double = 0R,
                                 Optional maximum As Integer = 5,
                                 Optional configure As Action(Of DRAVOLIORating) = Nothing) As DRAVOLIORating
        ' With the defaults, the factory receives a value of 0 and a maximum of 5.
        Return ConfigureControl(DRAVOLIORating.Create(value, maximum), configure)
    End Function

    Public Function AddRating(Optional value As Double = 0R,
                              Optional maximum As Integer = 5,
                              Optional configure As Action(Of DRAVOLIORating) = Nothing) As DRAVOLIORating
        Return AddControl(CreateRating(value, maximum, configure), Nothing)
    End Function

    Friend Function CreateSegmentedControl(Optional segments As IEnumerable(Of DRAVOLIOSegmentEntry) = Nothing,
                                           Optional configure As Action(Of DRAVOLIOSegmentedControl) = Nothing) As DRAVOLIOSegmentedControl
        Dim segmented = DRAVOLIOSegmentedControl.Create()
        ' Nothing skips WithSegments entirely rather than passing an empty sequence.
        If segments IsNot Nothing Then segmented.WithSegments(segments)
        Return ConfigureControl(segmented, configure)
    End Function

    Public Function AddSegmentedControl(Optional segments As IEnumerable(Of DRAVOLIOSegmentEntry) = Nothing,
                                        Optional configure As Action(Of DRAVOLIOSegmentedControl) = Nothing) As DRAVOLIOSegmentedControl
        Return AddControl(CreateSegmentedControl(segments, configure), Nothing)
    End Function

    Friend Function CreateSelectorItemList(Optional items As IEnumerable(Of DRAVOLIOSelectorItemEntry) = Nothing,
                                           Optional configure As Action(Of DRAVOLIOSelectorItemControl) = Nothing) As DRAVOLIOSelectorItemControl
        Dim selector = DRAVOLIOSelectorItemControl.Create()
        ' Items are set only when a sequence is given. configure runs afterwards and can still
        ' change them.
        If items IsNot Nothing Then selector.WithItems(items)
        Return ConfigureControl(selector, configure)
    End Function

    Public Function AddSelectorItemList(Optional items As IEnumerable(Of DRAVOLIOSelectorItemEntry) = Nothing,
                                        Optional configure As Action(Of DRAVOLIOSelectorItemControl) = Nothing) As DRAVOLIOSelectorItemControl
        Return AddControl(CreateSelectorItemList(items, configure), Nothing)
    End Function

    Friend Function CreateComboBox(Optional items As IEnumerable(Of String) = Nothing,
                                   Optional selectedIndex As Integer = -1,
                                   Optional configure As Action(Of DRAVOLIOComboBox) = Nothing) As DRAVOLIOComboBox
        Dim combo = DRAVOLIOComboBox.Create()
        ' Items are set before the selection, so the index refers to the list just set. With items
        ' a, b and c and index 2, SelectIndex(2) runs after all three are in place.
        If items IsNot Nothing Then combo.SetItems(items)
        ' Any negative index, including the default -1, leaves the selection untouched.
        If selectedIndex >= 0 Then combo.SelectIndex(selectedIndex)
        Return ConfigureControl(combo, configure)
    End Function

    Public Function AddComboBox(Optional items As IEnumerable(Of String) = Nothing,
                                Optional selectedIndex As Integer = -1,
                                Optional configure As Action(Of DRAVOLIOComboBox) = Nothing) As DRAVOLIOComboBox
        Return AddControl(CreateComboBox(items, selectedIndex, configure), Nothing)
    End Function

    Friend Function CreateDatePicker(Optional selectedDate As Date? = Nothing,
                                     Optional configure As Action(Of DRAVOLIODatePicker) = Nothing) As DRAVOLIODatePicker
        Dim datePicker = DRAVOLIODatePicker.Create()
        ' Set only when a date is given, so the picker's own default stays otherwise.
        If selectedDate.HasValue Then datePicker.SelectedDate = selectedDate
        Return ConfigureControl(datePicker, configure)
    End Function

    Public Function AddDatePicker(Optional selectedDate As Date? = Nothing,
                                  Optional configure As Action(Of DRAVOLIODatePicker) = Nothing) As DRAVOLIODatePicker
        Return AddControl(CreateDatePicker(selectedDate, configure), Nothing)
    End Function

    Friend Function CreateDateRangePicker(Optional startDate As Date? = Nothing,
                                          Optional endDate As Date? = Nothing,
                                          Optional configure As Action(Of DRAVOLIODateRangePicker) = Nothing) As DRAVOLIODateRangePicker
        ' Both dates go to the factory as nullable values, including unset ones.
        Return ConfigureControl(DRAVOLIODateRangePicker.Create(startDate, endDate), configure)
    End Function

    Public Function AddDateRangePicker(Optional startDate As Date? = Nothing,
                                       Optional endDate As Date? = Nothing,
                                       Optional configure As Action(Of DRAVOLIODateRangePicker) = Nothing) As DRAVOLIODateRangePicker
        Return AddControl(CreateDateRangePicker(startDate, endDate, configure), Nothing)
    End Function

    Friend Function CreateTimePicker(Optional selectedTime As TimeSpan? = Nothing,
                                     Optional configure As Action(Of DRAVOLIOTimePicker) = Nothing) As DRAVOLIOTimePicker
        Dim timePicker = DRAVOLIOTimePicker.Create()
        ' Set only when a time is given, so the picker's own default stays otherwise.
        If selectedTime.HasValue Then timePicker.SelectedTime = selectedTime
        Return ConfigureControl(timePicker, configure)
    End Function

    Public Function AddTimePicker(Optional selectedTime As TimeSpan? = Nothing,
                                  Optional configure As Action(Of DRAVOLIOTimePicker) = Nothing) As DRAVOLIOTimePicker
        Return AddControl(CreateTimePicker(selectedTime, configure), Nothing)
    End Function

    Friend Function CreateTagInput(Optional tags As IEnumerable(Of String) = Nothing,
                                   Optional configure As Action(Of DRAVOLIOTagInput) = Nothing) As DRAVOLIOTagInput
        Return ConfigureControl(DRAVOLIOTagInput.Create(tags), configure)
    End Function

    Public Function AddTagInput(Optional tags As IEnumerable(Of String) = Nothing,
                                Optional configure As Action(Of DRAVOLIOTagInput) = Nothing) As DRAVOLIOTagInput
        Return AddControl(CreateTagInput(tags, configure), Nothing)
    End Function

    Friend Function CreateSlider(Optional minimum As Double = 0R,
                                 Optional maximum As Double = 100R,
                                 Optional value As Double = 0R,
                                 Optional configure As Action(Of DRAVOLIOSlider) = Nothing) As DRAVOLIOSlider
        ' With no arguments, the factory receives a minimum of 0, a maximum of 100 and a value of
        ' 0.
        Return ConfigureControl(DRAVOLIOSlider.Create(minimum, maximum, value), configure)
    End Function

    Public Function AddSlider(Optional minimum As Double = 0R,
                              Optional maximum As Double = 100R,
                              Optional value As Double = 0R,
                              Optional configure As Action(Of DRAVOLIOSlider) = Nothing) As DRAVOLIOSlider
        Return AddControl(CreateSlider(minimum, maximum, value, configure), Nothing)
    End Function

    Friend Function CreateTextBox(Optional text As String = Nothing,
                                  Optional configure As Action(Of DRAVOLIOTextBox) = Nothing) As DRAVOLIOTextBox
        Return ConfigureControl(DRAVOLIOTextBox.Create(text), configure)
    End Function

    Public Function AddTextBox(Optional text As String = Nothing,
                               Optional configure As Action(Of DRAVOLIOTextBox) = Nothing) As DRAVOLIOTextBox
        Return AddControl(CreateTextBox(text, configure), Nothing)
    End Function

    Friend Function CreateMultilineTextBox(Optional text As String = Nothing,
                                           Optional configure As Action(Of DRAVOLIOMultilineTextBox) = Nothing) As DRAVOLIOMultilineTextBox
        Return ConfigureControl(DRAVOLIOMultilineTextBox.Create(text), configure)
    End Function

    Public Function AddMultilineTextBox(Optional text As String = Nothing,
                                        Optional configure As Action(Of DRAVOLIOMultilineTextBox) = Nothing) As DRAVOLIOMultilineTextBox
        Return AddControl(CreateMultilineTextBox(text, configure), Nothing)
    End Function

    Friend Function CreateSearchTextBox(Optional text As String = Nothing,
                                        Optional configure As Action(Of DRAVOLIOSearchTextBox) = Nothing) As DRAVOLIOSearchTextBox
        Return ConfigureControl(DRAVOLIOSearchTextBox.Create(text), configure)
    End Function

    Public Function AddSearchTextBox(Optional text As String = Nothing,
                                     Optional configure As Action(Of DRAVOLIOSearchTextBox) = Nothing) As DRAVOLIOSearchTextBox
        Return AddControl(CreateSearchTextBox(text, configure), Nothing)
    End Function

    Friend Function CreatePasswordTextBox(Optional text As String = Nothing,
                                          Optional configure As Action(Of DRAVOLIOPasswordTextBox) = Nothing) As DRAVOLIOPasswordTextBox
        Return ConfigureControl(DRAVOLIOPasswordTextBox.Create(text), configure)
    End Function

    Public Function AddPasswordTextBox(Optional text As String = Nothing,
                                       Optional configure As Action(Of DRAVOLIOPasswordTextBox) = Nothing) As DRAVOLIOPasswordTextBox
        Return AddControl(CreatePasswordTextBox(text, configure), Nothing)
    End Function

    Friend Function CreateNumericTextBox(Optional configure As Action(Of DRAVOLIONumericTextBox) = Nothing) As DRAVOLIONumericTextBox
        ' There is no parameter for an initial value. configure is the only hook for setting one
        ' before the control is added.
        Return ConfigureControl(DRAVOLIONumericTextBox.Create(), configure)
    End Function

    Public Function AddNumericTextBox(Optional configure As Action(Of DRAVOLIONumericTextBox) = Nothing) As DRAVOLIONumericTextBox
        Return AddControl(CreateNumericTextBox(configure), Nothing)
    End Function

    Friend Function CreatePathTextBox(Optional path As String = Nothing,
                                      Optional configure As Action(Of DRAVOLIOPathTextBox) = Nothing) As DRAVOLIOPathTextBox
        Return ConfigureControl(DRAVOLIOPathTextBox.Create(path), configure)
    End Function

    Public Function AddPathTextBox(Optional path As String = Nothing,
                                   Optional configure As Action(Of DRAVOLIOPathTextBox) = Nothing) As DRAVOLIOPathTextBox
        Return AddControl(CreatePathTextBox(path, configure), Nothing)
    End Function

    Friend Function CreateColorPicker(Optional configure As Action(Of DRAVOLIOColorPicker) = Nothing) As DRAVOLIOColorPicker
        Return ConfigureControl(DRAVOLIOColorPicker.Create(), configure)
    End Function

    Public Function AddColorPicker(Optional configure As Action(Of DRAVOLIOColorPicker) = Nothing) As DRAVOLIOColorPicker
        Return AddControl(CreateColorPicker(configure), Nothing)
    End Function

    Friend Function CreatePropertyGrid(Optional source As Object = Nothing,
                                       Optional configure As Action(Of DRAVOLIOPropertyGrid) = Nothing) As DRAVOLIOPropertyGrid
        Return ConfigureControl(DRAVOLIOPropertyGrid.Create(source), configure)
    End Function

    Public Function AddPropertyGrid(Optional source As Object = Nothing,
                                    Optional configure As Action(Of DRAVOLIOPropertyGrid) = Nothing) As DRAVOLIOPropertyGrid
        Return AddControl(CreatePropertyGrid(source, configure), Nothing)
    End Function

    Friend Function CreateValidationMessage(Optional text As String = Nothing,
                                            Optional state As DRAVOLIOTextValidationState = DRAVOLIOTextValidationState.Information,
                                            Optional configure As Action(Of DRAVOLIOValidationMessage) = Nothing) As DRAVOLIOValidationMessage
        Dim validationMessage = DRAVOLIOValidationMessage.Create(text)
        ' The state is set before configure, so configure can still change it.
        validationMessage.State = state
        Return ConfigureControl(validationMessage, configure)
    End Function

    Public Function AddValidationMessage(Optional text As String = Nothing,
                                         Optional state As DRAVOLIOTextValidationState = DRAVOLIOTextValidationState.Information,
                                         Optional configure As Action(Of DRAVOLIOValidationMessage) = Nothing) As DRAVOLIOValidationMessage
        Return AddControl(CreateValidationMessage(text, state, configure), Nothing)
    End Function

    Friend Function CreateFormValidationSummary(Optional title As String = Nothing,
                                                Optional configure As Action(Of DRAVOLIOFormValidationSummary) = Nothing) As DRAVOLIOFormValidationSummary
        Return ConfigureControl(DRAVOLIOFormValidationSummary.Create(title), configure)
    End Function

    Public Function AddFormValidationSummary(Optional title As String = Nothing,
                                             Optional configure As Action(Of DRAVOLIOFormValidationSummary) = Nothing) As DRAVOLIOFormValidationSummary
        Return AddControl(CreateFormValidationSummary(title, configure), Nothing)
    End Function

    Friend Function CreateCallout(Optional title As String = Nothing,
                                  Optional text As String = Nothing,
                                  Optional configure As Action(Of DRAVOLIOCallout) = Nothing) As DRAVOLIOCallout
        Return ConfigureControl(DRAVOLIOCallout.Create(title, text), configure)
    End Function

    Public Function AddCallout(Optional title As String = Nothing,
                               Optional text As String = Nothing,
                               Optional configure As Action(Of DRAVOLIOCallout) = Nothing) As DRAVOLIOCallout
        Return AddControl(CreateCallout(title, text, configure), Nothing)
    End Function

    ''' <summary>
    ''' The popover is bound to the root host and returned without being added to the layer, so it
    ''' is neither counted nor layout-owned.
    ''' </summary>
    Public Function CreatePopover(Optional title As String = Nothing,
                                  Optional text As String = Nothing,
                                  Optional configure As Action(Of DRAVOLIOPopover) = Nothing) As DRAVOLIOPopover
        ' The popover is built with the root host through its constructor, not through a Create
        ' factory. ConfigureControl is not used, and a Nothing configure is simply skipped.
        Dim popover As New DRAVOLIOPopover(_rootHost)
        ' The title and the body pass through DRAVOLIOCalloutVisualPolicy before configure runs.
        ' configure therefore sees the policy's values and can replace them.
        popover.Title = DRAVOLIOCalloutVisualPolicy.NormalizeTitle(title)
        popover.Text = DRAVOLIOCalloutVisualPolicy.NormalizeBody(text)
        If configure IsNot Nothing Then configure(popover)
        Return popover
    End Function

    ''' <summary>
    ''' The drawer is bound to the root host and returned without being added to the layer. The side
    ''' is set before configure.
    ''' </summary>
    Public Function CreateDrawer(Optional title As String = Nothing,
                                 Optional side As DRAVOLIODrawerSide = DRAVOLIODrawerSide.Right,
                                 Optional configure As Action(Of DRAVOLIODrawer) = Nothing) As DRAVOLIODrawer
        ' The title goes to the constructor as given, with no callout normalization, unlike the
        ' popover's title.
        Dim drawer As New DRAVOLIODrawer(_rootHost, title)
        drawer.Side = side
        If configure IsNot Nothing Then configure(drawer)
        Return drawer
    End Function

    Friend Function CreateBadge(Optional text As String = Nothing,
                                Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Neutral,
                                Optional configure As Action(Of DRAVOLIOBadge) = Nothing) As DRAVOLIOBadge
        Return ConfigureControl(DRAVOLIOBadge.Create(text, tone), configure)
    End Function

    Public Function AddBadge(Optional text As String = Nothing,
                             Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Neutral,
                             Optional configure As Action(Of DRAVOLIOBadge) = Nothing) As DRAVOLIOBadge
        Return AddControl(CreateBadge(text, tone, configure), Nothing)
    End Function

    Friend Function CreateStatusBanner(Optional title As String = Nothing,
                                       Optional message As String = Nothing,
                                       Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info,
                                       Optional configure As Action(Of DRAVOLIOStatusBanner) = Nothing) As DRAVOLIOStatusBanner
        Return ConfigureControl(DRAVOLIOStatusBanner.Create(title, message, tone), configure)
    End Function

    Public Function AddStatusBanner(Optional title As String = Nothing,
                                    Optional message As String = Nothing,
                                    Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info,
                                    Optional configure As Action(Of DRAVOLIOStatusBanner) = Nothing) As DRAVOLIOStatusBanner
        Return AddControl(CreateStatusBanner(title, message, tone, configure), Nothing)
    End Function

    Friend Function CreateNotificationPanel(Optional title As String = Nothing,
                                            Optional configure As Action(Of DRAVOLIONotificationPanel) = Nothing) As DRAVOLIONotificationPanel
        Return ConfigureControl(DRAVOLIONotificationPanel.Create(title), configure)
    End Function

    Public Function AddNotificationPanel(Optional title As String = Nothing,
                                         Optional configure As Action(Of DRAVOLIONotificationPanel) = Nothing) As DRAVOLIONotificationPanel
        Return AddControl(CreateNotificationPanel(title, configure), Nothing)
    End Function

    Friend Function CreateEmptyState(Optional title As String = Nothing,
                                     Optional description As String = Nothing,
                                     Optional configure As Action(Of DRAVOLIOEmptyState) = Nothing) As DRAVOLIOEmptyState
        Return ConfigureControl(DRAVOLIOEmptyState.Create(title, description), configure)
    End Function

    Public Function AddEmptyState(Optional title As String = Nothing,
                                  Optional description As String = Nothing,
                                  Optional configure As Action(Of DRAVOLIOEmptyState) = Nothing) As DRAVOLIOEmptyState
        Return AddControl(CreateEmptyState(title, description, configure), Nothing)
    End Function

    Friend Function CreateLoadingSkeleton(Optional rowCount As Integer = 4,
                                          Optional configure As Action(Of DRAVOLIOLoadingSkeleton) = Nothing) As DRAVOLIOLoadingSkeleton
        ' With the default, the factory receives a rowCount of 4.
        Return ConfigureControl(DRAVOLIOLoadingSkeleton.Create(rowCount), configure)
    End Function

    Public Function AddLoadingSkeleton(Optional rowCount As Integer = 4,
                                       Optional configure As Action(Of DRAVOLIOLoadingSkeleton) = Nothing) As DRAVOLIOLoadingSkeleton
        Return AddControl(CreateLoadingSkeleton(rowCount, configure), Nothing)
    End Function

    Friend Function CreateAvatar(Optional displayName As String = Nothing,
                                 Optional initials As String = Nothing,
                                 Optional configure As Action(Of DRAVOLIOAvatar) = Nothing) As DRAVOLIOAvatar
        Return ConfigureControl(DRAVOLIOAvatar.Create(displayName, initials), configure)
    End Function

    Public Function AddAvatar(Optional displayName As String = Nothing,
                              Optional initials As String = Nothing,
                              Optional configure As Action(Of DRAVOLIOAvatar) = Nothing) As DRAVOLIOAvatar
        Return AddControl(CreateAvatar(displayName, initials, configure), Nothing)
    End Function

    Friend Function CreateAvatarGroup(Optional avatars As IEnumerable(Of DRAVOLIOAvatar) = Nothing,
                                      Optional configure As Action(Of DRAVOLIOAvatarGroup) = Nothing) As DRAVOLIOAvatarGroup
        ' The avatars are handed to the group's factory. This call does not add them to the layer
        ' as separate controls.
        Return ConfigureControl(DRAVOLIOAvatarGroup.Create(avatars), configure)
    End Function

    Public Function AddAvatarGroup(Optional avatars As IEnumerable(Of DRAVOLIOAvatar) = Nothing,
                                   Optional configure As Action(Of DRAVOLIOAvatarGroup) = Nothing) As DRAVOLIOAvatarGroup
        Return AddControl(CreateAvatarGroup(avatars, configure), Nothing)
    End Function

    Friend Function CreateMetricCard(Optional title As String = Nothing,
                                     Optional valueText As String = Nothing,
                                     Optional configure As Action(Of DRAVOLIOMetricCard) = Nothing) As DRAVOLIOMetricCard
        Return ConfigureControl(DRAVOLIOMetricCard.Create(title, valueText), configure)
    End Function

    Public Function AddMetricCard(Optional title As String = Nothing,
                                  Optional valueText As String = Nothing,
                                  Optional configure As Action(Of DRAVOLIOMetricCard) = Nothing) As DRAVOLIOMetricCard
        Return AddControl(CreateMetricCard(title, valueText, configure), Nothing)
    End Function

    Friend Function CreateTimeline(Optional title As String = Nothing,
                                   Optional description As String = Nothing,
                                   Optional configure As Action(Of DRAVOLIOTimeline) = Nothing) As DRAVOLIOTimeline
        Return ConfigureControl(DRAVOLIOTimeline.Create(title, description), configure)
    End Function

    Public Function AddTimeline(Optional title As String = Nothing,
                                Optional description As String = Nothing,
                                Optional configure As Action(Of DRAVOLIOTimeline) = Nothing) As DRAVOLIOTimeline
        Return AddControl(CreateTimeline(title, description, configure), Nothing)
    End Function

    Friend Function CreateOperationProgressBox(Optional titleText As String = Nothing,
                                               Optional statusText As String = Nothing,
                                               Optional configure As Action(Of DRAVOLIOOperationProgressBox) = Nothing) As DRAVOLIOOperationProgressBox
        Return ConfigureControl(DRAVOLIOOperationProgressBox.Create(titleText, statusText), configure)
    End Function

    Public Function AddOperationProgressBox(Optional titleText As String = Nothing,
                                            Optional statusText As String = Nothing,
                                            Optional configure As Action(Of DRAVOLIOOperationProgressBox) = Nothing) As DRAVOLIOOperationProgressBox
        Return AddControl(CreateOperationProgressBox(titleText, statusText, configure), Nothing)
    End Function

    Friend Function CreateProgressBar(Optional configure As Action(Of DRAVOLIOProgressBar) = Nothing) As DRAVOLIOProgressBar
        Return ConfigureControl(DRAVOLIOProgressBar.Create(), configure)
    End Function

    Public Function AddProgressBar(Optional configure As Action(Of DRAVOLIOProgressBar) = Nothing) As DRAVOLIOProgressBar
        Return AddControl(CreateProgressBar(configure), Nothing)
    End Function

    Friend Function CreateImageViewer(Optional title As String = Nothing,
                                      Optional subtitle As String = Nothing,
                                      Optional configure As Action(Of DRAVOLIOImageViewer) = Nothing) As DRAVOLIOImageViewer
        Return ConfigureControl(DRAVOLIOImageViewer.Create(title, subtitle), configure)
    End Function

    Public Function AddImageViewer(Optional title As String = Nothing,
                                   Optional subtitle As String = Nothing,
                                   Optional configure As Action(Of DRAVOLIOImageViewer) = Nothing) As DRAVOLIOImageViewer
        Return AddControl(CreateImageViewer(title, subtitle, configure), Nothing)
    End Function

    Friend Function CreateFileDropZone(Optional title As String = Nothing,
                                       Optional description As String = Nothing,
                                       Optional configure As Action(Of DRAVOLIOFileDropZone) = Nothing) As DRAVOLIOFileDropZone
        Return ConfigureControl(DRAVOLIOFileDropZone.Create(title, description), configure)
    End Function

    Public Function AddFileDropZone(Optional title As String = Nothing,
                                    Optional description As String = Nothing,
                                    Optional configure As Action(Of DRAVOLIOFileDropZone) = Nothing) As DRAVOLIOFileDropZone
        Return AddControl(CreateFileDropZone(title, description, configure), Nothing)
    End Function

    Friend Function CreateCalendarView(Optional selectedDate As Date? = Nothing,
                                       Optional displayMonth As Date? = Nothing,
                                       Optional configure As Action(Of DRAVOLIOCalendarView) = Nothing) As DRAVOLIOCalendarView
        ' Both dates go to the factory as nullable values, including unset ones.
        Return ConfigureControl(DRAVOLIOCalendarView.Create(selectedDate, displayMonth), configure)
    End Function

    Public Function AddCalendarView(Optional selectedDate As Date? = Nothing,
                                    Optional displayMonth As Date? = Nothing,
                                    Optional configure As Action(Of DRAVOLIOCalendarView) = Nothing) As DRAVOLIOCalendarView
        Return AddControl(CreateCalendarView(selectedDate, displayMonth, configure), Nothing)
    End Function

    Friend Function CreateFilePickerControl(Optional configure As Action(Of DRAVOLIOFilePickerControl) = Nothing) As DRAVOLIOFilePickerControl
        Return ConfigureControl(DRAVOLIOFilePickerControl.Create(), configure)
    End Function

    Public Function AddFilePickerControl(Optional configure As Action(Of DRAVOLIOFilePickerControl) = Nothing) As DRAVOLIOFilePickerControl
        Return AddControl(CreateFilePickerControl(configure), Nothing)
    End Function

    Friend Function CreateFileExplorerView(Optional configure As Action(Of DRAVOLIOFileExplorerView) = Nothing) As DRAVOLIOFileExplorerView
        Return ConfigureControl(DRAVOLIOFileExplorerView.Create(), configure)
    End Function

    Public Function AddFileExplorerView(Optional configure As Action(Of DRAVOLIOFileExplorerView) = Nothing) As DRAVOLIOFileExplorerView
        Return AddControl(CreateFileExplorerView(configure), Nothing)
    End Function

    Friend Function CreateFilterBuilder(Optional rules As IEnumerable(Of DRAVOLIOFilterRule) = Nothing,
                                        Optional configure As Action(Of DRAVOLIOFilterBuilder) = Nothing) As DRAVOLIOFilterBuilder
        Return ConfigureControl(DRAVOLIOFilterBuilder.Create(rules), configure)
    End Function

    Public Function AddFilterBuilder(Optional rules As IEnumerable(Of DRAVOLIOFilterRule) = Nothing,
                                     Optional configure As Action(Of DRAVOLIOFilterBuilder) = Nothing) As DRAVOLIOFilterBuilder
        Return AddControl(CreateFilterBuilder(rules, configure), Nothing)
    End Function

    Friend Function CreateAppliedFiltersBar(Optional title As String = Nothing,
                                            Optional savedViewName As String = Nothing,
                                            Optional configure As Action(Of DRAVOLIOAppliedFiltersBar) = Nothing) As DRAVOLIOAppliedFiltersBar
        Return ConfigureControl(DRAVOLIOAppliedFiltersBar.Create(title, savedViewName), configure)
    End Function

    Public Function AddAppliedFiltersBar(Optional title As String = Nothing,
                                         Optional savedViewName As String = Nothing,
                                         Optional configure As Action(Of DRAVOLIOAppliedFiltersBar) = Nothing) As DRAVOLIOAppliedFiltersBar
        Return AddControl(CreateAppliedFiltersBar(title, savedViewName, configure), Nothing)
    End Function

    Friend Function CreateKanbanBoard(Optional title As String = Nothing,
                                      Optional configure As Action(Of DRAVOLIOKanbanBoard) = Nothing) As DRAVOLIOKanbanBoard
        Return ConfigureControl(DRAVOLIOKanbanBoard.Create(title), configure)
    End Function

    Public Function AddKanbanBoard(Optional title As String = Nothing,
                                   Optional configure As Action(Of DRAVOLIOKanbanBoard) = Nothing) As DRAVOLIOKanbanBoard
        Return AddControl(CreateKanbanBoard(title, configure), Nothing)
    End Function

    Friend Function CreateAgendaView(Optional title As String = Nothing,
                                     Optional day As Date? = Nothing,
                                     Optional configure As Action(Of DRAVOLIOAgendaView) = Nothing) As DRAVOLIOAgendaView
        Return ConfigureControl(DRAVOLIOAgendaView.Create(title, day), configure)
    End Function

    Public Function AddAgendaView(Optional title As String = Nothing,
                                  Optional day As Date? = Nothing,
                                  Optional configure As Action(Of DRAVOLIOAgendaView) = Nothing) As DRAVOLIOAgendaView
        Return AddControl(CreateAgendaView(title, day, configure), Nothing)
    End Function

    Friend Function CreateTreeGrid(Optional title As String = Nothing,
                                   Optional configure As Action(Of DRAVOLIOTreeGrid) = Nothing) As DRAVOLIOTreeGrid
        Return ConfigureControl(DRAVOLIOTreeGrid.Create(title), configure)
    End Function

    Public Function AddTreeGrid(Optional title As String = Nothing,
                                Optional configure As Action(Of DRAVOLIOTreeGrid) = Nothing) As DRAVOLIOTreeGrid
        Return AddControl(CreateTreeGrid(title, configure), Nothing)
    End Function

    Friend Function CreatePivotTable(Optional title As String = Nothing,
                                     Optional configure As Action(Of DRAVOLIOPivotTable) = Nothing) As DRAVOLIOPivotTable
        Return ConfigureControl(DRAVOLIOPivotTable.Create(title), configure)
    End Function

    Public Function AddPivotTable(Optional title As String = Nothing,
                                  Optional configure As Action(Of DRAVOLIOPivotTable) = Nothing) As DRAVOLIOPivotTable
        Return AddControl(CreatePivotTable(title, configure), Nothing)
    End Function

    Friend Function CreateDashboardGrid(Optional title As String = Nothing,
                                        Optional configure As Action(Of DRAVOLIODashboardGrid) = Nothing) As DRAVOLIODashboardGrid
        Return ConfigureControl(DRAVOLIODashboardGrid.Create(title), configure)
    End Function

    Public Function AddDashboardGrid(Optional title As String = Nothing,
                                     Optional configure As Action(Of DRAVOLIODashboardGrid) = Nothing) As DRAVOLIODashboardGrid
        Return AddControl(CreateDashboardGrid(title, configure), Nothing)
    End Function

    Friend Function CreateMasterDetailView(Optional title As String = Nothing,
                                           Optional configure As Action(Of DRAVOLIOMasterDetailView) = Nothing) As DRAVOLIOMasterDetailView
        Return ConfigureControl(DRAVOLIOMasterDetailView.Create(title), configure)
    End Function

    Public Function AddMasterDetailView(Optional title As String = Nothing,
                                        Optional configure As Action(Of DRAVOLIOMasterDetailView) = Nothing) As DRAVOLIOMasterDetailView
        Return AddControl(CreateMasterDetailView(title, configure), Nothing)
    End Function

    Friend Function CreateChartLegend(Optional title As String = Nothing,
                                      Optional configure As Action(Of DRAVOLIOChartLegend) = Nothing) As DRAVOLIOChartLegend
        Return ConfigureControl(DRAVOLIOChartLegend.Create(title), configure)
    End Function

    Public Function AddChartLegend(Optional title As String = Nothing,
                                   Optional configure As Action(Of DRAVOLIOChartLegend) = Nothing) As DRAVOLIOChartLegend
        Return AddControl(CreateChartLegend(title, configure), Nothing)
    End Function

    Friend Function CreateDataGrid(Optional configure As Action(Of DRAVOLIODataGrid) = Nothing) As DRAVOLIODataGrid
        ' This control is built with New instead of a Create factory. configure still runs through
        ' ConfigureControl.
        Return ConfigureControl(New DRAVOLIODataGrid(), configure)
    End Function

    Public Function AddDataGrid(Optional configure As Action(Of DRAVOLIODataGrid) = Nothing) As DRAVOLIODataGrid
        Return AddControl(CreateDataGrid(configure), Nothing)
    End Function

    Friend Function CreateDataForm(Optional configure As Action(Of DRAVOLIOFormBuilder) = Nothing,
                                   Optional configureDataForm As Action(Of DRAVOLIODataForm) = Nothing) As DRAVOLIODataForm
        ' The two delegates have different roles. configure goes into DRAVOLIODataForm.Create as
        ' the form builder step, and configureDataForm runs afterwards on the finished control.
        Return ConfigureControl(DRAVOLIODataForm.Create(configure), configureDataForm)
    End Function

    Public Function AddDataForm(Optional configure As Action(Of DRAVOLIOFormBuilder) = Nothing,
                                Optional configureControl As Action(Of DRAVOLIODataForm) = Nothing) As DRAVOLIODataForm
        ' The public parameter configureControl maps to configureDataForm, and configure is passed
        ' to the form builder.
        Return AddControl(CreateDataForm(configure, configureControl), Nothing)
    End Function

    Friend Function CreateChart(Optional configure As Action(Of DRAVOLIOChart) = Nothing) As DRAVOLIOChart
        Return ConfigureControl(DRAVOLIOChart.Create(), configure)
    End Function

    Public Function AddChart(Optional configure As Action(Of DRAVOLIOChart) = Nothing) As DRAVOLIOChart
        Return AddControl(CreateChart(configure), Nothing)
    End Function

    Friend Function CreateListBox(Optional items As IEnumerable(Of String) = Nothing,
                                  Optional configure As Action(Of DRAVOLIOListBox) = Nothing) As DRAVOLIOListBox
        Dim listBox = Components.DRAVOLIOListBox.Create()
        ' Items are added through AddItems only when a sequence is given.
        If items IsNot Nothing Then listBox.AddItems(items)
        Return ConfigureControl(listBox, configure)
    End Function

    Public Function AddListBox(Optional items As IEnumerable(Of String) = Nothing,
                               Optional configure As Action(Of DRAVOLIOListBox) = Nothing) As DRAVOLIOListBox
        Return AddControl(CreateListBox(items, configure), Nothing)
    End Function

    Friend Function CreateListView(Optional textItems As IEnumerable(Of String) = Nothing,
                                   Optional configure As Action(Of DRAVOLIOListView) = Nothing) As DRAVOLIOListView
        Dim listView = Components.DRAVOLIOListView.Create()
        If textItems IsNot Nothing Then listView.AddTextRange(textItems)
        Return ConfigureControl(listView, configure)
    End Function

    Public Function AddListView(Optional textItems As IEnumerable(Of String) = Nothing,
                                Optional configure As Action(Of DRAVOLIOListView) = Nothing) As DRAVOLIOListView
        Return AddControl(CreateListView(textItems, configure), Nothing)
    End Function

    Friend Function CreateTreeView(Optional configure As Action(Of DRAVOLIOTreeView) = Nothing) As DRAVOLIOTreeView
        Return ConfigureControl(DRAVOLIOTreeView.Create(), configure)
    End Function

    Public Function AddTreeView(Optional configure As Action(Of DRAVOLIOTreeView) = Nothing) As DRAVOLIOTreeView
        Return AddControl(CreateTreeView(configure), Nothing)
    End Function

    Friend Function CreateTransferList(Optional availableItems As IEnumerable(Of String) = Nothing,
                                       Optional selectedItems As IEnumerable(Of String) = Nothing,
                                       Optional configure As Action(Of DRAVOLIOTransferList) = Nothing) As DRAVOLIOTransferList
        ' Both item sequences go to the factory as given, including Nothing.
        Return ConfigureControl(DRAVOLIOTransferList.Create(availableItems, selectedItems), configure)
    End Function

    Public Function AddTransferList(Optional availableItems As IEnumerable(Of String) = Nothing,
                                    Optional selectedItems As IEnumerable(Of String) = Nothing,
                                    Optional configure As Action(Of DRAVOLIOTransferList) = Nothing) As DRAVOLIOTransferList
        Return AddControl(CreateTransferList(availableItems, selectedItems, configure), Nothing)
    End Function

    Friend Function CreateContentCarousel(Optional title As String = Nothing,
                                          Optional configure As Action(Of DRAVOLIOContentCarousel) = Nothing) As DRAVOLIOContentCarousel
        Return ConfigureControl(DRAVOLIOContentCarousel.Create(title), configure)
    End Function

    Public Function AddContentCarousel(Optional title As String = Nothing,
                                       Optional configure As Action(Of DRAVOLIOContentCarousel) = Nothing) As DRAVOLIOContentCarousel
        Return AddControl(CreateContentCarousel(title, configure), Nothing)
    End Function

    Friend Function CreateNavigationRail(Optional title As String = Nothing,
                                         Optional configure As Action(Of DRAVOLIONavigationRail) = Nothing) As DRAVOLIONavigationRail
        Return ConfigureControl(DRAVOLIONavigationRail.Create(title), configure)
    End Function

    Public Function AddNavigationRail(Optional title As String = Nothing,
                                      Optional configure As Action(Of DRAVOLIONavigationRail) = Nothing) As DRAVOLIONavigationRail
        Return AddControl(CreateNavigationRail(title, configure), Nothing)
    End Function

    Friend Function CreateCommandPalette(Optional title As String = Nothing,
                                         Optional configure As Action(Of DRAVOLIOCommandPalette) = Nothing) As DRAVOLIOCommandPalette
        Return ConfigureControl(DRAVOLIOCommandPalette.Create(title), configure)
    End Function

    Public Function AddCommandPalette(Optional title As String = Nothing,
                                      Optional configure As Action(Of DRAVOLIOCommandPalette) = Nothing) As DRAVOLIOCommandPalette
        Return AddControl(CreateCommandPalette(title, configure), Nothing)
    End Function

    Friend Function CreateMenuBar(Optional configure As Action(Of DRAVOLIOMenuBar) = Nothing) As DRAVOLIOMenuBar
        Dim menuBar = DRAVOLIOMenuBar.Create()
        ' Drop-downs open through this window's root host popup service. The host is then asked to
        ' invalidate so the popup is drawn.
        menuBar.BindDropDownPresenterInternal(
            Sub(anchorRectPx, buildMenu, commandHandler)
                ' A popup service is requested from the root host each time a drop-down opens.
                ' This facade does not store it.
                _rootHost.CreateDropDownMenuPopupServiceCore(Nothing).Show(anchorRectPx, buildMenu, commandHandler, Nothing)
                _rootHost.RequestInvalidate()
            End Sub)
        Return ConfigureControl(menuBar, configure)
    End Function

    Public Function AddMenuBar(Optional configure As Action(Of DRAVOLIOMenuBar) = Nothing) As DRAVOLIOMenuBar
        Return AddControl(CreateMenuBar(configure), Nothing)
    End Function

    Friend Function CreateBreadcrumb(Optional items As IEnumerable(Of String) = Nothing,
                                     Optional configure As Action(Of DRAVOLIOBreadcrumb) = Nothing) As DRAVOLIOBreadcrumb
        ' The items go straight to the factory, including Nothing. The list box helper, by
        ' contrast, skips a Nothing sequence itself.
        Return ConfigureControl(DRAVOLIOBreadcrumb.Create(items), configure)
    End Function

    Public Function AddBreadcrumb(Optional items As IEnumerable(Of String) = Nothing,
                                  Optional configure As Action(Of DRAVOLIOBreadcrumb) = Nothing) As DRAVOLIOBreadcrumb
        Return AddControl(CreateBreadcrumb(items, configure), Nothing)
    End Function

    Friend Function CreatePagination(Optional currentPage As Integer = 1,
                                     Optional totalPages As Integer = 1,
                                     Optional configure As Action(Of DRAVOLIOPagination) = Nothing) As DRAVOLIOPagination
        ' With the defaults, the factory receives currentPage 1 and totalPages 1.
        Return ConfigureControl(DRAVOLIOPagination.Create(currentPage, totalPages), configure)
    End Function

    Public Function AddPagination(Optional currentPage As Integer = 1,
                                  Optional totalPages As Integer = 1,
                                  Optional configure As Action(Of DRAVOLIOPagination) = Nothing) As DRAVOLIOPagination
        Return AddControl(CreatePagination(currentPage, totalPages, configure), Nothing)
    End Function

    Friend Function CreateTabControl(Optional configure As Action(Of DRAVOLIOTabControl) = Nothing) As DRAVOLIOTabControl
        Return ConfigureControl(DRAVOLIOTabControl.Create(), configure)
    End Function

    Public Function AddTabControl(Optional configure As Action(Of DRAVOLIOTabControl) = Nothing) As DRAVOLIOTabControl
        Return AddControl(CreateTabControl(configure), Nothing)
    End Function

    Friend Function CreateToolbar(Optional configure As Action(Of DRAVOLIOToolbar) = Nothing) As DRAVOLIOToolbar
        Return ConfigureControl(DRAVOLIOToolbar.Create(), configure)
    End Function

    Public Function AddToolbar(Optional configure As Action(Of DRAVOLIOToolbar) = Nothing) As DRAVOLIOToolbar
        Return AddControl(CreateToolbar(configure), Nothing)
    End Function

    Friend Function CreateCommandBar(Optional configure As Action(Of DRAVOLIOToolbar) = Nothing) As DRAVOLIOToolbar
        ' A command bar is a toolbar with command-bar defaults applied before configure.
        Dim commandBar = DRAVOLIOToolbar.Create()
        commandBar.ApplyCommandBarDefaultsInternal()
        Return ConfigureControl(commandBar, configure)
    End Function

    Public Function AddCommandBar(Optional configure As Action(Of DRAVOLIOToolbar) = Nothing) As DRAVOLIOToolbar
        Return AddControl(CreateCommandBar(configure), Nothing)
    End Function

    Friend Function CreatePathDisplayBox(Optional text As String = Nothing,
                                         Optional configure As Action(Of DRAVOLIOPathDisplayBox) = Nothing) As DRAVOLIOPathDisplayBox
        Return ConfigureControl(DRAVOLIOPathDisplayBox.Create(text), configure)
    End Function

    ''' <summary>
    ''' Unlike most Add helpers, this one is Friend, so it can be called only from inside the
    ''' assembly.
    ''' </summary>
    Friend Function AddPathDisplayBox(Optional text As String = Nothing,
                                      Optional configure As Action(Of DRAVOLIOPathDisplayBox) = Nothing) As DRAVOLIOPathDisplayBox
        Return AddControl(CreatePathDisplayBox(text, configure), Nothing)
    End Function

    Friend Function CreateSplitView(Optional title As String = Nothing,
                                    Optional configure As Action(Of DRAVOLIOSplitView) = Nothing) As DRAVOLIOSplitView
        Return ConfigureControl(DRAVOLIOSplitView.Create(title), configure)
    End Function

    Public Function AddSplitView(Optional title As String = Nothing,
                                 Optional configure As Action(Of DRAVOLIOSplitView) = Nothing) As DRAVOLIOSplitView
        Return AddControl(CreateSplitView(title, configure), Nothing)
    End Function

    Friend Function CreateAppLayout(Optional title As String = Nothing,
                                    Optional configure As Action(Of DRAVOLIOAppLayout) = Nothing) As DRAVOLIOAppLayout
        Return ConfigureControl(DRAVOLIOAppLayout.Create(title), configure)
    End Function

    Public Function AddAppLayout(Optional title As String = Nothing,
                                 Optional configure As Action(Of DRAVOLIOAppLayout) = Nothing) As DRAVOLIOAppLayout
        Return AddControl(CreateAppLayout(title, configure), Nothing)
    End Function

    Friend Function CreateGroupBox(Optional title As String = Nothing,
                                   Optional configure As Action(Of DRAVOLIOGroupBox) = Nothing) As DRAVOLIOGroupBox
        ' A blank or whitespace title uses the parameterless factory.
        Return ConfigureControl(If(String.IsNullOrWhiteSpace(title), Controls.DRAVOLIOGroupBox.Create(), Controls.DRAVOLIOGroupBox.Create(title)), configure)
    End Function

    Public Function AddGroupBox(Optional title As String = Nothing,
                                Optional configure As Action(Of DRAVOLIOGroupBox) = Nothing) As DRAVOLIOGroupBox
        Return AddControl(CreateGroupBox(title, configure), Nothing)
    End Function

    Friend Function CreateExpander(Optional title As String = Nothing,
                                   Optional expanded As Boolean = True,
                                   Optional configure As Action(Of DRAVOLIOExpander) = Nothing) As DRAVOLIOExpander
        ' By default the factory receives expanded as True.
        Return ConfigureControl(DRAVOLIOExpander.Create(title, expanded), configure)
    End Function

    Public Function AddExpander(Optional title As String = Nothing,
                                Optional expanded As Boolean = True,
                                Optional configure As Action(Of DRAVOLIOExpander) = Nothing) As DRAVOLIOExpander
        Return AddControl(CreateExpander(title, expanded, configure), Nothing)
    End Function

    Friend Function CreateAccordion(Optional allowMultipleExpanded As Boolean = False,
                                    Optional configure As Action(Of DRAVOLIOAccordion) = Nothing) As DRAVOLIOAccordion
        ' By default the factory receives allowMultipleExpanded as False.
        Return ConfigureControl(DRAVOLIOAccordion.Create(allowMultipleExpanded), configure)
    End Function

    Public Function AddAccordion(Optional allowMultipleExpanded As Boolean = False,
                                 Optional configure As Action(Of DRAVOLIOAccordion) = Nothing) As DRAVOLIOAccordion
        Return AddControl(CreateAccordion(allowMultipleExpanded, configure), Nothing)
    End Function

    Friend Function CreateStepper(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal,
                                  Optional configure As Action(Of DRAVOLIOStepper) = Nothing) As DRAVOLIOStepper
        ' The orientation defaults to Horizontal. The wizard helpers take the same orientation
        ' type.
        Return ConfigureControl(DRAVOLIOStepper.Create(orientation), configure)
    End Function

    Public Function AddStepper(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal,
                               Optional configure As Action(Of DRAVOLIOStepper) = Nothing) As DRAVOLIOStepper
        Return AddControl(CreateStepper(orientation, configure), Nothing)
    End Function

    Friend Function CreateWizard(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal,
                                 Optional configure As Action(Of DRAVOLIOWizard) = Nothing) As DRAVOLIOWizard
        Return ConfigureControl(DRAVOLIOWizard.Create(orientation), configure)
    End Function

    Public Function AddWizard(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal,
                              Optional configure As Action(Of DRAVOLIOWizard) = Nothing) As DRAVOLIOWizard
        Return AddControl(CreateWizard(orientation, configure), Nothing)
    End Function

    Friend Function CreateTileBox(Optional configure As Action(Of DRAVOLIOTileBox) = Nothing) As DRAVOLIOTileBox
        Return ConfigureControl(DRAVOLIOTileBox.Create(), configure)
    End Function

    Public Function AddTileBox(Optional configure As Action(Of DRAVOLIOTileBox) = Nothing) As DRAVOLIOTileBox
        Return AddControl(CreateTileBox(configure), Nothing)
    End Function

    Friend Function CreateLabel(Optional text As String = Nothing,
                                Optional configure As Action(Of DRAVOLIOLabel) = Nothing) As DRAVOLIOLabel
        Return ConfigureControl(DRAVOLIOLabel.Create(text), configure)
    End Function

    Public Function AddLabel(Optional text As String = Nothing,
                             Optional configure As Action(Of DRAVOLIOLabel) = Nothing) As DRAVOLIOLabel
        Return AddControl(CreateLabel(text, configure), Nothing)
    End Function

    Friend Function CreateTitle(text As String,
                                Optional configure As Action(Of DRAVOLIOTitle) = Nothing) As DRAVOLIOTitle
        ' A null text becomes an empty string before creation.
        Return ConfigureControl(DRAVOLIOTitle.Create(If(text, String.Empty)), configure)
    End Function

    Public Function AddTitle(text As String,
                             Optional configure As Action(Of DRAVOLIOTitle) = Nothing) As DRAVOLIOTitle
        ' Unlike AddLabel, AddTitle has no default for its text. Nothing is still accepted and
        ' becomes an empty string in CreateTitle.
        Return AddControl(CreateTitle(text, configure), Nothing)
    End Function

    ''' <summary>
    ''' Focus neither releases the retained layout nor changes membership or geometry.
    ''' </summary>
    Public Sub Focus(control As Controls.DRAVOLIOControlBase)
        If control Is Nothing Then
            Return
        End If

        ' The layer decides how focus is applied. This facade only filters out Nothing and does
        ' not check that the control is in the layer.
        _layer.FocusControl(control)
    End Sub

    ''' <summary>
    ''' Same effect as Focus, including ignoring null.
    ''' </summary>
    Public Sub RequestFocus(control As Controls.DRAVOLIOControlBase)
        Focus(control)
    End Sub

    ''' <summary>
    ''' Matches by reference against a fresh snapshot of the layer, so Equals overrides on controls
    ''' play no part.
    ''' </summary>
    Public Function Contains(control As Controls.DRAVOLIOControlBase) As Boolean
        If control Is Nothing Then Return False
        ' Each call asks the layer for a snapshot and scans it linearly. Loops that call Contains
        ' for every control, such as reconcile and release, scan the layer once per control.
        Dim snapshot = _layer.GetSnapshot()
        For Each item In snapshot
            If ReferenceEquals(item, control) Then Return True
        Next
        Return False
    End Function

    Friend Function GetSnapshot() As Controls.DRAVOLIOControlBase()
        ' This Friend member passes the layer's snapshot through. It is the same source that
        ' Contains and the restack check read.
        Return _layer.GetSnapshot()
    End Function

    ''' <summary>
    ''' Marked obsolete as an error, so any reference to it fails to compile.
    ''' </summary>
    <Obsolete("AdvancedLayer is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Controls.Add/Remove/Clear or Create*/Add* gateways for new SDK code.", True)>
    Friend ReadOnly Property AdvancedLayer As Controls.ControlsLayer
        Get
            Return _layer
        End Get
    End Property

End Class
End Namespace
