' Presents a long-running operation as one composite control: a title label above an inner
' determinate progress bar, a status label below it, and a percent label drawn inside the bar. The
' box keeps its own title, status, range, value and state fields. Every setter normalizes its
' input through the shared policy classes, writes the field, pushes the result into the child
' controls (through SyncProgressBar for range and value) and invalidates. Child bounds come from a
' layout plan built from the box's own bounds, and are reapplied when those bounds or the texts
' change. The box draws only the container surface and takes no focus or pointer input.
Imports SkiaSharp

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Container component that composes title, status, and an internal determinate
    ''' DRAVOLIOProgressBar (no frame, inside-center percent label). Layout integration is
    ''' explicit bounds arrangement for title/progress/status children.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOperationProgressBox
        Inherits DRAVOLIOControlBase
        Implements ZenleNor.Composition.IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once per type when the class is first used and shared by every instance; both
        ''' contracts are handed to the renderer on each draw.
        ''' </summary>
        Private Shared ReadOnly _contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract =
            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOOperationProgressBox))
        Private Shared ReadOnly _progressContract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract =
            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOProgressBar))
        ''' <summary>
        ''' Owned by this box and disposed with it.
        ''' </summary>
        Private ReadOnly _renderer As New ZenleNor.Rendering.DRAVOLIOOperationProgressBoxRenderer()

        ' Child control instances.
        Private ReadOnly _titleLabel As DRAVOLIOLabel
        Private ReadOnly _statusLabel As DRAVOLIOLabel
        Private ReadOnly _progressBar As DRAVOLIOProgressBar
        ''' <summary>
        ''' The percent label is not registered as a child of the box. It is attached to the inner
        ''' bar as its Label, so the bar positions it, but this box still disposes it.
        ''' </summary>
        Private ReadOnly _percentLabel As DRAVOLIOLabel

        ' Authoritative state.
        Private _titleText As String = "Processing..."
        Private _statusText As String = "Please wait..."
        ''' <summary>
        ''' The setters keep _minimum &lt;= _maximum and keep _value inside that range, because
        ''' every range change goes through NormalizeRange and every value change through
        ''' NormalizeValue.
        ''' </summary>
        Private _minimum As Double = 0.0
        Private _maximum As Double = 100.0
        Private _value As Double = 0.0
        Private _visualState As Components.DRAVOLIOProgressBarState = Components.DRAVOLIOProgressBarState.Normal
        ''' <summary>
        ''' Same key that NormalizeContainerMaterialKey falls back to for a blank key.
        ''' </summary>
        Private _containerSurfaceMaterialKey As String = "surface.material.platform-default"
        Private _containerBorderStrength As Rendering.DRAVOLIOSurfaceStrength = Rendering.DRAVOLIOSurfaceStrength.ThemeDefault
        Private _containerSurfaceStrength As Rendering.DRAVOLIOSurfaceStrength = Rendering.DRAVOLIOSurfaceStrength.ThemeDefault

        ''' <summary>
        ''' Raised after Value changes, and after a range change only when clamping moved the value;
        ''' text and state changes never raise it.
        ''' </summary>
        Public Event ValueChanged As EventHandler

#Region "Factory and construction"

        ''' <summary>
        ''' Children are created from the default field values, and the inner bar is built with the
        ''' same 0..100 range, value 0 and Normal state. Only the percent text needs filling in here
        ''' rather than a full SyncProgressBar. Registration order is title, bar, status.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            _titleLabel = CreateTitleLabel(_titleText)
            _statusLabel = CreateStatusLabel(_statusText)
            _percentLabel = CreatePercentLabel()
            _progressBar = CreateInnerProgressBar(_percentLabel)
            RegisterChild(_titleLabel)
            RegisterChild(_progressBar)
            RegisterChild(_statusLabel)
            UpdatePercentText()
            ArrangeChildren()
        End Sub

        ''' <summary>
        ''' Chains to the parameterless constructor so the children exist before the title setter
        ''' writes into _titleLabel.
        ''' </summary>
        Public Sub New(titleText As String)
            Me.New()
            Me.TitleText = titleText
        End Sub

        Public Sub New(titleText As String, statusText As String)
            Me.New(titleText)
            Me.StatusText = statusText
        End Sub

        ''' <summary>
        ''' A Nothing argument leaves the default text in place, whereas the constructors pass any
        ''' string, Nothing included, through the setters' normalization.
        ''' </summary>
        Public Shared Function Create(Optional titleText As String = Nothing,
                                       Optional statusText As String = Nothing) As DRAVOLIOOperationProgressBox
            Dim r As New DRAVOLIOOperationProgressBox()
            If titleText IsNot Nothing Then r.TitleText = titleText
            If statusText IsNot Nothing Then r.StatusText = statusText
            Return r
        End Function

        ''' <summary>
        ''' Fresh instance sized to the recommended token size at its current origin.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOOperationProgressBox
            Return Create().WithRecommendedSize()
        End Function

#End Region

#Region "Public properties"

        ''' <summary>
        ''' Stores the normalized form, and the title label mirrors it.
        ''' </summary>
        Public Property TitleText As String
            Get
                Return _titleText
            End Get
            Set(value As String)
                Dim v As String = DRAVOLIOOperationProgressBoxPolicy.NormalizeTitleText(value)
                ' Ordinal comparison after normalization, so input that normalizes to the current
                ' text causes no relayout or repaint.
                If String.Equals(_titleText, v, StringComparison.Ordinal) Then Return
                _titleText = v
                _titleLabel.Text = _titleText
                ArrangeChildren()
                InvalidateVisual()
            End Set
        End Property

        Public Property StatusText As String
            Get
                Return _statusText
            End Get
            Set(value As String)
                Dim v As String = DRAVOLIOOperationProgressBoxPolicy.NormalizeStatusText(value)
                If String.Equals(_statusText, v, StringComparison.Ordinal) Then Return
                _statusText = v
                _statusLabel.Text = _statusText
                ArrangeChildren()
                InvalidateVisual()
            End Set
        End Property

        Public Property Minimum As Double
            Get
                Return _minimum
            End Get
            Set(value As Double)
                ' NaN or infinity falls back to 0.
                Dim v = NormalizeRangeEndpoint(value, 0.0)
                If NearlyEqual(_minimum, v) Then Return
                _minimum = v
                ' If the new minimum lies above the maximum, the endpoints are swapped. With range
                ' 0..100 and value 0, setting Minimum to 150 yields range 100..150 and value 100,
                ' so the getter then returns 100, not 150.
                Dim rangeChanged = NormalizeRange()
                SyncProgressBar()
                ' ValueChanged fires only when that normalization moved the value.
                If rangeChanged Then RaiseEvent ValueChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        Public Property Maximum As Double
            Get
                Return _maximum
            End Get
            Set(value As Double)
                ' NaN or infinity falls back to 100. Otherwise this behaves like Minimum,
                ' including the swap when the new maximum lands below the minimum.
                Dim v = NormalizeRangeEndpoint(value, 100.0)
                If NearlyEqual(_maximum, v) Then Return
                _maximum = v
                Dim rangeChanged = NormalizeRange()
                SyncProgressBar()
                If rangeChanged Then RaiseEvent ValueChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Always within Minimum..Maximum; a range change can move it without this setter running.
        ''' </summary>
        Public Property Value As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                ' Clamped to the current range; NaN or infinity becomes the minimum.
                Dim v As Double = DRAVOLIOProgressBarValuePolicy.NormalizeValue(value, _minimum, _maximum)
                ' Same absolute 1e-7 tolerance as NearlyEqual, so changes smaller than that are
                ' dropped without an event.
                If Math.Abs(_value - v) < 1.0E-07 Then Return
                _value = v
                SyncProgressBar()
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        Public Property VisualState As Components.DRAVOLIOProgressBarState
            Get
                Return _visualState
            End Get
            Set(value As Components.DRAVOLIOProgressBarState)
                Dim normalized As Components.DRAVOLIOProgressBarState =
                    DRAVOLIOProgressBarValuePolicy.NormalizeVisualState(value)
                If _visualState = normalized Then Return
                _visualState = normalized
                ' Pushed straight to the bar rather than through SyncProgressBar, since a state
                ' change leaves range, value and percent text untouched.
                _progressBar.VisualState = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ContainerSurfaceMaterialKey As String
            Get
                Return _containerSurfaceMaterialKey
            End Get
            Set(value As String)
                Dim normalized As String = NormalizeMaterialKey(value)
                ' The comparison ignores case, so a key differing only in case keeps the stored
                ' spelling and does not repaint. Keys are trimmed, and a blank or Nothing key
                ' becomes the platform default.
                If String.Equals(_containerSurfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If
                _containerSurfaceMaterialKey = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ContainerBorderStrength As Rendering.DRAVOLIOSurfaceStrength
            Get
                Return _containerBorderStrength
            End Get
            Set(value As Rendering.DRAVOLIOSurfaceStrength)
                Dim normalized As Rendering.DRAVOLIOSurfaceStrength = NormalizeSurfaceStrength(value)
                If _containerBorderStrength = normalized Then Return
                _containerBorderStrength = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ContainerSurfaceStrength As Rendering.DRAVOLIOSurfaceStrength
            Get
                Return _containerSurfaceStrength
            End Get
            Set(value As Rendering.DRAVOLIOSurfaceStrength)
                Dim normalized As Rendering.DRAVOLIOSurfaceStrength = NormalizeSurfaceStrength(value)
                If _containerSurfaceStrength = normalized Then Return
                _containerSurfaceStrength = normalized
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Computed on each read from the fields. Range 20..60 with value 30 gives (30-20)/(60-20)
        ''' = 0.25; an empty range such as 50..50 gives 0.
        ''' </summary>
        Public ReadOnly Property ProgressFraction As Single
            Get
                Return ResolveProgressFraction(_minimum, _maximum, _value)
            End Get
        End Property

        Public ReadOnly Property RecommendedSize As SKSize
            Get
                Return Values.OperationProgressBoxTokens.DefaultSize
            End Get
        End Property

        ''' <summary>
        ''' Both endpoints are replaced before a single normalization, which matters when moving the
        ''' range past itself. Going from 0..100 to 200..300 by setting Minimum then Maximum ends at
        ''' 100..300, because Minimum=200 is first swapped against the old maximum. SetRange(200,
        ''' 300) lands exactly. Unlike the setters, it always syncs and repaints, even when nothing
        ''' changed.
        ''' </summary>
        Public Sub SetRange(min As Double, max As Double)
            _minimum = NormalizeRangeEndpoint(min, 0.0)
            _maximum = NormalizeRangeEndpoint(max, 100.0)
            Dim rangeChanged = NormalizeRange()
            SyncProgressBar()
            If rangeChanged Then RaiseEvent ValueChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Percent is clamped to 0..100 and mapped linearly onto the range: range 20..60 at 25
        ''' percent gives 20 + 40 * 0.25 = 30, which then goes through the Value setter.
        ''' </summary>
        Public Sub SetPercent(percent As Double)
            Value = DRAVOLIOProgressBarValuePolicy.ResolveValueFromPercent(_minimum, _maximum, percent)
        End Sub

        ''' <summary>
        ''' Goes through the Value setter, so the result is clamped at the maximum (or at the
        ''' minimum for negative steps), and a step under 1e-7 does nothing.
        ''' </summary>
        Public Sub Increment(Optional stepValue As Double = 1.0)
            Value += stepValue
        End Sub

        ''' <summary>
        ''' Reset and Complete raise ValueChanged only when the value actually moves.
        ''' </summary>
        Public Sub Reset()
            Value = _minimum
        End Sub

        Public Sub Complete()
            Value = _maximum
        End Sub

#End Region

        ''' <summary>
        ''' Sets the bounds and relays out the children at once rather than waiting for a
        ''' bounds-change callback.
        ''' </summary>
        Friend Function WithBounds(bounds As SkiaSharp.SKRect) As DRAVOLIOOperationProgressBox
            SetLocalLayoutBoundsInternal(bounds)
            ArrangeChildren()
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOOperationProgressBox
            ' A negative width or height is treated as zero, so the right and bottom edges never
            ' sit left of or above the origin.
            SetLocalLayoutBoundsInternal(New SkiaSharp.SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
            ArrangeChildren()
            Return Me
        End Function

        ''' <summary>
        ''' Keeps the current left and top and applies the token height. A positive widthOverride
        ''' replaces the token width, and either width is raised to at least the token minimum
        ''' width.
        ''' </summary>
        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function WithRecommendedSize(Optional widthOverride As Single = 0.0F) As DRAVOLIOOperationProgressBox
            Dim rec = RecommendedSize
            Dim w As Single = If(widthOverride > 0.0F, widthOverride, rec.Width)
            SetLocalLayoutBoundsInternal(New SkiaSharp.SKRect(BoundsLogical.Left, BoundsLogical.Top, BoundsLogical.Left + Math.Max(Values.OperationProgressBoxTokens.MinWidth, w), BoundsLogical.Top + rec.Height))
            ArrangeChildren()
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function WithRecommendedBounds(x As Single, y As Single, Optional widthOverride As Single = 0.0F) As DRAVOLIOOperationProgressBox
            Dim rec = RecommendedSize
            Dim w As Single = If(widthOverride > 0.0F, widthOverride, rec.Width)
            ' Same sizing rule as WithRecommendedSize, but placed at x, y through WithBounds.
            Return WithBounds(x, y, Math.Max(Values.OperationProgressBoxTokens.MinWidth, w), rec.Height)
        End Function

        Public Function WithTitle(text As String) As DRAVOLIOOperationProgressBox
            TitleText = text : Return Me
        End Function

        Public Function WithStatus(text As String) As DRAVOLIOOperationProgressBox
            StatusText = text : Return Me
        End Function

        Public Function WithRange(min As Double, max As Double) As DRAVOLIOOperationProgressBox
            SetRange(min, max) : Return Me
        End Function

        Public Function WithValue(value As Double) As DRAVOLIOOperationProgressBox
            Me.Value = value : Return Me
        End Function

        Public Function WithPercent(percent As Double) As DRAVOLIOOperationProgressBox
            SetPercent(percent) : Return Me
        End Function

        Public Function WithState(state As Components.DRAVOLIOProgressBarState) As DRAVOLIOOperationProgressBox
            VisualState = state : Return Me
        End Function

        Public Function WithContainerSurfaceMaterial(materialKey As String) As DRAVOLIOOperationProgressBox
            ContainerSurfaceMaterialKey = materialKey : Return Me
        End Function

        ''' <summary>
        ''' Each strength goes through its own setter, so any value outside 0..6 becomes
        ''' ThemeDefault on its own.
        ''' </summary>
        Public Function WithContainerStrengths(border As Rendering.DRAVOLIOSurfaceStrength,
                                               surface As Rendering.DRAVOLIOSurfaceStrength) As DRAVOLIOOperationProgressBox
            ContainerBorderStrength = border
            ContainerSurfaceStrength = surface
            Return Me
        End Function

        ''' <summary>Apply normal component state tone to internal progress bar fill.</summary>
        Public Function Normal() As DRAVOLIOOperationProgressBox
            Return WithState(Components.DRAVOLIOProgressBarState.Normal)
        End Function
        ''' <summary>Apply success component state tone to internal progress bar fill.</summary>
        Public Function Success() As DRAVOLIOOperationProgressBox
            Return WithState(Components.DRAVOLIOProgressBarState.Success)
        End Function
        ''' <summary>Apply warning component state tone to internal progress bar fill.</summary>
        Public Function Warning() As DRAVOLIOOperationProgressBox
            Return WithState(Components.DRAVOLIOProgressBarState.Warning)
        End Function
        ''' <summary>Apply danger component state tone to internal progress bar fill.</summary>
        Public Function Danger() As DRAVOLIOOperationProgressBox
            Return WithState(Components.DRAVOLIOProgressBarState.Danger)
        End Function
        ''' <summary>Apply the semantic intrinsic size intent through the passive sizing layer.</summary>
        Public Function WithSize(sizeIntent As Layout.DRAVOLIOSize) As DRAVOLIOOperationProgressBox
            SetSize(sizeIntent) : Return Me
        End Function

#Region "Child construction"

        ''' <summary>
        ''' Single-line, unwrapped subtitle text in the primary role at weight 600, left aligned.
        ''' The text is normalized here with the same policy the setter uses.
        ''' </summary>
        Private Shared Function CreateTitleLabel(text As String) As DRAVOLIOLabel
            Return New DRAVOLIOLabel(DRAVOLIOOperationProgressBoxPolicy.NormalizeTitleText(text)) With {
                .LabelVariant = DRAVOLIOLabelVariant.Subtitle,
                .TextRole = DRAVOLIOLabelTextRole.Primary,
                .HorizontalAlignment = DRAVOLIOHorizontalAlignment.Left,
                .VerticalAlignment = DRAVOLIOVerticalAlignment.Center,
                .MultiLine = False,
                .WordWrap = False,
                .FontWeight = 600
            }
        End Function

        ''' <summary>
        ''' Caption-sized muted text with the same single-line left alignment as the title.
        ''' </summary>
        Private Shared Function CreateStatusLabel(text As String) As DRAVOLIOLabel
            Return New DRAVOLIOLabel(DRAVOLIOOperationProgressBoxPolicy.NormalizeStatusText(text)) With {
                .LabelVariant = DRAVOLIOLabelVariant.Caption,
                .TextRole = DRAVOLIOLabelTextRole.Muted,
                .HorizontalAlignment = DRAVOLIOHorizontalAlignment.Left,
                .VerticalAlignment = DRAVOLIOVerticalAlignment.Center,
                .MultiLine = False,
                .WordWrap = False
            }
        End Function

        ''' <summary>
        ''' Starts without text; UpdatePercentText fills it in.
        ''' </summary>
        Private Shared Function CreatePercentLabel() As DRAVOLIOLabel
            Return New DRAVOLIOLabel() With {
                .LabelVariant = DRAVOLIOLabelVariant.Caption,
                .TextRole = DRAVOLIOLabelTextRole.Primary,
                .HorizontalAlignment = DRAVOLIOHorizontalAlignment.Center,
                .VerticalAlignment = DRAVOLIOVerticalAlignment.Center,
                .MultiLine = False,
                .WordWrap = False,
                .FontWeight = 600
            }
        End Function

        ''' <summary>
        ''' No frame and an inside-center label placement, with the percent label passed in so the
        ''' bar lays it out over its fill.
        ''' </summary>
        Private Shared Function CreateInnerProgressBar(percentLabel As DRAVOLIOLabel) As DRAVOLIOProgressBar
            Return New DRAVOLIOProgressBar() With {
                .Minimum = 0.0,
                .Maximum = 100.0,
                .Value = 0.0,
                .VisualState = Components.DRAVOLIOProgressBarState.Normal,
                .Label = percentLabel,
                .LabelPlacement = DRAVOLIOProgressBarLabelPlacement.InsideCenter,
                .AutoArrangeLabelAlignment = True,
                .FrameMode = DRAVOLIOProgressBarFrameMode.None
            }
        End Function

        ''' <summary>
        ''' Pushes the whole determinate state each time. The range goes first so the value is
        ''' applied once the new range is in place, and the percent text is refreshed last from the
        ''' box's own fields.
        ''' </summary>
        Private Sub SyncProgressBar()
            _progressBar.SetRange(_minimum, _maximum)
            _progressBar.Value = _value
            _progressBar.VisualState = _visualState
            UpdatePercentText()
        End Sub

        ''' <summary>
        ''' Whole percent followed by '%': range 0..200 with value 50 shows "25%".
        ''' </summary>
        Private Sub UpdatePercentText()
            _percentLabel.Text = DRAVOLIOOperationProgressBoxPolicy.ResolvePercentText(_minimum, _maximum, _value)
        End Sub

        ''' <summary>
        ''' Writes the normalized triple back into the fields and reports whether the value moved,
        ''' which callers use to decide whether to raise ValueChanged.
        ''' </summary>
        Private Function NormalizeRange() As Boolean
            Dim oldValue = _value
            Dim snapshot As DRAVOLIOProgressBarRangeSnapshot =
                DRAVOLIOProgressBarValuePolicy.NormalizeRange(_minimum, _maximum, _value)
            _minimum = snapshot.Minimum
            _maximum = snapshot.Maximum
            _value = snapshot.Value
            Return Not NearlyEqual(oldValue, _value)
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

        Private Shared Function NearlyEqual(a As Double, b As Double) As Boolean
            Return DRAVOLIOProgressBarValuePolicy.NearlyEqual(a, b)
        End Function

        Private Shared Function NormalizeMaterialKey(value As String) As String
            Return DRAVOLIOProgressBarValuePolicy.NormalizeContainerMaterialKey(value)
        End Function

        Private Shared Function NormalizeSurfaceStrength(value As Rendering.DRAVOLIOSurfaceStrength) As Rendering.DRAVOLIOSurfaceStrength
            Return DRAVOLIOProgressBarValuePolicy.NormalizeSurfaceStrength(value)
        End Function

        ''' <summary>
        ''' Returns the current manifest, which does not depend on this instance's state.
        ''' </summary>
        Friend Function CreateOperationProgressBoxReadinessManifest() As DRAVOLIOOperationProgressBoxReadinessManifest
            Return DRAVOLIOOperationProgressBoxReadinessManifest.CreateCurrent()
        End Function

#End Region

        ''' <summary>
        ''' The percent label is detached from the bar first, since the box disposes it separately.
        ''' The children and the renderer are then disposed before the base class.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _progressBar.Label = Nothing
                _titleLabel.Dispose()
                _statusLabel.Dispose()
                _percentLabel.Dispose()
                _progressBar.Dispose()
                _renderer.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Recomputes all three child rectangles from the box's current bounds.
        ''' </summary>
        Private Sub ArrangeChildren()
            ' The plan takes only the box's logical bounds; the title and status texts are not
            ' inputs to it.
            Dim layout = ResolveLayout(BoundsLogical)
            ApplyChildBoundsIfChanged(_titleLabel, layout.TitleBounds)
            ApplyChildBoundsIfChanged(_progressBar, layout.ProgressBounds)
            ApplyChildBoundsIfChanged(_statusLabel, layout.StatusBounds)
            ' Runs every time, even when no bounds changed, so the inside-center percent label
            ' follows the bar.
            _progressBar.RefreshLabelLayout()
        End Sub

        ''' <summary>
        ''' Skips controls whose bounds already match, so repeated arrangements do not reset child
        ''' bounds.
        ''' </summary>
        Private Shared Sub ApplyChildBoundsIfChanged(control As DRAVOLIOControlBase, bounds As SkiaSharp.SKRect)
            If control Is Nothing OrElse SameRect(control.BoundsLogical, bounds) Then
                Return
            End If

            control.SetLocalLayoutBoundsInternal(bounds)
        End Sub

        ''' <summary>
        ''' Each edge may differ by up to 0.01: a left edge of 10.000 against 10.005 counts as the
        ''' same rectangle.
        ''' </summary>
        Private Shared Function SameRect(left As SkiaSharp.SKRect, right As SkiaSharp.SKRect) As Boolean
            Return Math.Abs(left.Left - right.Left) <= 0.01F AndAlso
                Math.Abs(left.Top - right.Top) <= 0.01F AndAlso
                Math.Abs(left.Right - right.Right) <= 0.01F AndAlso
                Math.Abs(left.Bottom - right.Bottom) <= 0.01F
        End Function

        Private Shared Function ResolveLayout(owner As SkiaSharp.SKRect) As DRAVOLIOOperationProgressBoxLayoutPlan
            Return DRAVOLIOOperationProgressBoxPolicy.BuildLayoutPlan(owner)
        End Function

#Region "ZenleNor.Composition.IMASLayoutParticipant"

        ''' <summary>
        ''' Both layout members measure with the box's current SizeIntent, and each returns one part
        ''' of the same result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

#End Region

#Region "ZenleNor.Layout.IMASIntrinsicSizeContract"

        Friend Function MeasureIntrinsicSize(context As Layout.DRAVOLIOSizeContext,
                                             intent As Layout.DRAVOLIOSize) As Layout.DRAVOLIOSizeResult _
            Implements Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize

            ' The preferred size depends on the available size from the context, while the minimum
            ' size is fixed.
            Dim resolvedContext = Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim preferred = Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveOperationProgressBoxDesiredSize(resolvedContext.AvailableSize)
            Dim minimum = Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveOperationProgressBoxMinimumSize()

            ' The maximum is unbounded in both directions, and the content and visual-overflow
            ' insets come from the operation-progress-box metrics.
            Return Layout.DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                minimum,
                New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                True,
                False,
                Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateOperationProgressBoxContentInset(),
                Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateOperationProgressBoxVisualOverflowInset(),
                Layout.DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Shared Function CreateSizeContext(context As Composition.DRAVOLIOLayoutMeasureContext) As Layout.DRAVOLIOSizeContext
            ' Without a measure context, the size context gets unbounded available space, default
            ' density, 1.0F and Nothing as its last argument.
            If context Is Nothing Then
                Return New Layout.DRAVOLIOSizeContext(
                    New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                    Layout.DRAVOLIOControlDensity.Default,
                    1.0F,
                    Nothing)
            End If

            Return context.ToSizeContext()
        End Function

#End Region

#Region "Render"

        Protected Overrides Sub Render(canvas As SkiaSharp.SKCanvas,
                                       ctx As Theming.JalriRexContext,
                                       pixelBounds As SkiaSharp.SKRect)
            ' Nothing is drawn without a canvas or theme context, or when either pixel dimension
            ' is 2 or less.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 2.0F OrElse pixelBounds.Height <= 2.0F Then
                Return
            End If

            ' Draws only the container surface from the material key and strengths; title, bar and
            ' status are separate registered children.
            _renderer.Draw(canvas, ctx, pixelBounds, _contract, _progressContract,
                           _containerSurfaceMaterialKey, _containerBorderStrength, _containerSurfaceStrength)
        End Sub

#End Region

#Region "Input"

        ''' <summary>
        ''' Any bounds change, whatever its source, relays out the children.
        ''' </summary>
        Protected Overrides Sub OnBoundsChanged()
            MyBase.OnBoundsChanged()
            ArrangeChildren()
        End Sub

        ''' <summary>
        ''' The box takes neither keyboard nor pointer focus and is left out of pointer routing.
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

#End Region

    End Class

End Namespace
