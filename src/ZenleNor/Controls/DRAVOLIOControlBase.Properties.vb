Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Controls
    Partial Public MustInherit Class DRAVOLIOControlBase
        ''' <summary>
        ''' The raw value is stored and normalized again on every SizeIntent read.
        ''' </summary>
        Private _sizeIntent As DRAVOLIOSize = DRAVOLIOSize.Default

        'Normalizes outer sizing intent before layout, init-slot propagation, or resize deltas consume it.
        Public ReadOnly Property SizeIntent As DRAVOLIOSize
            Get
                Return DRAVOLIOSize.Normalize(_sizeIntent)
            End Get
        End Property

        'Stores the typed outer-size contract so layout owners can invalidate slots without smuggling sizing through text or themes.
        Public Function SetSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOControlBase
            If _disposed Then Return Me

            Dim normalizedIntent As DRAVOLIOSize = DRAVOLIOSize.Normalize(sizeIntent)
            ' This compares by reference, so only the identical normalized instance counts as
            ' unchanged.
            If Object.ReferenceEquals(_sizeIntent, normalizedIntent) Then Return Me

            Dim previousIntent As DRAVOLIOSize = _sizeIntent
            _sizeIntent = normalizedIntent
            ' The hook runs before the slot is invalidated and before the layout refresh, so a
            ' slot read inside it still reflects the previous intent.
            OnSizeIntentChanged(previousIntent, normalizedIntent)
            InvalidateLayoutSlotInternal()
            RequestSizeLayoutRefreshInternal("DRAVOLIOControlBase.SetSize")
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOControlBase
            Return SetSize(sizeIntent)
        End Function

        Public Function WithDefaultSize() As DRAVOLIOControlBase
            Return SetSize(DRAVOLIOSize.Default)
        End Function

        Public Function WithCompactSize() As DRAVOLIOControlBase
            Return SetSize(DRAVOLIOSize.Compact)
        End Function

        Public Function WithLargeSize() As DRAVOLIOControlBase
            Return SetSize(DRAVOLIOSize.Large)
        End Function

        Public Function WithFillWidthSize() As DRAVOLIOControlBase
            Return SetSize(DRAVOLIOSize.FillWidth)
        End Function

        Public Function WithHugContentSize() As DRAVOLIOControlBase
            Return SetSize(DRAVOLIOSize.HugContent)
        End Function

        'Gives concrete controls an optional size-contract hook after centralized invalidation has already run.
        Friend Overridable Sub OnSizeIntentChanged(previousIntent As DRAVOLIOSize, nextIntent As DRAVOLIOSize)
        End Sub


        ''' <summary>
        ''' Name defaults to an empty string, never Nothing.
        ''' </summary>
        Public Property Name As String = ""
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If _disposed OrElse _visible = value Then Return
                _visible = value
                ' Visibility changes the slot and requests a size refresh. Focus is dropped before
                ' VisibleChanged fires.
                InvalidateLayoutSlotInternal()
                If Not _visible AndAlso _hasKeyboardFocus Then SetKeyboardFocusInternal(False)
                RaiseVisibleChangedSafe()
                OnVisibleChanged()
                RequestSizeLayoutRefreshInternal("DRAVOLIOControlBase.Visible")
                InvalidateVisual()
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                ' Enabled changes neither the slot nor the size layout, and only redraws. Focus is
                ' dropped before EnabledChanged fires.
                If _disposed OrElse _enabled = value Then Return
                _enabled = value
                If Not _enabled AndAlso _hasKeyboardFocus Then SetKeyboardFocusInternal(False)
                RaiseEnabledChangedSafe()
                OnEnabledChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property BoundsLogical As SKRect
            Get
                Return _boundsL
            End Get
            Friend Set(value As SKRect)
                SetLocalLayoutBoundsInternal(value)
            End Set
        End Property

        'Exposes the read-only layout slot used by layout routing and future diagnostics. Owners still assign through BoundsLogical.
        Friend ReadOnly Property LastLayoutSlotInternal As DRAVOLIOLayoutSlot
            Get
                ' The slot is rebuilt whenever the generation has moved since it was cached.
                If _lastLayoutSlot Is Nothing OrElse _lastLayoutSlotGeneration <> _layoutSlotGeneration Then
                    _lastLayoutSlot = DRAVOLIOLayoutSlotFactory.CreateForControl(Me, _boundsL, ResolveSizeLayoutIntegrationContextInternal(), SizeIntent, 0)
                    _lastLayoutSlotGeneration = _layoutSlotGeneration
                End If
                Return _lastLayoutSlot
            End Get
        End Property

        'Exposes the current slot generation so layout owners can detect rare direct property drift.
        Friend ReadOnly Property LayoutSlotGenerationInternal As Long
            Get
                Return _layoutSlotGeneration
            End Get
        End Property

        'Reads the already-current slot once so resize owners do not repeat generation validation during measure loops.
        Friend Function TryGetCurrentLayoutSlotInternal(ByRef slot As DRAVOLIOLayoutSlot) As Boolean
            slot = Nothing
            ' This never rebuilds. A stale or missing slot returns False with slot set to Nothing.
            If _disposed OrElse _lastLayoutSlot Is Nothing OrElse _lastLayoutSlotGeneration <> _layoutSlotGeneration Then Return False

            slot = _lastLayoutSlot
            Return True
        End Function

        Friend Property ClipBoundsLogicalInternal As SKRect?
            Get
                Return _clipBoundsL
            End Get
            Set(value As SKRect?)
                If _disposed Then Return
                ' Two Nothing values, or two equal rectangles, count as unchanged and skip the
                ' redraw.
                If _clipBoundsL.HasValue = value.HasValue AndAlso (Not value.HasValue OrElse _clipBoundsL.Value.Equals(value.Value)) Then Return
                _clipBoundsL = value
                InvalidateVisual()
            End Set
        End Property

        'Applies already-resolved placement from owner-level layout so visual and clip changes require only one slot build.
        Friend Sub SetLayoutPlacementInternal(boundsLogical As SKRect, clipBoundsLogical As SKRect?)
            SetLayoutPlacementInternal(CreateLayoutSlotForBoundsInternal(boundsLogical), clipBoundsLogical)
        End Sub

        'Applies a pre-resolved layout slot as the owner-validated placement fact for the control.
        Friend Sub SetLayoutPlacementInternal(slot As DRAVOLIOLayoutSlot, clipBoundsLogical As SKRect?)
            If _disposed Then Return
            ' A null slot falls back to one with empty outer bounds, so the control collapses to
            ' an empty rectangle.
            Dim resolvedSlot As DRAVOLIOLayoutSlot = If(
                slot,
                DRAVOLIOLayoutSlotFactory.CreateFallbackForOuterBounds(SKRect.Empty, 0))
            Dim boundsLogical As SKRect = resolvedSlot.OuterBounds
            ' The supplied slot becomes current for the new generation, so the next read does not
            ' rebuild it.
            _layoutSlotGeneration += 1
            _lastLayoutSlot = resolvedSlot
            _lastLayoutSlotGeneration = _layoutSlotGeneration
            ' BoundsChanged and OnBoundsChanged fire only when the outer bounds actually change.
            If Not _boundsL.Equals(boundsLogical) Then
                _boundsL = boundsLogical
                RaiseBoundsChangedSafe()
                OnBoundsChanged()
            End If
            ' The clip is updated here without a redraw. Callers that need one must request it, as
            ' SetLocalLayoutBoundsInternal does.
            If _clipBoundsL.HasValue = clipBoundsLogical.HasValue Then
                If clipBoundsLogical.HasValue AndAlso Not _clipBoundsL.Value.Equals(clipBoundsLogical.Value) Then
                    _clipBoundsL = clipBoundsLogical
                End If
            Else
                _clipBoundsL = clipBoundsLogical
            End If
        End Sub

        'Updates only the control's local assigned outer bounds. Parent pixel-final bounds are applied by the route owner.
        Friend Sub SetLocalLayoutBoundsInternal(boundsLogical As SKRect)
            ' The current clip is kept, so only the outer bounds change. Bounds set while a parent
            ' renders are drawn later in that same pass, so they ask for no further frame.
            SetLayoutPlacementInternal(boundsLogical, _clipBoundsL)
            If s_renderDepth = 0 Then InvalidateVisual()
        End Sub

        'Builds a layout slot for owner routes that need placement before the control property is updated.
        Friend Function CreateLayoutSlotForBoundsInternal(boundsLogical As SKRect) As DRAVOLIOLayoutSlot
            Return DRAVOLIOLayoutSlotFactory.CreateForControl(Me, boundsLogical, ResolveSizeLayoutIntegrationContextInternal(), SizeIntent, 0)
        End Function

        'Exposes default content bounds so Render and child layout use one DRAVOLIO layout semantic.
        Friend Function GetLayoutContentBoundsLogicalInternal() As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(Me, DRAVOLIOLayoutSlotBoundsRole.Content)
        End Function

        'Exposes pixel-first content bounds for Render realization and child layout previews.
        Friend Function GetLayoutContentBoundsPxInternal(dpiScale As Single) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(Me, DRAVOLIOLayoutSlotBoundsRole.Content, dpiScale)
        End Function

        'Exposes the geometry-owned anchor route so open popups align to the visual slot while preserving content fallbacks.
        Friend Function GetLayoutFloatAnchorBoundsPxInternal(dpiScale As Single) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorPixel(Me, dpiScale)
        End Function

        'Resolves the sizing-time integration context once so size-dependent controls do not repeat duplicate host checks.
        Private Function ResolveSizeLayoutIntegrationContextInternal() As DRAVOLIOSizeLayoutIntegrationContext
            Dim ctx As JalriRexContext = Nothing
            Dim dpiScale As Single = 1.0F
            ' With no host, or when reading the host fails, the empty integration context is used.
            If _host IsNot Nothing Then
                Try
                    ctx = _host.TryGetContext()
                    dpiScale = _host.Dpi
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOControlBase.ResolveSizeLayoutIntegrationContext")
                    ctx = Nothing
                    dpiScale = 1.0F
                End Try
            End If

            If ctx Is Nothing Then Return DRAVOLIOSizeLayoutIntegrationContext.Empty
            Return DRAVOLIOSizeLayoutIntegrationGateway.Create(ctx, DRAVOLIORuntimeSizeProfileService.Current, dpiScale, Nothing)
        End Function

        Public ReadOnly Property HasKeyboardFocus As Boolean
            Get
                Return _hasKeyboardFocus
            End Get
        End Property

        Friend ReadOnly Property Host As ThemeHost
            Get
                Return _host
            End Get
        End Property

        Protected ReadOnly Property HasHost As Boolean
            Get
                Return _host IsNot Nothing
            End Get
        End Property

        Protected ReadOnly Property IsAttached As Boolean
            Get
                Return _isAttached
            End Get
        End Property

        Protected ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Friend ReadOnly Property IsDisposedInternal As Boolean
            Get
                Return _disposed
            End Get
        End Property

        'Exposes the direct parent so layout routing can distinguish root owners from child controls.
        Friend ReadOnly Property ParentControlInternal As DRAVOLIOControlBase
            Get
                Return _parentControl
            End Get
        End Property

        'Connects the owning parent only after child registration has accepted the relationship.
        Friend Sub SetParentControlInternal(parent As DRAVOLIOControlBase)
            If _disposed Then Return
            If Object.ReferenceEquals(parent, Me) Then Throw New InvalidOperationException("A control cannot be its own parent.")
            _parentControl = parent
        End Sub
    End Class
End Namespace
