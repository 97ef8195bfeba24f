' A radio button control that draws through a painter, sizes itself from theme tokens and the
' measured label, and keeps at most one checked button per group. Attached instances are tracked
' in a shared, lock-guarded list of weak references. Checking a button, moving a checked button to
' another group, or attaching a checked button unchecks the other checked buttons that share its
' Host reference and trimmed group name. Mouse input goes through a hit test built by the layout
' helper from the last render bounds, and arrow keys move the check to the previous or next
' enabled, visible peer with wraparound. The policy class supplies the key mappings, name
' normalization and group equality rules.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.TextRendering
Imports ZenleNor.Values

Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIORadioButton
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type when the class is first used, then handed to the painter on
        ''' every draw.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIORadioButton))

        ''' <summary>
        ''' Lock for _registry. Every read and write of the registry happens inside a SyncLock on
        ''' this object.
        ''' </summary>
        Private Shared ReadOnly _groupSync As New Object()
        ''' <summary>
        ''' Weak references keep registration from holding buttons alive. Entries whose target has
        ''' been collected are pruned on register, snapshot and unregister.
        ''' </summary>
        Private Shared ReadOnly _registry As New List(Of WeakReference(Of DRAVOLIORadioButton))()

        ''' <summary>
        ''' Owned by this control and disposed in Dispose.
        ''' </summary>
        Private ReadOnly _painter As New RadioButtonPainter()

        Private _text As String = String.Empty
        Private _groupName As String = String.Empty
        Private _checked As Boolean

        ''' <summary>
        ''' Transient interaction flags. Mouse leave, mouse cancel, host focus loss, disabling and
        ''' detaching all reset them.
        ''' </summary>
        Private _isHover As Boolean
        Private _isPressed As Boolean
        Private _hasFocus As Boolean
        ''' <summary>
        ''' Pixel bounds from the most recent Render, which PreciseHitTest uses so clicks match what
        ''' was drawn. Cleared on detach and dispose, so hit testing falls back to GetPixelBounds
        ''' until the next render.
        ''' </summary>
        Private _lastRenderBoundsPx As SKRect = SKRect.Empty

        Public Event CheckedChanged As EventHandler

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' Null becomes empty. Any other value is kept as is, including surrounding
                ' whitespace.
                Dim nextValue As String =
                    DRAVOLIORadioButtonGroupPolicy.NormalizeText(value)

                ' An unchanged value returns early, so TextChanged is not raised and no repaint is
                ' requested.
                If _text = nextValue Then
                    Return
                End If

                _text = nextValue
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property GroupName As String
            Get
                Return _groupName
            End Get
            Set(value As String)
                ' Null becomes empty and other names are trimmed, so " A " and "A" land in the
                ' same group.
                Dim nextValue As String =
                    DRAVOLIORadioButtonGroupPolicy.NormalizeGroupName(value)

                If String.Equals(_groupName, nextValue, StringComparison.Ordinal) Then
                    Return
                End If

                _groupName = nextValue

                ' A checked button moved into a new group claims it and unchecks whatever was
                ' checked there. Its old group is left with no checked button.
                If _checked Then
                    UncheckPeersInSameGroup()
                End If

                InvalidateVisual()
            End Set
        End Property

        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If _checked = value Then
                    Return
                End If

                ' The new state is stored before peers are unchecked. Peers raise their
                ' CheckedChanged first, and their handlers already see this button as checked.
                _checked = value

                If _checked Then
                    ' Peers are unchecked through SetCheckedFromGroup, which does not start
                    ' another sync pass. Only a change to True triggers this, so unchecking never
                    ' selects another button.
                    UncheckPeersInSameGroup()
                End If

                RaiseEvent CheckedChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Only ever checks, never unchecks. It is ignored when the button is disabled or hidden,
        ''' and an already checked button raises no event.
        ''' </summary>
        Public Sub SelectThis()
            If Not DRAVOLIORadioButtonGroupPolicy.CanInteract(Enabled, Visible) Then
                Return
            End If

            If _checked Then
                Return
            End If

            Checked = True
        End Sub

        Public Shared Function Create() As DRAVOLIORadioButton
            Return New DRAVOLIORadioButton()
        End Function

        Friend Shared Function [Default]() As DRAVOLIORadioButton
            Return Create()
        End Function

        ''' <summary>
        ''' Bounds are sanitized by SafeBounds before being stored, so NaN, infinite or negative
        ''' input cannot reach layout.
        ''' </summary>
        Friend Function SetBounds(bounds As SKRect) As DRAVOLIORadioButton
            SetLocalLayoutBoundsInternal(SafeBounds(bounds))
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIORadioButton
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' Each coordinate and extent is sanitized separately. For example, x=5, y=NaN, width=-3,
        ''' height=20 becomes the rect (5, 0, 5, 20).
        ''' </summary>
        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIORadioButton
            SetLocalLayoutBoundsInternal(
                New SKRect(
                    SafeCoordinate(x),
                    SafeCoordinate(y),
                    SafeCoordinate(x) + SafeExtent(width),
                    SafeCoordinate(y) + SafeExtent(height)))
            Return Me
        End Function

        Public Function WithText(text As String) As DRAVOLIORadioButton
            Me.Text = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithGroup(name As String) As DRAVOLIORadioButton
            GroupName = If(name, String.Empty)
            Return Me
        End Function

        ''' <summary>
        ''' Goes through the Checked setter, so peers are unchecked. Unlike SelectThis, it is not
        ''' gated on Enabled or Visible.
        ''' </summary>
        Public Function CheckedState(Optional value As Boolean = True) As DRAVOLIORadioButton
            Checked = value
            Return Me
        End Function

        Public Function Unchecked() As DRAVOLIORadioButton
            Checked = False
            Return Me
        End Function

        Public Function SelectRadio() As DRAVOLIORadioButton
            SelectThis()
            Return Me
        End Function

        Friend Function OnCheckedChanged(handler As EventHandler) As DRAVOLIORadioButton
            If handler IsNot Nothing Then
                AddHandler CheckedChanged, handler
            End If

            Return Me
        End Function

        ''' <summary>
        ''' The adapter reads Checked when the event fires, so the action receives the state after
        ''' the change. No reference to the lambda is kept, so it cannot be removed later.
        ''' </summary>
        Friend Function OnCheckedChanged(action As Action(Of DRAVOLIORadioButton, Boolean)) As DRAVOLIORadioButton
            If action Is Nothing Then
                Return Me
            End If

            AddHandler CheckedChanged,
                Sub(sender, e) action(Me, Checked)

            Return Me
        End Function

        ''' <summary>
        ''' Both layout queries measure with the control's current SizeIntent. A null context is
        ''' replaced by an unbounded one in CreateSizeContext.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The label is measured in the Body style against the available width left after the
        ''' bullet, gap and right pad. Desired and minimum sizes are then composed from the radio
        ''' tokens and that label size, and the result is resolved against the intent.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim normalizedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Whitespace-only text counts as no label, the same rule BuildLayout uses for hit
            ' testing.
            Dim hasText = Not String.IsNullOrWhiteSpace(_text)
            Dim labelAvailableWidth As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveSelectionLabelAvailableWidth(normalizedContext.AvailableSize.Width, RadioButtonTokens.OuterSize, RadioButtonTokens.LabelGap, RadioButtonTokens.TextPadRight)
            Dim labelSize As SKSize = DRAVOLIOLayoutTextMeasureGateway.Measure(normalizedContext.IntegrationContext, _text, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, labelAvailableWidth, False).Size
            Dim desired As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlDesiredSize(RadioButtonTokens.OuterSize, RadioButtonTokens.OuterSize, RadioButtonTokens.MinHeight, RadioButtonTokens.LabelGap, RadioButtonTokens.TextPadRight, RadioButtonTokens.VerticalTextSafetyPad, labelSize, hasText, normalizedContext.AvailableSize.Width)
            Dim minimum As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlMinimumSize(RadioButtonTokens.OuterSize, RadioButtonTokens.OuterSize, RadioButtonTokens.MinHeight, RadioButtonTokens.LabelGap, RadioButtonTokens.TextPadRight, RadioButtonTokens.MinLabelWidth, RadioButtonTokens.VerticalTextSafetyPad, labelSize, hasText)
            ' The maximum size is unbounded on both axes. The touch hit overflow inset is derived
            ' from the desired size and the context density.
            Return DRAVOLIOSizeResolver.FromMeasured(desired, minimum, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), intent, normalizedContext, True, False, DRAVOLIOLayoutInset.Empty, DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset, DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, normalizedContext.Density), False)
        End Function

        ''' <summary>
        ''' The button takes keyboard focus only while it is both enabled and visible.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIORadioButtonGroupPolicy.WantsKeyboardFocus(Enabled, Visible)
        End Function

        Protected Overrides Function OnKeyDown(
            ctx As JalriRexContext,
            keyCode As Keys
        ) As Boolean

            ' When the button is disabled or hidden, keys are not consumed, so they can reach
            ' other handlers.
            If Not DRAVOLIORadioButtonGroupPolicy.CanInteract(Enabled, Visible) Then
                Return False
            End If

            ' Space and Enter report the key as handled even when the button is already checked.
            If DRAVOLIORadioButtonGroupPolicy.ShouldSelectFromKey(keyCode) Then
                SelectThis()
                Return True
            End If

            ' Left/Up move backward and Right/Down move forward. The move result decides whether
            ' the key counts as handled.
            If DRAVOLIORadioButtonGroupPolicy.ShouldMovePreviousFromKey(keyCode) Then
                Return MoveSelectionWithinGroup(forward:=False)
            End If

            If DRAVOLIORadioButtonGroupPolicy.ShouldMoveNextFromKey(keyCode) Then
                Return MoveSelectionWithinGroup(forward:=True)
            End If

            ' Escape is consumed only while a press is in progress. It clears the press without
            ' checking the button.
            If DRAVOLIORadioButtonGroupPolicy.ShouldCancelFromKey(keyCode) AndAlso _isPressed Then
                _isPressed = False
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub Render(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            pixelBounds As SKRect
        )
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            ' Rects of one pixel or less are skipped without updating _lastRenderBoundsPx, so hit
            ' tests keep the previous bounds.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            ' Recorded before drawing, so the next mouse event hit-tests against exactly these
            ' bounds.
            _lastRenderBoundsPx = pixelBounds

            _painter.Draw(
                canvas,
                ctx,
                pixelBounds,
                _text,
                If(ctx Is Nothing, 1.0F, ctx.Dpi),
                _isHover,
                _isPressed,
                _hasFocus,
                Enabled,
                _checked,
                _contract
            )
        End Sub

        Protected Overrides Function OnMouseDown(
            ctx As JalriRexContext,
            ptPx As SKPoint,
            button As Integer
        ) As Boolean

            ' Press and release both filter on this same button code, so a press with any other
            ' code never arms the button.
            If button <> &H100000 Then
                Return False
            End If

            If Not DRAVOLIORadioButtonGroupPolicy.CanInteract(Enabled, Visible) Then
                Return False
            End If

            ' Presses inside the control but outside the interactive area (bullet, label and
            ' trailing gap) are not consumed.
            If Not PreciseHitTest(ctx, ptPx) Then
                Return False
            End If

            ' Focus is requested before the press is armed, so keyboard focus follows the mouse.
            RequestFocus()
            _isPressed = True
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(
            ctx As JalriRexContext,
            ptPx As SKPoint,
            button As Integer
        ) As Boolean

            If button <> &H100000 Then
                Return False
            End If

            ' The press flag is cleared wherever the release lands, so dragging off and releasing
            ' cancels the click.
            Dim wasPressed As Boolean = _isPressed
            _isPressed = False

            ' PreciseHitTest also fails while the button is disabled or hidden, so a release after
            ' disabling does not check it.
            Dim inside As Boolean = PreciseHitTest(ctx, ptPx)

            ' Clicking a checked button only repaints to drop the pressed look. A click never
            ' unchecks.
            If wasPressed AndAlso inside Then
                If _checked Then
                    InvalidateVisual()
                Else
                    Checked = True
                End If

                Return True
            End If

            ' A release outside the button after a press is still consumed, ending the press
            ' visually.
            If wasPressed Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub OnMouseMove(
            ctx As JalriRexContext,
            ptPx As SKPoint
        )
            ' Hover is recomputed on every move, but a repaint is requested only when it flips.
            Dim nextHover As Boolean = PreciseHitTest(ctx, ptPx)

            If _isHover <> nextHover Then
                _isHover = nextHover
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Mouse leave, mouse cancel and host focus loss clear hover and press but keep the
        ''' keyboard focus flag.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ResetTransientState(clearFocus:=False)
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ResetTransientState(clearFocus:=False)
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ResetTransientState(clearFocus:=False)
        End Sub

        ''' <summary>
        ''' Repeated focus notifications do not trigger extra repaints.
        ''' </summary>
        Protected Overrides Sub OnGotKeyboardFocus()
            If _hasFocus Then
                Return
            End If

            _hasFocus = True
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnLostKeyboardFocus()
            ' Losing focus also cancels a pending press. A later mouse up then sees wasPressed as
            ' False and does not check the button.
            Dim needInvalidate As Boolean = _hasFocus OrElse _isPressed

            _hasFocus = False
            _isPressed = False

            If needInvalidate Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Disabling clears focus as well. The repaint happens in both directions because the
        ''' painter receives Enabled.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged()
            If Not Enabled Then
                ResetTransientState(clearFocus:=True)
            End If

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The button is registered only here. Checked may have been set before registration, so
        ''' exclusivity is reapplied once the button is in the registry.
        ''' </summary>
        Protected Overrides Sub OnAttached()
            RegisterSelf()

            If _checked Then
                UncheckPeersInSameGroup()
            End If
        End Sub

        ''' <summary>
        ''' Clears interaction state, forgets the render bounds and leaves the registry before the
        ''' base detach runs.
        ''' </summary>
        Protected Overrides Sub OnDetached()
            ResetTransientState(clearFocus:=True)
            _lastRenderBoundsPx = SKRect.Empty
            UnregisterSelf()
            MyBase.OnDetached()
        End Sub

        ''' <summary>
        ''' Unregistering here also covers a button disposed without being detached. Painter
        ''' exceptions are swallowed so the base Dispose still runs.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                UnregisterSelf()
                _lastRenderBoundsPx = SKRect.Empty

                Try
                    _painter.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Focus is cleared only when requested. A repaint happens only if hover, press or a
        ''' cleared focus actually changed.
        ''' </summary>
        Private Sub ResetTransientState(clearFocus As Boolean)
            Dim visualChanged As Boolean =
                _isHover OrElse
                _isPressed OrElse
                (clearFocus AndAlso _hasFocus)

            _isHover = False
            _isPressed = False

            If clearFocus Then
                _hasFocus = False
            End If

            If visualChanged Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Candidates are enabled, visible peers in registry order, which is registration order,
        ''' and include this button. Example: with peers [A, B, C] and this button being C, moving
        ''' forward gives (2+1) mod 3 = 0, so A is checked and focused.
        ''' </summary>
        Private Function MoveSelectionWithinGroup(forward As Boolean) As Boolean
            Dim peers As DRAVOLIORadioButton() = SnapshotPeers()
            Dim visibleGroupPeers As New List(Of DRAVOLIORadioButton)()

            For Each peer As DRAVOLIORadioButton In peers
                If peer Is Nothing Then
                    Continue For
                End If

                If Not peer.Visible OrElse Not peer.Enabled Then
                    Continue For
                End If

                ' A button compared with itself always matches, so Me stays in the list and can be
                ' located.
                If Not peer.IsSameGroupAs(Me) Then
                    Continue For
                End If

                visibleGroupPeers.Add(peer)
            Next

            If visibleGroupPeers.Count = 0 Then
                Return False
            End If

            Dim currentIndex As Integer = -1

            For index As Integer = 0 To visibleGroupPeers.Count - 1
                If Object.ReferenceEquals(visibleGroupPeers(index), Me) Then
                    currentIndex = index
                    Exit For
                End If
            Next

            ' Reached when this button is not in the registry, for example while detached.
            If currentIndex < 0 Then
                Return False
            End If

            Dim nextIndex As Integer =
                DRAVOLIORadioButtonGroupPolicy.ResolveWrappedIndex(currentIndex, visibleGroupPeers.Count, forward)

            If nextIndex < 0 OrElse nextIndex >= visibleGroupPeers.Count Then
                Return False
            End If

            Dim nextPeer As DRAVOLIORadioButton = visibleGroupPeers(nextIndex)

            If nextPeer Is Nothing Then
                Return False
            End If

            ' Checking the next peer unchecks this one through the group sync. With a single
            ' candidate the index wraps to itself, and the setter returns early.
            nextPeer.Checked = True
            ' Focus moves together with the selection.
            RequestFocus(nextPeer)

            Return True
        End Function

        ''' <summary>
        ''' Uses the last render bounds, falling back to GetPixelBounds before the first render or
        ''' after detach.
        ''' </summary>
        Private Function PreciseHitTest(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If Not DRAVOLIORadioButtonGroupPolicy.CanInteract(Enabled, Visible) Then
                Return False
            End If

            Dim bounds As SKRect = _lastRenderBoundsPx

            If bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
                bounds = GetPixelBounds(ctx)
            End If

            If bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
                Return False
            End If

            ' The layout is rebuilt and the text re-measured on every call, so hit testing follows
            ' text changes made since the last render.
            Dim info As RadioButtonLayoutHelper.LayoutInfo =
                RadioButtonLayoutHelper.BuildLayout(ctx, bounds, _text)

            If info.InteractiveRect.Width <= 0.0F OrElse info.InteractiveRect.Height <= 0.0F Then
                Return False
            End If

            Return info.InteractiveRect.Contains(ptPx)

        End Function

        ''' <summary>
        ''' The snapshot is taken under the lock and iterated outside it. Peer CheckedChanged
        ''' handlers run without _groupSync held, and registry changes during the loop do not
        ''' disturb the iteration.
        ''' </summary>
        Private Sub UncheckPeersInSameGroup()
            Dim peers As DRAVOLIORadioButton() = SnapshotPeers()

            For Each peer As DRAVOLIORadioButton In peers
                If peer Is Nothing Then
                    Continue For
                End If

                If Object.ReferenceEquals(peer, Me) Then
                    Continue For
                End If

                If Not peer.IsSameGroupAs(Me) Then
                    Continue For
                End If

                ' Peers that are already unchecked are skipped, so they raise no redundant events.
                If Not peer._checked Then
                    Continue For
                End If

                peer.SetCheckedFromGroup(False)
            Next
        End Sub

        ''' <summary>
        ''' Buttons are in the same group only when both Host references are the identical object
        ''' and their trimmed names match case-sensitively.
        ''' </summary>
        Private Function IsSameGroupAs(other As DRAVOLIORadioButton) As Boolean
            If other Is Nothing Then
                Return False
            End If

            Return DRAVOLIORadioButtonGroupPolicy.AreSameGroup(Me.Host, other.Host, _groupName, other._groupName)
        End Function

        ''' <summary>
        ''' Bypasses the Checked setter so unchecking a peer cannot start another sync pass. It
        ''' still raises CheckedChanged and repaints.
        ''' </summary>
        Private Sub SetCheckedFromGroup(value As Boolean)
            If _checked = value Then
                Return
            End If

            _checked = value
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Dead entries are pruned first, then a linear scan ignores duplicate registrations of the
        ''' same instance.
        ''' </summary>
        Private Shared Sub RegisterSelfInstance(rb As DRAVOLIORadioButton)
            If rb Is Nothing Then
                Return
            End If

            SyncLock _groupSync
                CleanupDeadEntries_NoLock()

                For Each weakRef As WeakReference(Of DRAVOLIORadioButton) In _registry
                    If weakRef Is Nothing Then
                        Continue For
                    End If

                    Dim target As DRAVOLIORadioButton = Nothing

                    If weakRef.TryGetTarget(target) AndAlso Object.ReferenceEquals(target, rb) Then
                        Return
                    End If
                Next

                _registry.Add(New WeakReference(Of DRAVOLIORadioButton)(rb))
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removes every entry for rb along with null or dead entries. Iterating backward keeps
        ''' RemoveAt from shifting indices not yet visited.
        ''' </summary>
        Private Shared Sub UnregisterSelfInstance(rb As DRAVOLIORadioButton)
            If rb Is Nothing Then
                Return
            End If

            SyncLock _groupSync
                For index As Integer = _registry.Count - 1 To 0 Step -1
                    Dim weakRef As WeakReference(Of DRAVOLIORadioButton) = _registry(index)

                    If weakRef Is Nothing Then
                        _registry.RemoveAt(index)
                        Continue For
                    End If

                    Dim target As DRAVOLIORadioButton = Nothing

                    If Not weakRef.TryGetTarget(target) Then
                        _registry.RemoveAt(index)
                        Continue For
                    End If

                    If Object.ReferenceEquals(target, rb) Then
                        _registry.RemoveAt(index)
                    End If
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns live buttons in registration order, copied so callers can iterate without
        ''' holding the lock.
        ''' </summary>
        Private Function SnapshotPeers() As DRAVOLIORadioButton()
            Dim results As New List(Of DRAVOLIORadioButton)()

            SyncLock _groupSync
                CleanupDeadEntries_NoLock()

                For Each weakRef As WeakReference(Of DRAVOLIORadioButton) In _registry
                    If weakRef Is Nothing Then
                        Continue For
                    End If

                    Dim target As DRAVOLIORadioButton = Nothing

                    If Not weakRef.TryGetTarget(target) Then
                        Continue For
                    End If

                    If target Is Nothing Then
                        Continue For
                    End If

                    results.Add(target)
                Next
            End SyncLock

            Return results.ToArray()
        End Function

        ''' <summary>
        ''' The caller must already hold _groupSync. It walks backward so removals do not skip
        ''' entries.
        ''' </summary>
        Private Shared Sub CleanupDeadEntries_NoLock()
            For index As Integer = _registry.Count - 1 To 0 Step -1
                Dim weakRef As WeakReference(Of DRAVOLIORadioButton) = _registry(index)

                If weakRef Is Nothing Then
                    _registry.RemoveAt(index)
                    Continue For
                End If

                Dim target As DRAVOLIORadioButton = Nothing

                If Not weakRef.TryGetTarget(target) OrElse target Is Nothing Then
                    _registry.RemoveAt(index)
                End If
            Next
        End Sub

        Private Sub RegisterSelf()
            RegisterSelfInstance(Me)
        End Sub

        Private Sub UnregisterSelf()
            UnregisterSelfInstance(Me)
        End Sub

        ''' <summary>
        ''' A null context becomes infinite available size, default density, scale 1.0 and no
        ''' integration context.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' An empty rect stays SKRect.Empty. Otherwise, for example, (10, 20, 5, 40) has width -5,
        ''' so it becomes (10, 20, 10, 40).
        ''' </summary>
        Private Shared Function SafeBounds(bounds As SKRect) As SKRect
            If bounds.IsEmpty Then
                Return SKRect.Empty
            End If
            Dim left As Single = SafeCoordinate(bounds.Left)
            Dim top As Single = SafeCoordinate(bounds.Top)
            Dim width As Single = SafeExtent(bounds.Width)
            Dim height As Single = SafeExtent(bounds.Height)
            Return New SKRect(left, top, left + width, top + height)
        End Function

        Private Shared Function SafeCoordinate(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0.0F
            End If
            Return value
        End Function

        Private Shared Function SafeExtent(value As Single) As Single
            ' Negative, NaN and infinite extents clamp to zero rather than flipping the rect.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If
            Return value
        End Function

        Public Overloads Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIORadioButton
            SetSize(sizeIntent)
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Stateless rules shared by the radio button. The private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORadioButtonGroupPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeText(value As String) As String
            Return If(value Is Nothing, String.Empty, value)
        End Function

        Friend Shared Function NormalizeGroupName(value As String) As String
            ' Whitespace-only names become empty, and empty is itself a group. Ungrouped buttons
            ' on the same host are therefore mutually exclusive.
            Return If(value Is Nothing, String.Empty, value.Trim())
        End Function

        Friend Shared Function CanInteract(isEnabled As Boolean, isVisible As Boolean) As Boolean
            Return isEnabled AndAlso isVisible
        End Function

        Friend Shared Function WantsKeyboardFocus(isEnabled As Boolean, isVisible As Boolean) As Boolean
            Return CanInteract(isEnabled, isVisible)
        End Function

        Friend Shared Function ShouldSelectFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Space OrElse keyCode = Keys.Enter
        End Function

        Friend Shared Function ShouldCancelFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Escape
        End Function

        Friend Shared Function ShouldMovePreviousFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Left OrElse keyCode = Keys.Up
        End Function

        Friend Shared Function ShouldMoveNextFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Right OrElse keyCode = Keys.Down
        End Function

        ''' <summary>
        ''' Hosts are compared by reference. Two Nothing hosts count as the same host.
        ''' </summary>
        Friend Shared Function AreSameGroup(hostA As Object,
                                            hostB As Object,
                                            groupNameA As String,
                                            groupNameB As String) As Boolean

            If Not Object.ReferenceEquals(hostA, hostB) Then
                Return False
            End If

            Return String.Equals(
                NormalizeGroupName(groupNameA),
                NormalizeGroupName(groupNameB),
                StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' With count=3, forward from 2 gives 0 and backward from 0 gives (0-1+3) mod 3 = 2. An
        ''' out-of-range current index is treated as 0, so forward then yields 1. A count of zero or
        ''' less returns -1.
        ''' </summary>
        Friend Shared Function ResolveWrappedIndex(currentIndex As Integer,
                                                   count As Integer,
                                                   forward As Boolean) As Integer
            If count <= 0 Then
                Return -1
            End If

            If currentIndex < 0 OrElse currentIndex >= count Then
                currentIndex = 0
            End If

            If forward Then
                Return (currentIndex + 1) Mod count
            End If

            Return (currentIndex - 1 + count) Mod count
        End Function
    End Class

    Friend NotInheritable Class RadioButtonLayoutHelper
        Private Sub New()
        End Sub

        ''' <summary>
        ''' All rects are in pixels. Empty rects mean the bounds had no area.
        ''' </summary>
        Friend Structure LayoutInfo
            Friend Host As SKRect
            Friend BulletRect As SKRect
            Friend TextRect As SKRect
            Friend InteractiveRect As SKRect
        End Structure

        ''' <summary>
        ''' Places the bullet at the left edge, centred vertically. The text starts after a gap, and
        ''' the interactive region runs from the left edge to the end of the text plus a content
        ''' gap, clamped to the bounds.
        ''' </summary>
        Friend Shared Function BuildLayout(
            ctx As JalriRexContext,
            boundsPx As SKRect,
            text As String
        ) As LayoutInfo

            Dim dpi As Single = ResolveDpi(ctx)
            Dim info As New LayoutInfo() With {
                .Host = boundsPx,
                .BulletRect = SKRect.Empty,
                .TextRect = SKRect.Empty,
                .InteractiveRect = SKRect.Empty
            }

            If boundsPx.Width <= 0.0F OrElse
               boundsPx.Height <= 0.0F Then
                Return info
            End If

            Dim bulletSizePx As Single = RadioButtonTokens.OuterSize * dpi
            Dim gapPx As Single = RadioButtonTokens.LabelGap * dpi
            ' At dpi 1 the focus padding is 4 and the content gap is max(6, 4) = 6. At dpi 2 they
            ' are 8 and 12, so the clickable area reaches slightly past the visual text rect.
            Dim focusPaddingPx As Single = 4.0F * dpi
            Dim contentGapPx As Single = Math.Max(6.0F * dpi, focusPaddingPx)

            Dim bulletTop As Single =
                boundsPx.MidY - (bulletSizePx * 0.5F)

            Dim bulletRect As New SKRect(
                boundsPx.Left,
                bulletTop,
                boundsPx.Left + bulletSizePx,
                bulletTop + bulletSizePx)
            ' The text position is derived from the snapped right edge, so the label starts where
            ' the bullet actually ends.
            bulletRect = PixelSnap.SnapRectHalf(bulletRect)

            Dim hasText As Boolean = Not String.IsNullOrWhiteSpace(text)

            Dim textLeft As Single =
                bulletRect.Right + If(hasText, gapPx, 0.0F)

            Dim textWidth As Single =
                If(hasText,
                   MeasureTextWidthPx(ctx, text, dpi),
                   0.0F)

            Dim visualContentRight As Single

            ' With text, the visual rect ends at the text end plus focus padding, clamped to the
            ' bounds. Without text it has zero width at the bullet's right edge.
            If hasText Then
                visualContentRight =
                    Math.Min(
                        textLeft + textWidth + focusPaddingPx,
                        boundsPx.Right)
            Else
                visualContentRight = textLeft
            End If

            Dim textRect As New SKRect(
                textLeft,
                boundsPx.Top,
                Math.Max(textLeft, visualContentRight),
                boundsPx.Bottom)

            Dim interactiveRight As Single

            ' Without text, only the span from the left edge to the bullet's right edge is
            ' clickable.
            If hasText Then
                interactiveRight =
                    textLeft + textWidth + contentGapPx
            Else
                interactiveRight = bulletRect.Right
            End If

            interactiveRight =
                Math.Min(interactiveRight, boundsPx.Right)

            ' The interactive rect spans the full height of the bounds, not just the bullet. Max
            ' keeps it from inverting when the bounds are narrower than the bullet.
            Dim interactiveRect As New SKRect(
                boundsPx.Left,
                boundsPx.Top,
                Math.Max(boundsPx.Left, interactiveRight),
                boundsPx.Bottom)

            info.BulletRect = bulletRect
            info.TextRect = textRect
            info.InteractiveRect = interactiveRect

            Return info
        End Function

        Private Shared Function MeasureTextWidthPx(
            ctx As JalriRexContext,
            text As String,
            dpi As Single
        ) As Single

            ' Whitespace-only text would still be measured here, but BuildLayout never calls this
            ' for it.
            If String.IsNullOrEmpty(text) Then
                Return 0.0F
            End If

            ' A Body-style paint from the typography gives the real shaped width. The colour does
            ' not affect the measurement.
            If ctx IsNot Nothing AndAlso
               ctx.Typography IsNot Nothing Then

                Using paint = ctx.Typography.CreatePaint(
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                    SKColors.Black)

                    If paint IsNot Nothing Then
                        PrepareMeasurementPaint(paint)
                        Return Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(text, paint))
                    End If

                End Using
            End If

            ' Used when there is no typography or CreatePaint returns Nothing. For example, 5
            ' characters at dpi 2 give 10 times FallbackCharacterWidth.
            Return text.Length * RadioButtonTokens.FallbackCharacterWidth * dpi
        End Function

        Private Shared Sub PrepareMeasurementPaint(paint As SKPaint)
            If paint Is Nothing Then Return
            paint.IsAntialias = True
            paint.IsDither = True
        End Sub

        ''' <summary>
        ''' A null context yields 1.0. Otherwise the raw dpi is passed through PixelSnap.SafeDpi.
        ''' </summary>
        Private Shared Function ResolveDpi(ctx As JalriRexContext) As Single
            If ctx Is Nothing Then Return 1.0F
            Return PixelSnap.SafeDpi(ctx.Dpi)
        End Function
    End Class

End Namespace
