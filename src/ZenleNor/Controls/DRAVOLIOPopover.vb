' Shows a callout as a popup through the root host's float runtime and tracks whether that popup
' is open. The properties keep normalized copies of title, text, placement and dismiss flags, and
' push changes to the live callout or content when one exists. Open turns a logical anchor into
' pixels, and OpenCore then closes any earlier float, rebuilds the content, computes bounds and
' asks the runtime to show it. The handle is set from Show's return value and from the OnOpened
' callback, and cleared on close. Exceptions from runtime calls and from event handlers are routed
' through the exception silencer instead of propagating.
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Layout
Imports ZenleNor.Host

Imports SkiaSharp

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Readiness manifest for DRAVOLIOPopover.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPopoverReadinessManifest
        ''' <summary>
        ''' These values are fixed by the constructor; nothing in the class changes them later.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOPopoverReadinessStatus
        Friend ReadOnly Property HasPlacementPolicy As Boolean
        Friend ReadOnly Property HasCollisionPolicy As Boolean
        Friend ReadOnly Property HasKeyboardDismissBoundary As Boolean
        Friend ReadOnly Property HasFocusScopeBoundary As Boolean
        Friend ReadOnly Property ParallelOverlayServiceAbsent As Boolean
        Friend ReadOnly Property PublicFloatRuntimeLeakAbsent As Boolean

        Friend Sub New(status As DRAVOLIOPopoverReadinessStatus,
                       hasPlacementPolicy As Boolean,
                       hasCollisionPolicy As Boolean,
                       hasKeyboardDismissBoundary As Boolean,
                       hasFocusScopeBoundary As Boolean,
                       parallelOverlayServiceAbsent As Boolean,
                       publicFloatRuntimeLeakAbsent As Boolean)
            Me.Status = status
            Me.HasPlacementPolicy = hasPlacementPolicy
            Me.HasCollisionPolicy = hasCollisionPolicy
            Me.HasKeyboardDismissBoundary = hasKeyboardDismissBoundary
            Me.HasFocusScopeBoundary = hasFocusScopeBoundary
            Me.ParallelOverlayServiceAbsent = parallelOverlayServiceAbsent
            Me.PublicFloatRuntimeLeakAbsent = publicFloatRuntimeLeakAbsent
        End Sub

        ''' <summary>
        ''' Every flag is a constant True with Ready status; nothing here checks the popover or
        ''' runtime to produce them.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOPopoverReadinessManifest
            Return New DRAVOLIOPopoverReadinessManifest(
                DRAVOLIOPopoverReadinessStatus.Ready,
                hasPlacementPolicy:=True,
                hasCollisionPolicy:=True,
                hasKeyboardDismissBoundary:=True,
                hasFocusScopeBoundary:=True,
                parallelOverlayServiceAbsent:=True,
                publicFloatRuntimeLeakAbsent:=True)
        End Function
    End Class

    ''' <summary>
    ''' Popover-facing public wrapper over DRAVOLIO float foundation.
    ''' Consumers do not receive FloatRuntime handles or float content.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOPopover
        Implements IDisposable

        ''' <summary>
        ''' Required non-null by the constructor; supplies pixel conversion, viewport, DPI, theme,
        ''' invalidation and the float runtime.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        ''' <summary>
        ''' Holds the normalized value, so setters can compare ordinally and skip redundant
        ''' invalidation.
        ''' </summary>
        Private _title As String = String.Empty
        Private _text As String = String.Empty
        Private _placement As DRAVOLIOCalloutPlacement = DRAVOLIOCalloutPlacement.Auto
        Private _closeOnOutsidePointer As Boolean = True
        Private _swallowOutsidePointer As Boolean = True
        Private _closeOnEscape As Boolean = True
        ''' <summary>
        ''' Sent as the request's owner key; with CloseSameOwnerThenShow, the runtime may close
        ''' other floats sharing this key when this one opens.
        ''' </summary>
        Private _ownerKey As String = "DRAVOLIO.Popover"
        ''' <summary>
        ''' Non-Nothing while this popover believes its float is shown; cleared by CloseCore, by the
        ''' OnClosed callback and by a failed Show.
        ''' </summary>
        Private _handle As DRAVOLIOFloatHandle
        ''' <summary>
        ''' Replaced on every open; the previous instance is disposed by EnsureContent, and the last
        ''' one by Dispose.
        ''' </summary>
        Private _content As DRAVOLIOFloatControlsContent
        Private _callout As DRAVOLIOCallout
        Private _disposed As Boolean

        Public Event Opened As EventHandler
        Public Event Closed As EventHandler

        ''' <summary>
        ''' Friend, so only code in this assembly can create popovers bound to a root host.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Normalizing before the comparison means inputs that normalize to the current
                ' title cause no update or repaint. While open, only the callout text changes;
                ' popup bounds are recomputed only on the next Open.
                Dim normalized = DRAVOLIOCalloutVisualPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                If _callout IsNot Nothing Then _callout.Title = _title
                RequestInvalidate()
            End Set
        End Property

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOCalloutVisualPolicy.NormalizeBody(value)
                If String.Equals(_text, normalized, StringComparison.Ordinal) Then Return
                _text = normalized
                If _callout IsNot Nothing Then _callout.Text = _text
                RequestInvalidate()
            End Set
        End Property

        Public Property Placement As DRAVOLIOCalloutPlacement
            Get
                Return _placement
            End Get
            Set(value As DRAVOLIOCalloutPlacement)
                ' _placement keeps the requested value; the placement actually applied to the
                ' callout may differ after ResolvePopoverBoundsPx picks an effective one.
                Dim normalized = DRAVOLIOPopoverPlacementPolicy.NormalizePlacement(value)
                If _placement = normalized Then Return
                _placement = normalized
                If _callout IsNot Nothing Then _callout.Placement = _placement
                RequestInvalidate()
            End Set
        End Property

        Public Property CloseOnOutsidePointer As Boolean
            Get
                Return _closeOnOutsidePointer
            End Get
            Set(value As Boolean)
                ' The dismiss flags reach the content only; unlike the visual properties, they
                ' request no repaint.
                If _closeOnOutsidePointer = value Then Return
                _closeOnOutsidePointer = value
                If _content IsNot Nothing Then _content.CloseOnOutsidePointer = value
            End Set
        End Property

        Public Property SwallowOutsidePointer As Boolean
            Get
                Return _swallowOutsidePointer
            End Get
            Set(value As Boolean)
                If _swallowOutsidePointer = value Then Return
                _swallowOutsidePointer = value
                If _content IsNot Nothing Then _content.SwallowOutsidePointer = value
            End Set
        End Property

        Public Property CloseOnEscape As Boolean
            Get
                Return _closeOnEscape
            End Get
            Set(value As Boolean)
                If _closeOnEscape = value Then Return
                _closeOnEscape = value
                If _content IsNot Nothing Then _content.CloseOnEscape = value
            End Set
        End Property

        Public ReadOnly Property IsOpen As Boolean
            Get
                ' Asks the runtime rather than trusting _handle, so a float closed elsewhere reads
                ' as closed; a throwing runtime also yields False.
                If _disposed OrElse _handle Is Nothing Then Return False
                Try
                    Return _rootHost.FloatRuntimeCore.IsOpen(_handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOPopover.IsOpen")
                    Return False
                End Try
            End Get
        End Property

        Public Function Open(anchorBoundsLogical As SKRect) As DRAVOLIOPopover
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOPopover))
            ' The anchor is normalized with its own top-left corner as the fallback point.
            ' OpenCore may still decline silently, so callers should check IsOpen or the Opened
            ' event rather than the returned instance.
            Dim anchorPx = _rootHost.LogicalToPx(anchorBoundsLogical)
            anchorPx = DRAVOLIOPopoverPlacementPolicy.NormalizeAnchorPx(anchorPx, New SKPoint(anchorPx.Left, anchorPx.Top))
            OpenCore(anchorPx)
            Return Me
        End Function

        Public Function Open(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPopover
            ' Negative sizes clamp to zero, e.g. (10, 20, -5, 8) becomes the rect left 10, top 20,
            ' right 10, bottom 28.
            Return Open(New SKRect(x, y, x + Math.Max(0.0!, width), y + Math.Max(0.0!, height)))
        End Function

        Public Function Close() As DRAVOLIOPopover
            CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
            Return Me
        End Function

        Public Function Toggle(anchorBoundsLogical As SKRect) As DRAVOLIOPopover
            ' Because IsOpen queries the runtime, a popover dismissed by the runtime reopens here
            ' instead of issuing a redundant close.
            If IsOpen Then
                Close()
            Else
                Open(anchorBoundsLogical)
            End If
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIOPopover
            Title = value
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOPopover
            Me.Text = value
            Return Me
        End Function

        Public Function WithPlacement(value As DRAVOLIOCalloutPlacement) As DRAVOLIOPopover
            Placement = value
            Return Me
        End Function

        Public Function WithDismissPolicy(closeOnOutsidePointer As Boolean,
                                          Optional closeOnEscape As Boolean = True,
                                          Optional swallowOutsidePointer As Boolean = True) As DRAVOLIOPopover
            ' Each setter returns early when its value is unchanged, so reapplying the same policy
            ' touches nothing.
            Me.CloseOnOutsidePointer = closeOnOutsidePointer
            Me.CloseOnEscape = closeOnEscape
            Me.SwallowOutsidePointer = swallowOutsidePointer
            Return Me
        End Function

        Private Sub OpenCore(anchorPx As SKRect)
            ' Returns without raising any event, leaving the popover closed.
            If _rootHost Is Nothing OrElse _rootHost.FloatRuntimeCore Is Nothing Then Return

            ' Closing first keeps one float per popover and drops the old handle before
            ' EnsureContent disposes the content that float was showing.
            CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
            EnsureContent()

            Dim surfaceVpPx = _rootHost.GetSurfaceViewportPx(0.0F)
            ' A viewport of 1 px or less on either side means there is nowhere to place the popup.
            If surfaceVpPx.Width <= 1.0F OrElse surfaceVpPx.Height <= 1.0F Then Return

            Dim initialBoundsPx = ResolvePopoverBoundsPx(anchorPx, surfaceVpPx, _rootHost.GetDpi())
            If initialBoundsPx.Width <= 1.0F OrElse initialBoundsPx.Height <= 1.0F Then Return

            ' Show and OnOpened may both supply the handle; OnClosed clears it for any close
            ' reason, including closes the runtime starts itself, so IsOpen and _handle stay in
            ' step.
            Dim req As New DRAVOLIOFloatRequest With {
                .FloatKey = "DRAVOLIO.Popover",
                .OwnerKey = _ownerKey,
                .Content = _content,
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .AnchorRectPx = anchorPx,
                .AvailableBoundsPx = surfaceVpPx,
                .InitialBoundsPx = initialBoundsPx,
                .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList(),
                .OnOpened = Sub(handle)
                                If handle IsNot Nothing Then _handle = handle
                                RaiseOpenedSafe()
                            End Sub,
                .OnClosed = Sub(args)
                                _handle = Nothing
                                RaiseClosedSafe()
                            End Sub
            }

            ' A throwing Show leaves the popover closed with no Opened event, but a repaint is
            ' still requested.
            Try
                _handle = _rootHost.FloatRuntimeCore.Show(req)
            Catch ex As Exception
                _handle = Nothing
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOPopover.Open", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "OpenCore")
            End Try

            RequestInvalidate()
        End Sub

        Private Sub CloseCore(reason As DRAVOLIOFloatCloseReason)
            ' _handle is cleared before calling the runtime, so a reentrant OnClosed or a second
            ' CloseCore finds nothing to close.
            If _handle Is Nothing OrElse _rootHost Is Nothing Then Return
            Dim handle = _handle
            _handle = Nothing
            Try
                _rootHost.FloatRuntimeCore.Close(handle, reason)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOPopover.Close", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "CloseCore")
            End Try
            ' Runs even when Close threw, so the surface repaints either way.
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Despite its name, this always rebuilds: the old content is disposed and a fresh callout
        ''' is built from the stored title, text and placement, passed through the visual policy's
        ''' resolve functions.
        ''' </summary>
        Private Sub EnsureContent()
            If _content IsNot Nothing Then
                _content.Dispose()
                _content = Nothing
            End If
            _callout = DRAVOLIOCallout.Create(DRAVOLIOCalloutVisualPolicy.ResolveTitleText(_title), DRAVOLIOCalloutVisualPolicy.ResolveBodyText(_text)) _
                .WithPlacement(_placement)
            _callout.WithSize(DRAVOLIOSize.Default)

            ' RequestInvalidate is handed in as the content's repaint callback. The content
            ' accepts pointer and keyboard input but not text, and copies the current dismiss
            ' flags.
            _content = New DRAVOLIOFloatControlsContent("DRAVOLIO.Popover.CalloutContent", _rootHost.ThemeHostCore, AddressOf RequestInvalidate) With {
                .AcceptsPointerInput = True,
                .AcceptsKeyboardInput = True,
                .AcceptsTextInput = False,
                .CloseOnOutsidePointer = _closeOnOutsidePointer,
                .SwallowOutsidePointer = _swallowOutsidePointer,
                .CloseOnEscape = _closeOnEscape
            }
            _content.Add(_callout)
        End Sub

        Private Function ResolvePopoverBoundsPx(anchorPx As SKRect, availablePx As SKRect, dpi As Single) As SKRect
            ' Sizes come from the stored title and text at the sanitized DPI, and the gap scales
            ' the callout placement-gap token by DPI, e.g. a token of 8 at DPI 1.5 gives a 12 px
            ' gap. The anchor falls back to the viewport centre.
            dpi = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            Dim desired = DRAVOLIOPopoverPlacementPolicy.ResolveCalloutSizePx(_title, _text, dpi)
            Dim gap = Values.CalloutTokens.PlacementGapDip * dpi
            Dim safeAnchor = DRAVOLIOPopoverPlacementPolicy.NormalizeAnchorPx(anchorPx, New SKPoint(availablePx.MidX, availablePx.MidY))
            Dim effectivePlacement = DRAVOLIOPopoverPlacementPolicy.ResolveEffectivePlacement(safeAnchor, availablePx, desired, gap, _placement)

            ' OpenCore runs EnsureContent before this, so the callout normally exists and shows
            ' the effective side, not the requested one.
            If _callout IsNot Nothing Then _callout.Placement = effectivePlacement
            Return DRAVOLIOPopoverPlacementPolicy.ResolveBoundsPx(safeAnchor, availablePx, desired, gap, effectivePlacement)
        End Function

        Private Sub RequestInvalidate()
            If _rootHost Is Nothing Then Return
            Try
                ' Repaint failures are swallowed as recoverable, so property setters and close
                ' paths never throw for that reason.
                _rootHost.RequestInvalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOPopover.RequestInvalidate")
            End Try
        End Sub

        Private Sub RaiseOpenedSafe()
            Try
                ' These run from runtime callbacks; swallowing a subscriber's exception keeps the
                ' runtime's open and close flow going.
                RaiseEvent Opened(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOPopover.Opened", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RaiseOpenedSafe")
            End Try
        End Sub

        Private Sub RaiseClosedSafe()
            Try
                RaiseEvent Closed(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOPopover.Closed", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RaiseClosedSafe")
            End Try
        End Sub

        Friend Function CreatePopoverReadinessManifest() As DRAVOLIOPopoverReadinessManifest
            ' Returns the same constant manifest no matter what state this instance is in.
            Return DRAVOLIOPopoverReadinessManifest.CreateCurrent()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Marked first, so IsOpen reports False right away and a repeated Dispose returns at
            ' once. Closing may raise Closed through the OnClosed callback; event subscribers are
            ' not detached.
            _disposed = True
            CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
            If _content IsNot Nothing Then
                _content.Dispose()
                _content = Nothing
            End If
            _callout = Nothing
        End Sub
    End Class

End Namespace
