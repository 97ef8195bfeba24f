' Renders a horizontal determinate progress bar that holds a normalized minimum/maximum/value
' range, a visual state and an optional child label placed on one of its sides or over the track.
' Public setters and chainable With* methods all funnel into the property setters, which normalize
' through DRAVOLIOProgressBarValuePolicy, skip no-op changes, and then rearrange the label and
' invalidate. Layout splits the control's logical bounds into a label rectangle and a progress
' slot, and a contained frame may further inset the slot into a track. Sizing comes from
' per-size-mode width and track-height tables combined with label and frame extras. Render
' converts the slot to pixels and hands every visual field to a private renderer that this control
' owns and disposes.
Imports System
Imports System.ComponentModel
Imports ZenleNor.Architecture
Imports ZenleNor.Components
Imports ZenleNor.Composition
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Canonical determinate-progress family root: horizontal, label-supporting, recommended-sized progress indicator.
    ''' DRAVOLIOProgressBar owns normalized range/value/state semantics, one optional internal DRAVOLIOLabel child, and deterministic
    ''' first-layout arrangement.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOProgressBar
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once per type, when the class is first used. If resolution throws, the
        ''' exception surfaces as a TypeInitializationException, and every later use of
        ''' DRAVOLIOProgressBar fails the same way.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOProgressBar))

        ''' <summary>
        ''' Owned exclusively by this control: it receives every draw call from Render and is
        ''' disposed in Dispose, so it must not be shared with another bar.
        ''' </summary>
        Private ReadOnly _renderer As New ProgressBarRenderer()

        ''' <summary>
        ''' The initial 0 to 100 range matches the fallbacks that SetRange, Minimum and Maximum pass
        ''' to NormalizeRangeEndpoint, so a fresh bar and one reset from invalid endpoints agree.
        ''' </summary>
        Private _minimum As Double = 0.0R
        Private _maximum As Double = 100.0R
        Private _value As Double = 0.0R
        Private _visualState As DRAVOLIOProgressBarState = DRAVOLIOProgressBarState.Normal

        ''' <summary>
        ''' The single label child; while set, it is registered as a child and its TextChanged event
        ''' drives a relayout through OnLabelContentChanged.
        ''' </summary>
        Private _label As DRAVOLIOLabel
        ''' <summary>
        ''' Placement is kept even while no label is attached; ResolveActiveLabelPlacement treats it
        ''' as None until a label exists.
        ''' </summary>
        Private _labelPlacement As DRAVOLIOProgressBarLabelPlacement = DRAVOLIOProgressBarLabelPlacement.None
        Private _labelGap As Single = Values.ProgressBarTokens.LabelGap
        ''' <summary>
        ''' Zero means "no explicit extent": ResolveLabelExtent then falls back to the block or side
        ''' token for the placement.
        ''' </summary>
        Private _labelExtent As Single = 0.0F
        ''' <summary>
        ''' When True, every ArrangeLabel also rewrites the label's horizontal and vertical
        ''' alignment to suit the placement, overwriting alignment set directly on the label.
        ''' </summary>
        Private _autoArrangeLabelAlignment As Boolean = True
        Private _sizeMode As DRAVOLIOProgressBarSize = DRAVOLIOProgressBarSize.Default
        Private _frameMode As DRAVOLIOProgressBarFrameMode = DRAVOLIOProgressBarFrameMode.None
        Private _containerSurfaceMaterialKey As String = "surface.material.platform-default"
        Private _containerBorderStrength As DRAVOLIOSurfaceStrength = DRAVOLIOSurfaceStrength.ThemeDefault
        Private _containerSurfaceStrength As DRAVOLIOSurfaceStrength = DRAVOLIOSurfaceStrength.ThemeDefault

        ''' <summary>
        ''' Raised by the Value setter on any real change and by range changes that move the stored
        ''' value; it is not raised for state, label or layout changes.
        ''' </summary>
        Public Event ValueChanged As EventHandler

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Both endpoints are normalized first, with 0 and 100 as fallbacks, before NormalizeRange
        ''' reconciles them with the current value. The event fires only if that reconciliation
        ''' moved the value, but the bar is invalidated regardless, because the fraction can change
        ''' even when the value does not.
        ''' </summary>
        Public Sub SetRange(min As Double, max As Double)
            _minimum = NormalizeRangeEndpoint(min, 0.0R)
            _maximum = NormalizeRangeEndpoint(max, 100.0R)
            If NormalizeRange() Then
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The policy converts the percentage into an absolute value inside the current range;
        ''' assigning through Value then applies value normalization and change notification.
        ''' </summary>
        Public Sub SetPercent(percent As Double)
            Value = DRAVOLIOProgressBarValuePolicy.ResolveValueFromPercent(_minimum, _maximum, percent)
        End Sub

        ''' <summary>
        ''' Goes through the Value setter, so the result is normalized against the range and
        ''' ValueChanged fires only when the stored value actually moves.
        ''' </summary>
        Public Sub Increment(Optional stepValue As Double = 1.0R)
            Value += stepValue
        End Sub

        Public Sub Reset()
            Value = _minimum
        End Sub

        Public Sub Complete()
            Value = _maximum
        End Sub

        Public Sub SetState(state As DRAVOLIOProgressBarState)
            VisualState = state
        End Sub

        ''' <summary>
        ''' Lets code outside the class force a label relayout and repaint after changing something
        ''' the bar cannot observe, such as label properties other than its text.
        ''' </summary>
        Friend Sub RefreshLabelLayout()
            ArrangeLabel()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Computed on each read from the stored range and value, so it is always consistent with
        ''' Minimum, Maximum and Value without any cached state.
        ''' </summary>
        Public ReadOnly Property ProgressFraction As Single
            Get
                Return ResolveProgressFraction(_minimum, _maximum, _value)
            End Get
        End Property

        ''' <summary>
        ''' The rectangle the track occupies: the control bounds minus the label area and gap, then
        ''' inset by container padding when the frame is ContainedField.
        ''' </summary>
        Friend ReadOnly Property ProgressBoundsLogical As SKRect
            Get
                Return ResolveTrackBoundsLogical(ResolveProgressSlotBoundsLogical(BoundsLogical))
            End Get
        End Property

        ''' <summary>
        ''' Depends only on size mode, the active label placement and frame mode; it uses the token
        ''' gap and extents rather than this instance's LabelGap or LabelExtent, and ignores current
        ''' bounds.
        ''' </summary>
        Friend ReadOnly Property RecommendedSize As SKSize
            Get
                Return ResolveRecommendedSize(_sizeMode, ResolveActiveLabelPlacement(), _frameMode)
            End Get
        End Property

        Public Shared Function Create() As DRAVOLIOProgressBar
            Return New DRAVOLIOProgressBar()
        End Function

        ''' <summary>
        ''' Builds a bar with explicit defaults and immediately sizes its bounds to the Default
        ''' recommended size at the current origin, so it is ready to draw without a layout pass.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOProgressBar
            Return Create() _
                .WithRange(0.0R, 100.0R) _
                .WithValue(0.0R) _
                .Normal() _
                .WithSizeMode(DRAVOLIOProgressBarSize.Default) _
                .WithRecommendedSize(DRAVOLIOProgressBarSize.Default, 0.0F)
        End Function

        ''' <summary>
        ''' Static counterpart of RecommendedSize for callers without an instance; each argument is
        ''' normalized first, so out-of-range enum values still produce a size.
        ''' </summary>
        Friend Shared Function GetRecommendedSize(
            Optional sizeMode As DRAVOLIOProgressBarSize = DRAVOLIOProgressBarSize.Default,
            Optional labelPlacement As DRAVOLIOProgressBarLabelPlacement = DRAVOLIOProgressBarLabelPlacement.None,
            Optional frameMode As DRAVOLIOProgressBarFrameMode = DRAVOLIOProgressBarFrameMode.None) As SKSize

            Return ResolveRecommendedSize(
                NormalizeSizeMode(sizeMode),
                NormalizeLabelPlacement(labelPlacement),
                NormalizeFrameMode(frameMode))
        End Function

        ''' <summary>
        ''' Bounds are stored before ArrangeLabel runs because the label rectangle is derived from
        ''' BoundsLogical.
        ''' </summary>
        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOProgressBar
            SetLocalLayoutBoundsInternal(bounds)
            ArrangeLabel()
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOProgressBar
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' Negative width or height is clamped to zero, so the rectangle never inverts; for example
        ''' width -10 at x 5 gives Left 5 and Right 5.
        ''' </summary>
        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOProgressBar
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
            ArrangeLabel()
            Return Me
        End Function

        Public Function WithRange(min As Double, max As Double) As DRAVOLIOProgressBar
            SetRange(min, max)
            Return Me
        End Function

        Public Function WithValue(value As Double) As DRAVOLIOProgressBar
            Me.Value = value
            Return Me
        End Function

        Public Function WithPercent(percent As Double) As DRAVOLIOProgressBar
            SetPercent(percent)
            Return Me
        End Function

        Public Function WithState(state As DRAVOLIOProgressBarState) As DRAVOLIOProgressBar
            VisualState = state
            Return Me
        End Function

        ''' <summary>
        ''' Placement defaults to Top; setting Label first means the LabelPlacement setter's
        ''' ArrangeLabel already sees the new label.
        ''' </summary>
        Public Function WithLabel(label As DRAVOLIOLabel, Optional placement As DRAVOLIOProgressBarLabelPlacement = DRAVOLIOProgressBarLabelPlacement.Top) As DRAVOLIOProgressBar
            Me.Label = label
            LabelPlacement = placement
            Return Me
        End Function

        ''' <summary>
        ''' Clearing the label unregisters it and detaches its TextChanged handler through the Label
        ''' setter before placement is reset.
        ''' </summary>
        Public Function WithoutLabel() As DRAVOLIOProgressBar
            Label = Nothing
            LabelPlacement = DRAVOLIOProgressBarLabelPlacement.None
            Return Me
        End Function

        Public Function WithLabelPlacement(placement As DRAVOLIOProgressBarLabelPlacement) As DRAVOLIOProgressBar
            LabelPlacement = placement
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithLabelGap(gap As Single) As DRAVOLIOProgressBar
            LabelGap = gap
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithLabelExtent(extent As Single) As DRAVOLIOProgressBar
            LabelExtent = extent
            Return Me
        End Function

        Public Function WithAutoArrangeLabelAlignment(value As Boolean) As DRAVOLIOProgressBar
            AutoArrangeLabelAlignment = value
            Return Me
        End Function

        ''' <summary>
        ''' The intent is normalized once and used for both SetSize and the size-mode mapping, so
        ''' the base size intent and SizeMode are set from the same value.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOProgressBar
            Dim normalizedIntent = DRAVOLIOSize.Normalize(sizeIntent)
            SetSize(normalizedIntent)
            SizeMode = MapSizeIntentToProgressBarSize(normalizedIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Keeps SizeMode in step whenever the base class reports a new size intent; the base
        ''' handler runs first so its own state is updated before the mapping.
        ''' </summary>
        Friend Overrides Sub OnSizeIntentChanged(previousIntent As DRAVOLIOSize, nextIntent As DRAVOLIOSize)
            MyBase.OnSizeIntentChanged(previousIntent, nextIntent)
            SizeMode = MapSizeIntentToProgressBarSize(nextIntent)
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithSizeMode(sizeMode As DRAVOLIOProgressBarSize) As DRAVOLIOProgressBar
            Me.SizeMode = sizeMode
            Return Me
        End Function

        Public Function WithFrameMode(frameMode As DRAVOLIOProgressBarFrameMode) As DRAVOLIOProgressBar
            Me.FrameMode = frameMode
            Return Me
        End Function

        ''' <summary>
        ''' ContainedField adds 8 logical units to the minimum track extents and enables container
        ''' padding around the track.
        ''' </summary>
        Public Function WithContainedField() As DRAVOLIOProgressBar
            Return WithFrameMode(DRAVOLIOProgressBarFrameMode.ContainedField)
        End Function

        Public Function WithoutFrame() As DRAVOLIOProgressBar
            Return WithFrameMode(DRAVOLIOProgressBarFrameMode.None)
        End Function

        ''' <summary>
        ''' The key is normalized, and it is compared case-insensitively in the setter, so changing
        ''' only letter case does not trigger a repaint.
        ''' </summary>
        Public Function WithContainerSurfaceMaterial(materialKey As String) As DRAVOLIOProgressBar
            ContainerSurfaceMaterialKey = materialKey
            Return Me
        End Function

        Public Function WithContainerStrengths(border As DRAVOLIOSurfaceStrength, surface As DRAVOLIOSurfaceStrength) As DRAVOLIOProgressBar
            ContainerBorderStrength = border
            ContainerSurfaceStrength = surface
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function ApplyRecommendedSize(Optional widthOverride As Single = 0.0F) As DRAVOLIOProgressBar
            Dim recommended = RecommendedSize
            Dim width = If(widthOverride > 0.0F, widthOverride, recommended.Width)
            SetLocalLayoutBoundsInternal(New SKRect(
                BoundsLogical.Left,
                BoundsLogical.Top,
                BoundsLogical.Left + Math.Max(0.0F, width),
                BoundsLogical.Top + Math.Max(0.0F, recommended.Height)))
            ArrangeLabel()
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithRecommendedSize(
            Optional sizeMode As DRAVOLIOProgressBarSize = DRAVOLIOProgressBarSize.Default,
            Optional widthOverride As Single = 0.0F) As DRAVOLIOProgressBar

            ' SizeMode must be set before ApplyRecommendedSize reads RecommendedSize, otherwise
            ' the bounds would be sized for the previous mode.
            Me.SizeMode = sizeMode
            Return ApplyRecommendedSize(widthOverride)
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithDefaultRecommendedSize(Optional widthOverride As Single = 0.0F) As DRAVOLIOProgressBar
            Return WithRecommendedSize(DRAVOLIOProgressBarSize.Default, widthOverride)
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithRecommendedBounds(
            x As Single,
            y As Single,
            Optional sizeMode As DRAVOLIOProgressBarSize = DRAVOLIOProgressBarSize.Default,
            Optional widthOverride As Single = 0.0F) As DRAVOLIOProgressBar

            ' As in WithRecommendedSize, the mode is applied first so RecommendedSize reflects it,
            ' and the origin is then taken from x and y instead of the current bounds.
            Me.SizeMode = sizeMode
            Dim recommended = RecommendedSize
            Dim width = If(widthOverride > 0.0F, widthOverride, recommended.Width)
            Return WithBounds(x, y, Math.Max(0.0F, width), Math.Max(0.0F, recommended.Height))
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithDefaultBounds(x As Single, y As Single, Optional widthOverride As Single = 0.0F) As DRAVOLIOProgressBar
            Return WithRecommendedBounds(x, y, DRAVOLIOProgressBarSize.Default, widthOverride)
        End Function

        Public Function Normal() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Normal)
        End Function

        Public Function Success() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Success)
        End Function

        Public Function Warning() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Warning)
        End Function

        Public Function Danger() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Danger)
        End Function

        Public Function IncrementBy(Optional stepValue As Double = 1.0R) As DRAVOLIOProgressBar
            Increment(stepValue)
            Return Me
        End Function

        Public Function ResetProgress() As DRAVOLIOProgressBar
            Reset()
            Return Me
        End Function

        Public Function CompleteProgress() As DRAVOLIOProgressBar
            Complete()
            Return Me
        End Function

        ''' <summary>
        ''' Null handlers are ignored rather than added, so chaining with a missing handler is a
        ''' no-op.
        ''' </summary>
        Friend Function OnValueChanged(handler As EventHandler) As DRAVOLIOProgressBar
            If handler IsNot Nothing Then
                AddHandler ValueChanged, handler
            End If
            Return Me
        End Function

        ''' <summary>
        ''' The wrapper reads Value and ProgressFraction when the event fires, not when it is
        ''' subscribed, so the action always receives the post-change value. The action receives
        ''' this bar even if the event was raised with another sender.
        ''' </summary>
        Friend Function OnValueChanged(action As Action(Of DRAVOLIOProgressBar, Double, Single)) As DRAVOLIOProgressBar
            If action Is Nothing Then
                Return Me
            End If

            AddHandler ValueChanged, Sub(sender, e) action(Me, Value, ProgressFraction)
            Return Me
        End Function

        ''' <summary>
        ''' Delegates reconciliation of minimum, maximum and value to the policy and writes all
        ''' three back from its snapshot. It returns True only when the value moved beyond
        ''' NearlyEqual's tolerance, which tells callers whether to raise ValueChanged.
        ''' </summary>
        Private Function NormalizeRange() As Boolean
            Dim previousValue = _value
            Dim snapshot = DRAVOLIOProgressBarValuePolicy.NormalizeRange(_minimum, _maximum, _value)
            _minimum = snapshot.Minimum
            _maximum = snapshot.Maximum
            _value = snapshot.Value
            Return Not NearlyEqual(previousValue, _value)
        End Function

        Private Shared Function NormalizeRangeEndpoint(value As Double, fallback As Double) As Double
            Return DRAVOLIOProgressBarValuePolicy.NormalizeRangeEndpoint(value, fallback)
        End Function

        Private Shared Function NormalizePercent(value As Double) As Double
            Return DRAVOLIOProgressBarValuePolicy.NormalizePercent(value)
        End Function

        Private Shared Function ResolveProgressFraction(minimum As Double, maximum As Double, value As Double) As Single
            Return DRAVOLIOProgressBarValuePolicy.ResolveProgressFraction(minimum, maximum, value)
        End Function

        Private Shared Function Clamp(v As Double, mn As Double, mx As Double) As Double
            Return DRAVOLIOProgressBarValuePolicy.Clamp(v, mn, mx)
        End Function

        ''' <summary>
        ''' Used by the LabelGap and LabelExtent setters so stored extents pass through the policy's
        ''' logical-extent normalization.
        ''' </summary>
        Private Shared Function SafeNonNegative(value As Single) As Single
            Return DRAVOLIOProgressBarValuePolicy.NormalizeLogicalExtent(value)
        End Function

        Private Shared Function NearlyEqual(a As Single, b As Single) As Boolean
            Return DRAVOLIOProgressBarValuePolicy.NearlyEqual(a, b)
        End Function

        Private Shared Function NearlyEqual(a As Double, b As Double) As Boolean
            Return DRAVOLIOProgressBarValuePolicy.NearlyEqual(a, b)
        End Function

        Friend Function CreateProgressBarReadinessManifest() As DRAVOLIOProgressBarReadinessManifest
            Return DRAVOLIOProgressBarReadinessManifest.CreateCurrent()
        End Function

        ''' <summary>
        ''' On disposal the label's TextChanged subscription is removed before the reference is
        ''' dropped, and the owned renderer is disposed before the base class cleans up.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                If _label IsNot Nothing Then
                    RemoveHandler _label.TextChanged, AddressOf OnLabelContentChanged
                    _label = Nothing
                End If
                _renderer.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Text changes can alter the label's measured content, so the label is rearranged and the
        ''' bar repainted whenever its text changes.
        ''' </summary>
        Private Sub OnLabelContentChanged(sender As Object, e As EventArgs)
            ArrangeLabel()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Collapses "no label" and "placement None" into one answer, so layout and sizing code
        ''' need a single check to decide whether space is reserved.
        ''' </summary>
        Private Function ResolveActiveLabelPlacement() As DRAVOLIOProgressBarLabelPlacement
            If _label Is Nothing Then
                Return DRAVOLIOProgressBarLabelPlacement.None
            End If

            If _labelPlacement = DRAVOLIOProgressBarLabelPlacement.None Then
                Return DRAVOLIOProgressBarLabelPlacement.None
            End If

            Return _labelPlacement
        End Function

        ''' <summary>
        ''' Computes the label rectangle from the current bounds and placement and then applies
        ''' alignment. With a label but placement None, the label is shrunk to an empty rectangle,
        ''' so it takes no space and no stale bounds remain.
        ''' </summary>
        Private Sub ArrangeLabel()
            If _label Is Nothing Then
                Return
            End If

            Dim placement = ResolveActiveLabelPlacement()
            If placement = DRAVOLIOProgressBarLabelPlacement.None Then
                ApplyLabelBoundsIfChanged(SKRect.Empty)
                Return
            End If

            Dim labelBounds = ResolveLabelBoundsLogical(BoundsLogical, placement)
            ApplyLabelBoundsIfChanged(labelBounds)
            ' Alignment is applied after the bounds so the label aligns within its new rectangle.
            If _autoArrangeLabelAlignment Then
                ApplyLabelAlignment(placement)
            End If
        End Sub

        ''' <summary>
        ''' Skips the child's bounds update when nothing moved beyond the 0.01 tolerance, which
        ''' avoids re-entering the child's own bounds-change handling on every relayout.
        ''' </summary>
        Private Sub ApplyLabelBoundsIfChanged(bounds As SKRect)
            If _label Is Nothing OrElse SameRect(_label.BoundsLogical, bounds) Then
                Return
            End If

            _label.SetLocalLayoutBoundsInternal(bounds)
        End Sub

        ''' <summary>
        ''' Edges within 0.01 logical units count as equal; for example Left 10.004 against 10.0 is
        ''' the same, while 10.02 is not.
        ''' </summary>
        Private Shared Function SameRect(left As SKRect, right As SKRect) As Boolean
            Return Math.Abs(left.Left - right.Left) <= 0.01F AndAlso
                   Math.Abs(left.Top - right.Top) <= 0.01F AndAlso
                   Math.Abs(left.Right - right.Right) <= 0.01F AndAlso
                   Math.Abs(left.Bottom - right.Bottom) <= 0.01F
        End Function

        ''' <summary>
        ''' The label is aligned toward the track: placed on the Left it hugs its right edge, placed
        ''' on the Right it hugs its left edge, and Top, Bottom and InsideCenter center it
        ''' horizontally. Every case centers it vertically.
        ''' </summary>
        Private Sub ApplyLabelAlignment(placement As DRAVOLIOProgressBarLabelPlacement)
            If _label Is Nothing Then
                Return
            End If

            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Left
                    _label.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Right
                    _label.VerticalAlignment = DRAVOLIOVerticalAlignment.Center

                Case DRAVOLIOProgressBarLabelPlacement.Right
                    _label.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Left
                    _label.VerticalAlignment = DRAVOLIOVerticalAlignment.Center

                Case Else
                    _label.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Center
                    _label.VerticalAlignment = DRAVOLIOVerticalAlignment.Center
            End Select
        End Sub

        ''' <summary>
        ''' Carves the label strip from the matching edge of the owner rectangle, with thickness
        ''' from ResolveSafeLabelExtent. For example, owner (0,0,200,40), Top, gap 4, no frame: the
        ''' minimum track is 8, so up to 40-8-4=28 is available, and a 20 extent gives a label of
        ''' (0,0,200,20).
        ''' </summary>
        Private Function ResolveLabelBoundsLogical(
            owner As SKRect,
            placement As DRAVOLIOProgressBarLabelPlacement) As SKRect

            ' A zero or negative owner size yields an all-zero rectangle rather than a strip with
            ' negative size.
            If owner.Width <= 0.0F OrElse owner.Height <= 0.0F Then
                Return New SKRect(0.0F, 0.0F, 0.0F, 0.0F)
            End If

            Dim gap = ResolveOutsideGap(placement)
            Dim extent = ResolveSafeLabelExtent(owner, placement, gap)
            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Top
                    Return New SKRect(owner.Left, owner.Top, owner.Right, owner.Top + extent)
                Case DRAVOLIOProgressBarLabelPlacement.Bottom
                    Return New SKRect(owner.Left, owner.Bottom - extent, owner.Right, owner.Bottom)
                Case DRAVOLIOProgressBarLabelPlacement.Left
                    Return New SKRect(owner.Left, owner.Top, owner.Left + extent, owner.Bottom)
                Case DRAVOLIOProgressBarLabelPlacement.Right
                    Return New SKRect(owner.Right - extent, owner.Top, owner.Right, owner.Bottom)
                ' Inside placement overlays the label exactly on the track bounds, so text centers
                ' over the fill and any frame padding is respected.
                Case DRAVOLIOProgressBarLabelPlacement.InsideCenter
                    Return ResolveTrackBoundsLogical(ResolveProgressSlotBoundsLogical(owner))
                Case Else
                    Return New SKRect(0.0F, 0.0F, 0.0F, 0.0F)
            End Select
        End Function

        ''' <summary>
        ''' Computes the complement of the label strip: the slot starts after the label extent plus
        ''' the gap. Continuing the Top example, an extent of 20 and gap of 4 in (0,0,200,40) leave
        ''' the slot (0,24,200,40). With no label or inside placement, the whole owner is the slot.
        ''' </summary>
        Private Function ResolveProgressSlotBoundsLogical(owner As SKRect) As SKRect
            If owner.Width <= 0.0F OrElse owner.Height <= 0.0F Then
                Return owner
            End If

            Dim placement = ResolveActiveLabelPlacement()
            If placement = DRAVOLIOProgressBarLabelPlacement.None OrElse
               placement = DRAVOLIOProgressBarLabelPlacement.InsideCenter Then
                Return owner
            End If

            Dim gap = ResolveOutsideGap(placement)
            Dim extent = ResolveSafeLabelExtent(owner, placement, gap)
            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Top
                    Return New SKRect(owner.Left, owner.Top + extent + gap, owner.Right, owner.Bottom)
                Case DRAVOLIOProgressBarLabelPlacement.Bottom
                    Return New SKRect(owner.Left, owner.Top, owner.Right, owner.Bottom - extent - gap)
                Case DRAVOLIOProgressBarLabelPlacement.Left
                    Return New SKRect(owner.Left + extent + gap, owner.Top, owner.Right, owner.Bottom)
                Case DRAVOLIOProgressBarLabelPlacement.Right
                    Return New SKRect(owner.Left, owner.Top, owner.Right - extent - gap, owner.Bottom)
                Case Else
                    Return owner
            End Select
        End Function

        ''' <summary>
        ''' Only ContainedField frames inset the slot. If the padding is zero, or the inset would
        ''' leave no positive width or height, the slot is returned unchanged, so the track never
        ''' disappears because of padding.
        ''' </summary>
        Private Function ResolveTrackBoundsLogical(progressSlot As SKRect) As SKRect
            If progressSlot.Width <= 0.0F OrElse progressSlot.Height <= 0.0F Then
                Return progressSlot
            End If

            If _frameMode <> DRAVOLIOProgressBarFrameMode.ContainedField Then
                Return progressSlot
            End If

            Dim containerPadding = ResolveContainerPaddingLogical(progressSlot)
            If containerPadding <= 0.0F Then
                Return progressSlot
            End If
            Dim trackBounds = progressSlot
            trackBounds.Inflate(-containerPadding, -containerPadding)
            If trackBounds.Width <= 0.0F OrElse trackBounds.Height <= 0.0F Then
                Return progressSlot
            End If

            Return trackBounds
        End Function

        ''' <summary>
        ''' Padding is the token value capped so that at least 8 units of height and 48 of width
        ''' remain for the track. For a 20 by 200 slot, the vertical cap is (20-8)/2=6 and the
        ''' horizontal cap is (200-48)/2=76, so the padding is at most 6.
        ''' </summary>
        Private Shared Function ResolveContainerPaddingLogical(progressSlot As SKRect) As Single
            Dim desired = Values.ProgressBarTokens.ContainerPadding
            Dim maxVerticalPadding = Math.Max(0.0F, (progressSlot.Height - 8.0F) * 0.5F)
            Dim maxHorizontalPadding = Math.Max(0.0F, (progressSlot.Width - 48.0F) * 0.5F)
            Return Math.Max(0.0F, Math.Min(desired, Math.Min(maxVerticalPadding, maxHorizontalPadding)))
        End Function

        ''' <summary>
        ''' The extra allowance a ContainedField frame adds to the minimum track size; it is used
        ''' both when limiting label extents and when measuring.
        ''' </summary>
        Private Shared Function ResolveFrameExtraLogical(frameMode As DRAVOLIOProgressBarFrameMode) As Single
            If NormalizeFrameMode(frameMode) <> DRAVOLIOProgressBarFrameMode.ContainedField Then
                Return 0.0F
            End If

            Return 8.0F
        End Function

        ''' <summary>
        ''' Only the four outside placements separate the label from the track with the configured
        ''' gap; inside and None use no gap.
        ''' </summary>
        Private Function ResolveOutsideGap(placement As DRAVOLIOProgressBarLabelPlacement) As Single
            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Top,
                     DRAVOLIOProgressBarLabelPlacement.Bottom,
                     DRAVOLIOProgressBarLabelPlacement.Left,
                     DRAVOLIOProgressBarLabelPlacement.Right
                    Return _labelGap
                Case Else
                    Return 0.0F
            End Select
        End Function

        ''' <summary>
        ''' Caps the label extent so the track keeps a minimum of 8 units of height for Top or
        ''' Bottom, or 48 units of width for Left or Right, plus the frame extra. Example: height
        ''' 40, ContainedField (extra 8), gap 4: available = 40-16-4 = 20, so a token extent of 24
        ''' becomes 20. The result never goes below zero.
        ''' </summary>
        Private Function ResolveSafeLabelExtent(
            owner As SKRect,
            placement As DRAVOLIOProgressBarLabelPlacement,
            gap As Single) As Single

            Dim safeExtent = ResolveLabelExtent(placement)
            Dim frameExtra = ResolveFrameExtraLogical(_frameMode)
            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Top, DRAVOLIOProgressBarLabelPlacement.Bottom
                    Dim minimumTrackHeight = 8.0F + frameExtra
                    Dim availableHeight = Math.Max(0.0F, owner.Height - minimumTrackHeight - gap)
                    Return Math.Min(safeExtent, availableHeight)

                Case DRAVOLIOProgressBarLabelPlacement.Left, DRAVOLIOProgressBarLabelPlacement.Right
                    Dim minimumTrackWidth = 48.0F + frameExtra
                    Dim availableWidth = Math.Max(0.0F, owner.Width - minimumTrackWidth - gap)
                    Return Math.Min(safeExtent, availableWidth)

                Case Else
                    Return safeExtent
            End Select
        End Function

        ''' <summary>
        ''' A positive explicit LabelExtent overrides the placement token for all placements,
        ''' including InsideCenter, where the tokens would give zero.
        ''' </summary>
        Private Function ResolveLabelExtent(placement As DRAVOLIOProgressBarLabelPlacement) As Single
            If _labelExtent > 0.0F Then
                Return _labelExtent
            End If

            Select Case placement
                Case DRAVOLIOProgressBarLabelPlacement.Top, DRAVOLIOProgressBarLabelPlacement.Bottom
                    Return Values.ProgressBarTokens.LabelBlockExtent

                Case DRAVOLIOProgressBarLabelPlacement.Left, DRAVOLIOProgressBarLabelPlacement.Right
                    Return Values.ProgressBarTokens.LabelSideExtent

                Case Else
                    Return 0.0F
            End Select
        End Function

        ''' <summary>
        ''' Measures with the current SizeIntent; a null layout context is replaced by an
        ''' unconstrained default in CreateSizeContext.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        ''' <summary>
        ''' The desired size is the recommended size for the current mode, placement and frame, and
        ''' the minimum reflects this instance's gap and extent. Maximum size is unbounded in both
        ''' axes. The content inset scales with the frame extra, and the touch-hit inset derives
        ''' from the desired size and the context density.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim measureContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desired = RecommendedSize
            Dim minimumDesired = ResolveIntrinsicMinimumSize()
            Dim frameExtra = ResolveFrameExtraLogical(_frameMode)
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimumDesired,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                measureContext,
                True,
                False,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateProgressBarContentInset(frameExtra),
                DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, measureContext.Density),
                False)
        End Function

        ''' <summary>
        ''' Unlike RecommendedSize, the minimum uses this instance's LabelGap and LabelExtent, so
        ''' custom label spacing affects the minimum but not the desired size.
        ''' </summary>
        Private Function ResolveIntrinsicMinimumSize() As SKSize
            Dim placement = ResolveActiveLabelPlacement()
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveProgressBarMinimumSize(
                ResolveIntrinsicLabelAxis(placement),
                ResolveOutsideGap(placement),
                ResolveLabelExtent(placement),
                ResolveFrameExtraLogical(_frameMode))
        End Function

        ''' <summary>
        ''' Without a layout context, measurement uses infinite available space, default density, a
        ''' scale of 1 and no further context object.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(
                    New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                    DRAVOLIOControlDensity.Default,
                    1.0F,
                    Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Combines the size-mode track width and height with the label axis, the token gap and
        ''' extent for the placement, and the frame extra into one desired size.
        ''' </summary>
        Private Shared Function ResolveRecommendedSize(
            sizeMode As DRAVOLIOProgressBarSize,
            placement As DRAVOLIOProgressBarLabelPlacement,
            frameMode As DRAVOLIOProgressBarFrameMode) As SKSize

            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveProgressBarDesiredSize(
                ResolveRecommendedWidth(sizeMode),
                ResolveTrackHeight(sizeMode),
                ResolveIntrinsicLabelAxis(placement),
                ResolveDefaultLabelGap(placement),
                ResolveDefaultLabelExtent(placement),
                ResolveFrameExtraLogical(frameMode))
        End Function

        ''' <summary>
        ''' Maps the four outside placements onto a vertical-block or horizontal-side axis so the
        ''' size metrics know whether the label adds height or width; inside and None add neither.
        ''' </summary>
        Private Shared Function ResolveIntrinsicLabelAxis(
            placement As DRAVOLIOProgressBarLabelPlacement) As DRAVOLIOIntrinsicControlSizeMetrics.DRAVOLIOProgressBarIntrinsicLabelAxis

            Select Case NormalizeLabelPlacement(placement)
                Case DRAVOLIOProgressBarLabelPlacement.Top,
                     DRAVOLIOProgressBarLabelPlacement.Bottom
                    Return DRAVOLIOIntrinsicControlSizeMetrics.DRAVOLIOProgressBarIntrinsicLabelAxis.VerticalBlock
                Case DRAVOLIOProgressBarLabelPlacement.Left,
                     DRAVOLIOProgressBarLabelPlacement.Right
                    Return DRAVOLIOIntrinsicControlSizeMetrics.DRAVOLIOProgressBarIntrinsicLabelAxis.HorizontalSide
                Case Else
                    Return DRAVOLIOIntrinsicControlSizeMetrics.DRAVOLIOProgressBarIntrinsicLabelAxis.None
            End Select
        End Function

        Private Shared Function ResolveDefaultLabelGap(placement As DRAVOLIOProgressBarLabelPlacement) As Single
            Select Case NormalizeLabelPlacement(placement)
                Case DRAVOLIOProgressBarLabelPlacement.Top,
                     DRAVOLIOProgressBarLabelPlacement.Bottom,
                     DRAVOLIOProgressBarLabelPlacement.Left,
                     DRAVOLIOProgressBarLabelPlacement.Right
                    Return Values.ProgressBarTokens.LabelGap
                Case Else
                    Return 0.0F
            End Select
        End Function

        Private Shared Function ResolveDefaultLabelExtent(placement As DRAVOLIOProgressBarLabelPlacement) As Single
            Select Case NormalizeLabelPlacement(placement)
                Case DRAVOLIOProgressBarLabelPlacement.Top, DRAVOLIOProgressBarLabelPlacement.Bottom
                    Return Values.ProgressBarTokens.LabelBlockExtent

                Case DRAVOLIOProgressBarLabelPlacement.Left, DRAVOLIOProgressBarLabelPlacement.Right
                    Return Values.ProgressBarTokens.LabelSideExtent

                Case Else
                    Return 0.0F
            End Select
        End Function

        ''' <summary>
        ''' Only Compact, Large and Jumbo have fixed widths here; Default and any value the policy
        ''' normalizes to another member fall back to the token width.
        ''' </summary>
        Private Shared Function ResolveRecommendedWidth(sizeMode As DRAVOLIOProgressBarSize) As Single
            Select Case NormalizeSizeMode(sizeMode)
                Case DRAVOLIOProgressBarSize.Compact
                    Return 180.0F
                Case DRAVOLIOProgressBarSize.Large
                    Return 320.00003F
                Case DRAVOLIOProgressBarSize.Jumbo
                    Return 420.0F
                Case Else
                    Return Values.ProgressBarTokens.DefaultWidth
            End Select
        End Function

        ''' <summary>
        ''' Track heights rise with size mode, 18, 34 and 44 units for Compact, Large and Jumbo, and
        ''' every other mode uses the token height.
        ''' </summary>
        Private Shared Function ResolveTrackHeight(sizeMode As DRAVOLIOProgressBarSize) As Single
            Select Case NormalizeSizeMode(sizeMode)
                Case DRAVOLIOProgressBarSize.Compact
                    Return 18.0F
                Case DRAVOLIOProgressBarSize.Large
                    Return 34.0F
                Case DRAVOLIOProgressBarSize.Jumbo
                    Return 44.0F
                Case Else
                    Return Values.ProgressBarTokens.Height
            End Select
        End Function

        Private Shared Function NormalizeFrameMode(value As DRAVOLIOProgressBarFrameMode) As DRAVOLIOProgressBarFrameMode
            Return DRAVOLIOProgressBarValuePolicy.NormalizeFrameMode(value)
        End Function

        Private Shared Function NormalizeContainerMaterialKey(value As String) As String
            Return DRAVOLIOProgressBarValuePolicy.NormalizeContainerMaterialKey(value)
        End Function

        Private Shared Function NormalizeSurfaceStrength(value As DRAVOLIOSurfaceStrength) As DRAVOLIOSurfaceStrength
            Return DRAVOLIOProgressBarValuePolicy.NormalizeSurfaceStrength(value)
        End Function

        ''' <summary>
        ''' Only the Compact and Large intent kinds have a counterpart; every other kind maps to
        ''' Default, so Jumbo can be reached only through SizeMode directly, never from a size
        ''' intent.
        ''' </summary>
        Private Shared Function MapSizeIntentToProgressBarSize(intent As DRAVOLIOSize) As DRAVOLIOProgressBarSize
            Select Case DRAVOLIOSize.Normalize(intent).Kind
                Case DRAVOLIOSizeIntentKind.Compact
                    Return DRAVOLIOProgressBarSize.Compact
                Case DRAVOLIOSizeIntentKind.Large
                    Return DRAVOLIOProgressBarSize.Large
                Case Else
                    Return DRAVOLIOProgressBarSize.Default
            End Select
        End Function

        Private Shared Function NormalizeSizeMode(value As DRAVOLIOProgressBarSize) As DRAVOLIOProgressBarSize
            Return DRAVOLIOProgressBarValuePolicy.NormalizeSizeMode(value)
        End Function

        Private Shared Function NormalizeLabelPlacement(value As DRAVOLIOProgressBarLabelPlacement) As DRAVOLIOProgressBarLabelPlacement
            Return DRAVOLIOProgressBarValuePolicy.NormalizeLabelPlacement(value)
        End Function

        ''' <summary>
        ''' Nothing is drawn without a canvas or context, or when the label leaves a slot of half a
        ''' unit or less in either axis.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return

            Dim progressSlotBoundsLogical = ResolveProgressSlotBoundsLogical(BoundsLogical)
            If progressSlotBoundsLogical.Width <= 0.5F OrElse progressSlotBoundsLogical.Height <= 0.5F Then Return

            ' Logical edges are multiplied by the scale factor from PixelSnap.SafeDpi; for example
            ' a slot of (0,24,200,40) at a factor of 2 becomes (0,48,400,80) pixels.
            Dim density = PixelSnap.SafeDpi(ctx.Dpi)
            Dim progressBoundsPixels = New SKRect(
                progressSlotBoundsLogical.Left * density,
                progressSlotBoundsLogical.Top * density,
                progressSlotBoundsLogical.Right * density,
                progressSlotBoundsLogical.Bottom * density)

            ' The renderer receives the progress slot, not the padded track, along with the frame
            ' mode and container surface settings, plus the shared resolved contract.
            _renderer.Draw(
                canvas,
                ctx,
                progressBoundsPixels,
                _minimum,
                _maximum,
                _value,
                _visualState,
                _frameMode,
                _containerSurfaceMaterialKey,
                _containerBorderStrength,
                _containerSurfaceStrength,
                _contract)
        End Sub

        ''' <summary>
        ''' Any bounds change, including those from a parent layout, re-derives the label rectangle
        ''' so the label stays attached to the bar.
        ''' </summary>
        Protected Overrides Sub OnBoundsChanged()
            MyBase.OnBoundsChanged()
            ArrangeLabel()
        End Sub

        ''' <summary>
        ''' The bar is display-only: it takes neither keyboard nor pointer focus and is excluded
        ''' from pointer routing, so input passes to whatever lies beneath it.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Changing Minimum can move the value back into range; ValueChanged fires only in that
        ''' case, while the bar is invalidated on every real endpoint change.
        ''' </summary>
        Public Property Minimum As Double
            Get
                Return _minimum
            End Get
            Set(value As Double)
                Dim normalized = NormalizeRangeEndpoint(value, 0.0R)
                If NearlyEqual(_minimum, normalized) Then Return
                _minimum = normalized
                If NormalizeRange() Then
                    RaiseEvent ValueChanged(Me, EventArgs.Empty)
                End If
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Same flow as Minimum, with 100 as the fallback endpoint, so both endpoints share one
        ''' normalization path through NormalizeRange.
        ''' </summary>
        Public Property Maximum As Double
            Get
                Return _maximum
            End Get
            Set(value As Double)
                Dim normalized = NormalizeRangeEndpoint(value, 100.0R)
                If NearlyEqual(_maximum, normalized) Then Return
                _maximum = normalized
                If NormalizeRange() Then
                    RaiseEvent ValueChanged(Me, EventArgs.Empty)
                End If
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' The incoming value is normalized against the current range, and changes under 1e-7 are
        ''' ignored. ValueChanged is raised before the repaint request, so handlers run while the
        ''' bar is still marked as needing a redraw.
        ''' </summary>
        Public Property Value As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                Dim normalized = DRAVOLIOProgressBarValuePolicy.NormalizeValue(value, _minimum, _maximum)
                If Math.Abs(_value - normalized) < 0.0000001R Then Return
                _value = normalized
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' State affects only rendering, so a change just invalidates, with no event and no
        ''' relayout.
        ''' </summary>
        Public Property VisualState As DRAVOLIOProgressBarState
            Get
                Return _visualState
            End Get
            Set(value As DRAVOLIOProgressBarState)
                Dim normalized = DRAVOLIOProgressBarValuePolicy.NormalizeVisualState(value)
                If _visualState = normalized Then Return
                _visualState = normalized
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Swapping labels detaches and unregisters the old child before registering and
        ''' subscribing to the new one, so at most one label is ever hooked up. Assigning the same
        ''' instance again returns early and so never double-subscribes TextChanged.
        ''' </summary>
        Public Property Label As DRAVOLIOLabel
            Get
                Return _label
            End Get
            Set(value As DRAVOLIOLabel)
                If ReferenceEquals(_label, value) Then
                    Return
                End If

                If _label IsNot Nothing Then
                    RemoveHandler _label.TextChanged, AddressOf OnLabelContentChanged
                    UnregisterChild(_label)
                End If

                _label = value

                If _label IsNot Nothing Then
                    RegisterChild(_label)
                    AddHandler _label.TextChanged, AddressOf OnLabelContentChanged
                End If

                ArrangeLabel()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Stores the normalized placement even with no label attached; ArrangeLabel then returns
        ''' at once, and the placement takes effect when a label is set.
        ''' </summary>
        Public Property LabelPlacement As DRAVOLIOProgressBarLabelPlacement
            Get
                Return _labelPlacement
            End Get
            Set(value As DRAVOLIOProgressBarLabelPlacement)
                Dim normalized = NormalizeLabelPlacement(value)
                If _labelPlacement = normalized Then
                    Return
                End If

                _labelPlacement = normalized
                ArrangeLabel()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' The gap is normalized to a non-negative extent. It affects only outside placements and
        ''' is also subtracted when ResolveSafeLabelExtent computes the available label space.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property LabelGap As Single
            Get
                Return _labelGap
            End Get
            Set(value As Single)
                Dim normalized = SafeNonNegative(value)
                If NearlyEqual(_labelGap, normalized) Then
                    Return
                End If

                _labelGap = normalized
                ArrangeLabel()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Zero restores the placement token extent, because ResolveLabelExtent treats only
        ''' positive values as explicit.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property LabelExtent As Single
            Get
                Return _labelExtent
            End Get
            Set(value As Single)
                Dim normalized = SafeNonNegative(value)
                If NearlyEqual(_labelExtent, normalized) Then
                    Return
                End If

                _labelExtent = normalized
                ArrangeLabel()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Turning this on realigns the label immediately through ArrangeLabel. Turning it off
        ''' keeps whatever alignment was last applied; it does not restore earlier values.
        ''' </summary>
        Public Property AutoArrangeLabelAlignment As Boolean
            Get
                Return _autoArrangeLabelAlignment
            End Get
            Set(value As Boolean)
                If _autoArrangeLabelAlignment = value Then
                    Return
                End If

                _autoArrangeLabelAlignment = value
                ArrangeLabel()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' A size-mode change only invalidates: current bounds are left alone until
        ''' ApplyRecommendedSize or a layout pass applies the new recommended size.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property SizeMode As DRAVOLIOProgressBarSize
            Get
                Return _sizeMode
            End Get
            Set(value As DRAVOLIOProgressBarSize)
                Dim normalized = NormalizeSizeMode(value)
                If _sizeMode = normalized Then
                    Return
                End If

                _sizeMode = normalized
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Frame mode changes the minimum track extents used by ResolveSafeLabelExtent and enables
        ''' padding, so the label is rearranged before the repaint.
        ''' </summary>
        Public Property FrameMode As DRAVOLIOProgressBarFrameMode
            Get
                Return _frameMode
            End Get
            Set(value As DRAVOLIOProgressBarFrameMode)
                Dim normalized = NormalizeFrameMode(value)
                If _frameMode = normalized Then
                    Return
                End If

                _frameMode = normalized
                ArrangeLabel()
                InvalidateVisual()
            End Set
        End Property

        Public Property ContainerSurfaceMaterialKey As String
            Get
                Return _containerSurfaceMaterialKey
            End Get
            Set(value As String)
                Dim normalized = NormalizeContainerMaterialKey(value)
                If String.Equals(_containerSurfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                _containerSurfaceMaterialKey = normalized
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Border and surface strengths are normalized independently and affect only drawing, so
        ''' each triggers a repaint but no relayout.
        ''' </summary>
        Public Property ContainerBorderStrength As DRAVOLIOSurfaceStrength
            Get
                Return _containerBorderStrength
            End Get
            Set(value As DRAVOLIOSurfaceStrength)
                Dim normalized = NormalizeSurfaceStrength(value)
                If _containerBorderStrength = normalized Then
                    Return
                End If

                _containerBorderStrength = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ContainerSurfaceStrength As DRAVOLIOSurfaceStrength
            Get
                Return _containerSurfaceStrength
            End Get
            Set(value As DRAVOLIOSurfaceStrength)
                Dim normalized = NormalizeSurfaceStrength(value)
                If _containerSurfaceStrength = normalized Then
                    Return
                End If

                _containerSurfaceStrength = normalized
                InvalidateVisual()
            End Set
        End Property

    End Class

End Namespace
