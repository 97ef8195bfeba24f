' A disclosure control with a clickable header strip and a content area below it. Changing the
' expanded state shows or hides every child and reassigns its layout bounds. Each child either
' fills the content rectangle or sits at an offset rectangle stored in _relativeChildBounds.
' SetExpandedInternal is the one path for state changes: it re-places children, requests a size
' layout refresh, repaints and raises ExpandedChanged. Render and IsHeaderHit both build a
' DRAVOLIOExpanderLayoutPlan from pixel bounds to find the header strip, and Render draws shadow,
' surface, header overlay, separator, chevron and title in that order.
Imports System
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Values
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Theming

Namespace ZenleNor.Controls

    ''' <summary>
    ''' DRAVOLIOExpander:
    ''' - Disclosure container with logical layout bounds and single retained child layer.
    ''' - Header toggles expanded state and children become visible/layout-eligible.
    ''' - No parallel section registry, runtime animation clock, or popup/flyout.
    ''' - DRAVOLIOAccordion should be built from Expander header/content disclosure rules.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOExpander
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ' ============================================================
        '  Static: contract
        ' ============================================================
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOExpander))

        Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter = New DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _shadowPainter As DRAVOLIOShadowPainter = New DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Maps a child to its rectangle relative to the content area's top-left corner. Children
        ''' without an entry fill the whole content area. RemoveChild and ClearChildren drop the
        ''' entries.
        ''' </summary>
        Private ReadOnly _relativeChildBounds As Dictionary(Of DRAVOLIOControlBase, SKRect) = New Dictionary(Of DRAVOLIOControlBase, SKRect)()

        ' ============================================================
        '  State
        ' ============================================================
        Private _title As String = String.Empty
        ''' <summary>
        ''' Starts True, so a new expander shows its children. Create overrides it by writing this
        ''' field directly, so no ExpandedChanged is raised.
        ''' </summary>
        Private _isExpanded As Boolean = True
        ''' <summary>
        ''' Hover and press refer only to the header strip. They feed ResolveInteractionState, which
        ''' picks the header overlay.
        ''' </summary>
        Private _hoverHeader As Boolean
        Private _pressedHeader As Boolean
        Private _disposedLocal As Boolean
        Private _lastLayoutPlan As DRAVOLIOExpanderLayoutPlan

        ' ============================================================
        '  Events
        ' ============================================================
        Public Event ExpandedChanged As EventHandler

        ' ============================================================
        '  Ctor
        ' ============================================================
        Public Sub New()
        End Sub

        Public Sub New(title As String)
            Me.New()
            ' The title is normalized here the same way as in the Title setter, so both paths
            ' store the same form.
            _title = DRAVOLIOExpanderDisclosurePolicy.NormalizeTitle(title)
        End Sub

        Public Shared Function Create(Optional title As String = Nothing, Optional expanded As Boolean = True) As DRAVOLIOExpander
            ' The With initializer bypasses SetExpandedInternal, so no event is raised and no
            ' child placement runs; a new instance has no children yet anyway.
            Return New DRAVOLIOExpander(title) With {
                ._isExpanded = expanded
            }
        End Function

        Friend Shared Function [Default]() As DRAVOLIOExpander
            Return Create(Nothing, True)
        End Function

        ' ============================================================
        '  Public API
        ' ============================================================
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOExpanderDisclosurePolicy.NormalizeTitle(value)
                ' The ordinal comparison uses the normalized value, so assigning text that
                ' normalizes to the current title raises no TextChanged and causes no relayout.
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return

                _title = normalized
                RaiseTextChanged()
                ' The title width feeds MeasureIntrinsicSize, so a title change needs a size
                ' layout refresh, not only a repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOExpander.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set(value As Boolean)
                ' Every public way to change the state passes raiseChanged True. Assigning the
                ' current value is a no-op and raises no event.
                SetExpandedInternal(value, True)
            End Set
        End Property

        Public Sub Expand()
            SetExpandedInternal(True, True)
        End Sub

        Public Sub Collapse()
            SetExpandedInternal(False, True)
        End Sub

        Public Sub Toggle()
            SetExpandedInternal(Not _isExpanded, True)
        End Sub

        Public Function WithTitle(value As String) As DRAVOLIOExpander
            Title = value
            Return Me
        End Function

        Public Function WithExpanded(value As Boolean) As DRAVOLIOExpander
            IsExpanded = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOExpander
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Fluent wrappers return Me so calls can be chained while building a tree.
        ''' </summary>
        Public Function Add(control As DRAVOLIOControlBase) As DRAVOLIOExpander
            AddChild(control)
            Return Me
        End Function

        Public Function Add(control As DRAVOLIOControlBase, relativeContentBounds As SKRect) As DRAVOLIOExpander
            AddChild(control, relativeContentBounds)
            Return Me
        End Function

        Public Function Remove(control As DRAVOLIOControlBase) As DRAVOLIOExpander
            RemoveChild(control)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOExpander
            ClearChildren()
            Return Me
        End Function

        ' ============================================================
        '  Internal API for future composite parents such as DRAVOLIOAccordion
        ' ============================================================
        Friend ReadOnly Property Controls As ControlsLayer
            Get
                Return ChildLayerInternal
            End Get
        End Property

        Friend Sub AddChild(child As DRAVOLIOControlBase)
            ' Unlike RemoveChild, adding Nothing throws.
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))

            ChildLayerInternal.Add(child)
            ' The child is placed immediately, so a child added to a collapsed expander is hidden
            ' and gets empty bounds right away.
            ApplyChildVisibilityAndBounds(child)
            InvalidateVisual()
        End Sub

        Friend Sub AddChild(child As DRAVOLIOControlBase, relativeContentBounds As SKRect)
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            ' The offset is stored before the child joins the layer, so the first placement
            ' already uses it. An existing entry for the same child is overwritten.
            _relativeChildBounds(child) = DRAVOLIOExpanderDisclosurePolicy.NormalizeRelativeBounds(relativeContentBounds)
            ChildLayerInternal.Add(child)
            ApplyChildVisibilityAndBounds(child)
            InvalidateVisual()
        End Sub

        Friend Sub RemoveChild(child As DRAVOLIOControlBase)
            ' Removing Nothing is silently ignored, unlike AddChild.
            If child Is Nothing Then Return

            If HasChildLayerInternal() Then
                ChildLayerInternal.Remove(child)
            End If

            ' The offset is dropped even when no layer exists. A child that is added again without
            ' bounds therefore fills the content area.
            _relativeChildBounds.Remove(child)
            InvalidateVisual()
        End Sub

        Friend Sub ClearChildren()
            If HasChildLayerInternal() Then
                ChildLayerInternal.Clear()
            End If
            _relativeChildBounds.Clear()
            InvalidateVisual()
        End Sub

        Friend Function GetContentBoundsLogical() As SKRect
            ' Collapsed returns Empty, and ApplyChildVisibilityAndBounds treats Empty as no room
            ' for children.
            If Not _isExpanded Then Return SKRect.Empty

            Dim retainedBeforeParentPlacement As SKRect = GetLayoutContentBoundsLogicalInternal()
            ' The content rectangle retained by the layout system wins when it exceeds 1 DIP in
            ' both directions. Otherwise it is derived below from BoundsLogical and a logical
            ' plan.
            If retainedBeforeParentPlacement.Width > 1.0F AndAlso retainedBeforeParentPlacement.Height > 1.0F Then
                Return retainedBeforeParentPlacement
            End If

            Dim localBounds As SKRect = BoundsLogical
            If localBounds.Width <= 1.0F OrElse localBounds.Height <= 1.0F Then Return SKRect.Empty

            Dim plan As DRAVOLIOExpanderLayoutPlan = DRAVOLIOExpanderLayoutPlan.CreateForLogical(New SKSize(localBounds.Width, localBounds.Height), SizeIntent)
            ' The content rectangle is the local bounds minus the header and the paddings. With
            ' local bounds (0,0,300,200), a header of 40 and all paddings 12, the result is
            ' (12,64,288,188).
            Dim contentBounds As New SKRect(
                localBounds.Left + plan.PaddingLeftDip,
                localBounds.Top + plan.HeaderHeightDip + plan.PaddingTopDip,
                localBounds.Right - plan.PaddingRightDip,
                localBounds.Bottom - plan.PaddingBottomDip)
            ' On short controls the header and paddings can use up all the height. Returning Empty
            ' then gives the children empty bounds.
            If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then Return SKRect.Empty
            Return contentBounds
        End Function

        Friend Sub SetChildBoundsInContent(child As DRAVOLIOControlBase, relativeContentBounds As SKRect)
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            ' This replaces any stored offset and re-places the child at once. Unlike AddChild, it
            ' does not call InvalidateVisual.
            _relativeChildBounds(child) = DRAVOLIOExpanderDisclosurePolicy.NormalizeRelativeBounds(relativeContentBounds)
            ApplyChildVisibilityAndBounds(child)
        End Sub

        Protected Overrides Sub OnBoundsChanged()
            MyBase.OnBoundsChanged()
            ' Child bounds derive from the expander's own bounds, so every move or resize
            ' re-places all children.
            ApplyAllChildPlacements()
        End Sub

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' The preferred and minimum sizes both run a full intrinsic measure. CreateSizeContext
            ' falls back to a default context when the layout context is Nothing.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim titleMeasure As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
                sizeContext.IntegrationContext,
                ResolveTitleForMeasure(),
                DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
                Single.PositiveInfinity,
                False)
            ' The width is a fixed 42 DIP lead, plus the measured title width, plus the right
            ' header padding, never below MinWidthDip. With a 100 DIP title and 12 DIP padding
            ' this gives 154 unless MinWidthDip is larger.
            Dim widthDip As Single = Math.Max(ExpanderTokens.MinWidthDip, 42.0F + titleMeasure.Size.Width + ExpanderTokens.HeaderPaddingRightDip)
            ' The height comes from tokens only, so children never enlarge the measured height.
            Dim heightDip As Single = If(_isExpanded, ExpanderTokens.DefaultExpandedHeightDip, ExpanderTokens.HeaderHeightDip)
            Dim desiredSize As New SKSize(widthDip, heightDip)
            ' The minimum height is the header alone, even when expanded.
            Dim minSize As New SKSize(ExpanderTokens.MinWidthDip, ExpanderTokens.HeaderHeightDip)
            ' The top inset is a literal 54 rather than HeaderHeightDip plus PaddingTopDip, so
            ' changing those tokens does not move this inset.
            Dim inset As New DRAVOLIOLayoutInset(ExpanderTokens.PaddingLeftDip, 54.0F, ExpanderTokens.PaddingRightDip, ExpanderTokens.PaddingBottomDip)
            Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                DRAVOLIOSize.Normalize(intent),
                sizeContext,
                True,
                _isExpanded,
                inset,
                DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        ' ============================================================
        '  Render
        ' ============================================================
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Drawing is skipped for a missing canvas or context, and for bounds that are not
            ' wider and taller than 1 pixel.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _contract.AssertConsumable()

            ' The plan is rebuilt every frame from the current pixel bounds, so it follows DPI and
            ' size changes.
            Dim plan As DRAVOLIOExpanderLayoutPlan = DRAVOLIOExpanderLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
            If plan Is Nothing Then Return
            _lastLayoutPlan = plan

            Dim dpi As Single = plan.Dpi
            ' The surface is snapped to the pixel grid for crisp edges. Snapping can shrink it, so
            ' the size check is repeated.
            Dim surfaceBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If surfaceBounds.Width <= 1.0F OrElse surfaceBounds.Height <= 1.0F Then Return

            ' The shadow is drawn only while enabled, so a disabled expander renders flat.
            If Me.Enabled Then
                _shadowPainter.DrawLayeredShadow(canvas, surfaceBounds, _contract, dpi, ctx.SurfaceTheme)
            End If

            Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, surfaceBounds, dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)

            ' When the group-box surface gateway reports that it did not draw, the acrylic
            ' primitive paints the surface instead.
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawGroupBoxSurface(
                canvas,
                ctx,
                surfaceBounds,
                "auto",
                dpi,
                radiusPx,
                1.0F,
                4,
                3,
                DRAVOLIOSurfaceFrameStrength.Level3) Then

                _primitives.DrawAcrylicSurface(canvas, ctx, surfaceBounds, dpi, _contract)
            End If
            ' The header overlay goes on top of the surface but under the separator, chevron and
            ' title, so those stay readable over a hover or press highlight.
            DrawHeaderInteraction(canvas, ctx, surfaceBounds, plan)

            DrawSeparator(canvas, ctx, surfaceBounds, plan)
            DrawDisclosureGlyph(canvas, ctx, ResolveHeaderBoundsPx(surfaceBounds, dpi, plan), plan)
            DrawTitle(canvas, ctx, ResolveHeaderBoundsPx(surfaceBounds, dpi, plan), plan)
        End Sub

        Private Sub DrawHeaderInteraction(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, plan As DRAVOLIOExpanderLayoutPlan)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.Theme Is Nothing Then Return

            Dim state As MelneZaState = ResolveInteractionState()
            ' The idle Enabled state draws no overlay. Disabled still reaches MelneZaResolver, and
            ' it is drawn if that spec enables a fill or ring.
            If state = MelneZaState.Enabled OrElse plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            Dim headerBoundsPx As SKRect = ResolveHeaderBoundsPx(bounds, dpi, plan)
            If headerBoundsPx.Width <= 1.0F OrElse headerBoundsPx.Height <= 1.0F Then Return

            Dim overlay As DRAVOLIOVisualInteractionOverlaySpec = MelneZaResolver.Build(_contract, state, ctx.Theme, DRAVOLIOVisualInteractionIntent.Normal)
            If overlay.FillEnabled OrElse overlay.RingEnabled Then
                DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, headerBoundsPx, _contract, overlay, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            End If
        End Sub

        Private Sub DrawSeparator(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, plan As DRAVOLIOExpanderLayoutPlan)
            ' The separator is drawn only when expanded, because a collapsed expander shows only
            ' its header.
            If canvas Is Nothing OrElse Not _isExpanded OrElse plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            ' The line sits at the header's bottom edge and is snapped to the pixel grid.
            Dim separatorY As Single = PixelSnap.Snap(bounds.Top + plan.HeaderHeightPx, dpi)
            Dim leftX As Single = bounds.Left + plan.SeparatorInsetPx
            Dim rightX As Single = bounds.Right - plan.SeparatorInsetPx
            ' If the two insets meet or cross, no line is drawn.
            If rightX <= leftX Then Return

            Dim separatorColor As SKColor = ResolveSeparatorColor(ctx)
            Using separatorPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = plan.SeparatorStrokePx,
                .Color = separatorColor
            }
                canvas.DrawLine(leftX, separatorY, rightX, separatorY, separatorPaint)
            End Using
        End Sub

        Private Sub DrawTitle(canvas As SKCanvas, ctx As JalriRexContext, header As SKRect, plan As DRAVOLIOExpanderLayoutPlan)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            Dim rightToLeft As Boolean = DRAVOLIOExpanderDisclosurePolicy.ResolveRightToLeft()
            Dim titleBounds As SKRect
            ' Right-to-left mirrors the layout: the chevron slot and gap are reserved on the
            ' right, and the text is right-aligned. In left-to-right with header 0..200, left
            ' padding 12, slot 16, gap 8 and right padding 12, the title spans 36 to 188.
            If rightToLeft Then
                titleBounds = New SKRect(
                    header.Left + plan.HeaderPaddingLeftPx,
                    header.Top,
                    header.Right - (plan.HeaderPaddingRightPx + plan.GlyphSlotPx + plan.GlyphTextGapPx),
                    header.Bottom)
            Else
                titleBounds = New SKRect(
                    header.Left + (plan.HeaderPaddingLeftPx + plan.GlyphSlotPx + plan.GlyphTextGapPx),
                    header.Top,
                    header.Right - plan.HeaderPaddingRightPx,
                    header.Bottom)
            End If
            ' The title is skipped when the glyph slot and paddings leave 1 pixel or less.
            If titleBounds.Width <= 1.0F OrElse titleBounds.Height <= 1.0F Then Return

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                ResolveTitleForRender(),
                titleBounds,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
                ResolveTitleColor(ctx),
                If(rightToLeft, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                False,
                New SKColor(),
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                New SKColor(),
                New SKColor())
        End Sub

        Private Sub DrawDisclosureGlyph(canvas As SKCanvas, ctx As JalriRexContext, header As SKRect, plan As DRAVOLIOExpanderLayoutPlan)
            If canvas Is Nothing OrElse plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            Dim glyphSize As Single = plan.GlyphSizePx
            Dim rightToLeft As Boolean = DRAVOLIOExpanderDisclosurePolicy.ResolveRightToLeft()
            ' The chevron is centred in its slot on the leading side, which is the left side in
            ' left-to-right and the right side in right-to-left.
            Dim cx As Single = If(rightToLeft,
                header.Right - (plan.HeaderPaddingRightPx + plan.GlyphSlotPx * 0.5F),
                header.Left + (plan.HeaderPaddingLeftPx + plan.GlyphSlotPx * 0.5F))
            Dim cy As Single = header.MidY
            ' The arm is half the glyph size, so the chevron fits a glyphSize square.
            Dim arm As Single = glyphSize * 0.5F
            Dim glyphColor As SKColor = ResolveGlyphColor(ctx)

            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = plan.GlyphStrokePx,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round,
                .Color = glyphColor
            }
                Using path As New SKPath()
                    ' Expanded draws a down chevron whose tips sit 0.35 arm above centre and whose
                    ' apex sits 0.35 arm below it. Collapsed draws a right chevron spanning the
                    ' full 2 arms vertically, with its point 0.45 arm right of centre.
                    If _isExpanded Then
                        ' Chevron down
                        path.MoveTo(cx - arm, cy - arm * 0.35F)
                        path.LineTo(cx, cy + arm * 0.35F)
                        path.LineTo(cx + arm, cy - arm * 0.35F)
                    Else
                        ' Chevron right
                        path.MoveTo(cx - arm * 0.25F, cy - arm)
                        path.LineTo(cx + arm * 0.45F, cy)
                        path.LineTo(cx - arm * 0.25F, cy + arm)
                    End If
                    canvas.DrawPath(path, p)
                End Using
            End Using
        End Sub

        ' ============================================================
        '  Interaction
        ' ============================================================
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim hovered As Boolean = IsHeaderHit(ctx, ptPx)
            ' It repaints only when the pointer crosses the header edge, not on every move inside
            ' it.
            If hovered = _hoverHeader Then Return
            _hoverHeader = hovered
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' A press starts only from the left button inside the header of an enabled expander.
            ' Returning True claims the event, and focus is requested so keyboard toggling works
            ' afterward.
            If Not Me.Enabled Then Return False
            If button <> CInt(MouseButtons.Left) Then Return False
            If Not IsHeaderHit(ctx, ptPx) Then Return False

            RequestFocus()
            _pressedHeader = True
            _hoverHeader = True
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only a release that follows a header press is handled. It toggles only if the
            ' pointer is still over the header, so dragging off before release cancels the click.
            If Not _pressedHeader Then Return False

            Dim hit As Boolean = IsHeaderHit(ctx, ptPx)
            _pressedHeader = False
            _hoverHeader = hit
            If hit Then Toggle()
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' Leaving repaints only when a hover or press actually needs clearing.
            If Not (_hoverHeader OrElse _pressedHeader) Then Return
            _hoverHeader = False
            _pressedHeader = False
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ' Cancel clears both flags and repaints unconditionally.
            _hoverHeader = False
            _pressedHeader = False
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If Not Me.Enabled Then Return False

            ' The disclosure policy maps keys to a target state and takes right-to-left into
            ' account. Unmapped keys return Nothing, and False lets them continue elsewhere.
            Dim requestedState As Boolean? = DRAVOLIOExpanderDisclosurePolicy.ResolveKeyboardExpandedState(keyCode, _isExpanded, DRAVOLIOExpanderDisclosurePolicy.ResolveRightToLeft())
            If Not requestedState.HasValue Then Return False

            SetExpandedInternal(requestedState.Value, True)
            Return True
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function HitTest(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            ' The header is always hit-testable. When expanded, the whole hit area is claimed so
            ' the content region and its children receive the pointer; when collapsed, everything
            ' below the header is transparent to hits.
            If IsHeaderHit(ctx, ptPx) Then Return True
            If Not _isExpanded Then Return False

            ' Keep child controls interactive when expanded.
            Dim bounds As SKRect = GetPixelHitBounds(ctx)
            Return bounds.Contains(ptPx.X, ptPx.Y)
        End Function

        ' ============================================================
        '  Internals
        ' ============================================================
        Private Sub SetExpandedInternal(value As Boolean, raiseChanged As Boolean)
            ' The early return avoids duplicate events, layout refreshes and repaints when the
            ' state does not change.
            If _isExpanded = value Then Return
            _isExpanded = value
            ' Clearing the press means a state change made during a press, such as from the
            ' keyboard, is not followed by a second toggle on mouse-up.
            _pressedHeader = False
            ' Children are re-placed before the layout refresh and the event, so handlers already
            ' see children visible or hidden to match the new state.
            ApplyAllChildPlacements()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOExpander.IsExpanded")
            InvalidateVisual()
            If raiseChanged Then RaiseExpandedChangedSafe()
        End Sub

        Private Sub RaiseExpandedChangedSafe()
            ' Exceptions from subscribers are routed to diagnostics and swallowed, so a failing
            ' handler cannot undo or interrupt a state change that has already been applied.
            Try
                RaiseEvent ExpandedChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOExpander.ExpandedChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaiseExpandedChangedSafe))
            End Try
        End Sub

        Private Function ResolveInteractionState() As MelneZaState
            ' Priority runs disabled, then pressed, then keyboard focus, then hover. A pressed
            ' header that also has focus therefore shows the pressed overlay.
            If Not Me.Enabled Then Return MelneZaState.Disabled
            If _pressedHeader Then Return MelneZaState.Pressed
            If HasKeyboardFocus Then Return MelneZaState.Focused
            If _hoverHeader Then Return MelneZaState.Hovered
            Return MelneZaState.Enabled
        End Function

        Private Function IsHeaderHit(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then Return False
            Dim bounds As SKRect = GetPixelHitBounds(ctx)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return False

            ' The plan is rebuilt from the hit bounds, as in Render. If no plan results, the
            ' header comes from the disclosure policy using a sanitized DPI.
            Dim plan As DRAVOLIOExpanderLayoutPlan = DRAVOLIOExpanderLayoutPlan.Create(ctx, bounds, SizeIntent)
            Dim dpi As Single = If(plan Is Nothing, PixelSnap.SafeDpi(ctx.Dpi), plan.Dpi)
            Dim headerBounds As SKRect = ResolveHeaderBoundsPx(bounds, dpi, plan)
            Return headerBounds.Contains(ptPx.X, ptPx.Y)
        End Function

        Private Shared Function ResolveHeaderBoundsPx(bounds As SKRect, dpi As Single, plan As DRAVOLIOExpanderLayoutPlan) As SKRect
            If plan IsNot Nothing Then
                ' The header's bottom is clamped to the bounds, so on a control shorter than the
                ' header the strip covers only the control.
                Return New SKRect(bounds.Left, bounds.Top, bounds.Right, Math.Min(bounds.Bottom, bounds.Top + plan.HeaderHeightPx))
            End If

            Return DRAVOLIOExpanderDisclosurePolicy.ResolveHeaderBoundsPx(bounds, dpi)
        End Function

        Private Sub ApplyAllChildPlacements()
            If Not HasChildLayerInternal() Then Return

            For Each child As DRAVOLIOControlBase In ChildLayerInternal.GetSnapshot()
                ' Nothing entries in the snapshot are skipped.
                If child IsNot Nothing Then ApplyChildVisibilityAndBounds(child)
            Next
        End Sub

        Private Sub ApplyChildVisibilityAndBounds(child As DRAVOLIOControlBase)
            If child Is Nothing Then Return

            ' Visibility always follows the expanded state, whatever bounds the child gets
            ' afterward.
            child.Visible = _isExpanded

            If Not _isExpanded Then
                ' Collapsed children also get empty layout bounds, so they occupy no space while
                ' hidden.
                child.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return
            End If

            Dim contentBounds As SKRect = GetContentBoundsLogical()
            If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then
                child.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return
            End If

            Dim relativeBounds As SKRect = SKRect.Empty
            If Not _relativeChildBounds.TryGetValue(child, relativeBounds) Then
                ' A child without a stored offset fills the whole content area.
                child.SetLocalLayoutBoundsInternal(contentBounds)
                Return
            End If

            ' The offset is shifted by the content origin and is not clipped to it. Content at
            ' (12,64) with offset (0,0,100,30) gives (12,64,112,94).
            child.SetLocalLayoutBoundsInternal(New SKRect(contentBounds.Left + relativeBounds.Left, contentBounds.Top + relativeBounds.Top, contentBounds.Left + relativeBounds.Right, contentBounds.Top + relativeBounds.Bottom))
        End Sub

        Friend Function CreateExpanderReadinessManifest() As DRAVOLIOExpanderReadinessManifest
            Return DRAVOLIOExpanderReadinessManifest.CreateCurrent()
        End Function

        Private Function ResolveTitleForRender() As String
            Return DRAVOLIOExpanderDisclosurePolicy.ResolveRenderTitle(_title)
        End Function

        Private Function ResolveTitleForMeasure() As String
            ' Measure uses the same string as render, so the measured width matches the drawn
            ' title.
            Return ResolveTitleForRender()
        End Function

        Private Shared Function ResolveTitleColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                ' The title uses the theme's primary text colour when available, otherwise the
                ' static primary colour, with TitleTextAlpha applied either way.
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(ExpanderTokens.TitleTextAlpha)
            End If
            Return Values.Color.Text.Primary.WithAlpha(ExpanderTokens.TitleTextAlpha)
        End Function

        Private Shared Function ResolveGlyphColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(ExpanderTokens.GlyphAlpha)
            End If
            Return Values.Color.Text.Secondary.WithAlpha(ExpanderTokens.GlyphAlpha)
        End Function

        Private Shared Function ResolveSeparatorColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(ExpanderTokens.SeparatorAlpha)
            End If
            Return Values.Color.Text.Secondary.WithAlpha(ExpanderTokens.SeparatorAlpha)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' This flag makes repeated Dispose calls no-ops.
            If _disposedLocal Then Return
            _disposedLocal = True

            If disposing Then
                ' The painters are released only on explicit disposal. Cleanup exceptions are
                ' swallowed so MyBase.Dispose still runs.
                Try
                    _primitives.Dispose()
                    _shadowPainter.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
