' Implements a titled group box control. It stores the title, surface and border style choices, a
' title plate and lift, and four padding values, and places child controls inside a content area
' below the header. Every setter passes its value through a DRAVOLIOGroupBoxSurfacePolicy
' normalizer where one exists and returns early when nothing changed. Children added with relative
' bounds are recorded in a dictionary, and OnBoundsChanged re-applies those bounds whenever the
' box moves or resizes. Measurement goes through DRAVOLIOSurfaceLayoutSizeResolver, and drawing
' goes through a renderer that this instance owns and to which it sends a RenderSpec built from
' its current fields on each frame.
Imports ZenleNor.Composition
Imports ZenleNor.Contracts.Controls.Core
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Controls

    ''' <summary>
    ''' A sealed container control that takes part in intrinsic sizing, surface layout and parent
    ''' layout through the three interfaces below. Its child controls live in the base class's child
    ''' layer.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOGroupBox
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract
        Implements IMASSurfaceLayoutContract
        Implements IMASLayoutParticipant

        ''' <summary>
        ''' Resolved once per instance when the field initializers run, and passed unchanged to the
        ''' renderer on every Render call.
        ''' </summary>
        Private ReadOnly _contract As Architecture.DRAVOLIOResolvedComponentContract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOGroupBox))
        ''' <summary>
        ''' Owned by this instance and released in Dispose.
        ''' </summary>
        Private ReadOnly _renderer As New DRAVOLIOGroupBoxRenderer()

        ''' <summary>
        ''' Always holds a value that has already been through NormalizeTitle, because the
        ''' constructor and the setter both normalize before storing.
        ''' </summary>
        Private _title As String = String.Empty
        Private _surfaceSource As DRAVOLIOGroupBoxSurfaceSource = DRAVOLIOGroupBoxSurfaceSource.Acrylic
        Private _borderRecipe As DRAVOLIOGroupBoxBorderRecipe = DRAVOLIOGroupBoxBorderRecipe.ListSurface
        Private _borderStrength As DRAVOLIOGroupBoxBorderStrength = DRAVOLIOGroupBoxBorderStrength.Level5
        ''' <summary>
        ''' Compared case-insensitively in the setter, so a new key that differs only in letter case
        ''' keeps the old casing stored here.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"
        Private _drawShadow As Boolean = True
        Private _drawSeparator As Boolean = False
        Private _drawPremiumBorder As Boolean = True
        ''' <summary>
        ''' Read by ResolveHeaderHeightLogical, so it affects header height, content bounds and
        ''' measured size.
        ''' </summary>
        Private _reserveHeaderWhenEmpty As Boolean = True
        ''' <summary>
        ''' These are padding values in logical units, one per side. They are used both for content
        ''' bounds in GetContentBoundsLogical and for the inset passed to the size resolver in
        ''' MeasureSurfaceLayout.
        ''' </summary>
        Private _paddingLeft As Single = 14F
        Private _paddingTop As Single = 12F
        Private _paddingRight As Single = 14F
        Private _paddingBottom As Single = 14F

        ''' <summary>
        ''' Holds only children added with relative content bounds, keyed by child. Children added
        ''' through AddChild(child) alone are absent, so OnBoundsChanged never repositions them.
        ''' </summary>
        Private ReadOnly _relativeChildBounds As New Dictionary(Of DRAVOLIOControlBase, SKRect)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(title As String)
            MyBase.New()
            ' The field is written directly, so construction raises no TextChanged event and
            ' requests no repaint.
            _title = DRAVOLIOGroupBoxSurfacePolicy.NormalizeTitle(title)
        End Sub

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' The comparison is ordinal and runs after normalization, so assigning a value
                ' that normalizes to the current title raises no event and causes no repaint.
                Dim normalized = DRAVOLIOGroupBoxSurfacePolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' The text-changed notification is raised before the repaint is requested.
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property SurfaceSource As DRAVOLIOGroupBoxSurfaceSource
            Get
                Return _surfaceSource
            End Get
            Set(value As DRAVOLIOGroupBoxSurfaceSource)
                ' The value is normalized before the equality check, so an input that normalizes
                ' to the current source is treated as no change.
                Dim normalized = DRAVOLIOGroupBoxSurfacePolicy.NormalizeSurfaceSource(value)
                If _surfaceSource = normalized Then Return
                _surfaceSource = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property BorderRecipe As DRAVOLIOGroupBoxBorderRecipe
            Get
                Return _borderRecipe
            End Get
            Set(value As DRAVOLIOGroupBoxBorderRecipe)
                Dim normalized = DRAVOLIOGroupBoxSurfacePolicy.NormalizeBorderRecipe(value)
                If _borderRecipe = normalized Then Return
                _borderRecipe = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property BorderStrength As DRAVOLIOGroupBoxBorderStrength
            Get
                Return _borderStrength
            End Get
            Set(value As DRAVOLIOGroupBoxBorderStrength)
                Dim normalized = DRAVOLIOGroupBoxSurfacePolicy.NormalizeBorderStrength(value)
                If _borderStrength = normalized Then Return
                _borderStrength = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOGroupBoxSurfacePolicy.NormalizeSurfaceMaterial(value)
                ' The check is case-insensitive, so changing only the letter case, for example
                ' from "auto" to "AUTO", is ignored.
                If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then Return
                _surfaceMaterialKey = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property DrawPremiumBorder As Boolean
            Get
                Return _drawPremiumBorder
            End Get
            Set(value As Boolean)
                If _drawPremiumBorder = value Then Return
                _drawPremiumBorder = value
                InvalidateVisual()
            End Set
        End Property

        Public Property DrawShadow As Boolean
            Get
                Return _drawShadow
            End Get
            Set(value As Boolean)
                If _drawShadow = value Then Return
                _drawShadow = value
                InvalidateVisual()
            End Set
        End Property

        Public Property DrawSeparator As Boolean
            Get
                Return _drawSeparator
            End Get
            Set(value As Boolean)
                If _drawSeparator = value Then Return
                _drawSeparator = value
                InvalidateVisual()
            End Set
        End Property

        Public Property ReserveHeaderWhenEmpty As Boolean
            Get
                Return _reserveHeaderWhenEmpty
            End Get
            Set(value As Boolean)
                If _reserveHeaderWhenEmpty = value Then Return
                _reserveHeaderWhenEmpty = value
                ' Reserving or dropping the empty header changes header height and so the content
                ' area and measured size. That is why a layout refresh is requested here in
                ' addition to the repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOGroupBox) & "." & NameOf(ReserveHeaderWhenEmpty))
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' The manifest comes from CreateCurrent and reads no state from this instance.
        ''' </summary>
        Friend Function CreateGroupBoxReadinessManifest() As DRAVOLIOGroupBoxReadinessManifest
            Return DRAVOLIOGroupBoxReadinessManifest.CreateCurrent()
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property PaddingLeft As Single
            Get
                Return _paddingLeft
            End Get
            Set(value As Single)
                ' The 0.001 tolerance treats near-equal values as unchanged; for example, setting
                ' 14.0005 when the field holds 14 does nothing. The three padding setters below
                ' follow the same pattern.
                Dim next_ = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(value)
                If Math.Abs(_paddingLeft - next_) < 0.001F Then Return
                _paddingLeft = next_
                ' The string passed identifies which member caused the size-affecting change.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOGroupBox) & "." & NameOf(PaddingLeft))
                InvalidateVisual()
            End Set
        End Property

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property PaddingTop As Single
            Get
                Return _paddingTop
            End Get
            Set(value As Single)
                Dim next_ = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(value)
                If Math.Abs(_paddingTop - next_) < 0.001F Then Return
                _paddingTop = next_
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOGroupBox) & "." & NameOf(PaddingTop))
                InvalidateVisual()
            End Set
        End Property

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property PaddingRight As Single
            Get
                Return _paddingRight
            End Get
            Set(value As Single)
                Dim next_ = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(value)
                If Math.Abs(_paddingRight - next_) < 0.001F Then Return
                _paddingRight = next_
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOGroupBox) & "." & NameOf(PaddingRight))
                InvalidateVisual()
            End Set
        End Property

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property PaddingBottom As Single
            Get
                Return _paddingBottom
            End Get
            Set(value As Single)
                Dim next_ = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(value)
                If Math.Abs(_paddingBottom - next_) < 0.001F Then Return
                _paddingBottom = next_
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOGroupBox) & "." & NameOf(PaddingBottom))
                InvalidateVisual()
            End Set
        End Property

        Public Shared Function Create() As DRAVOLIOGroupBox
            Return New DRAVOLIOGroupBox()
        End Function

        Public Shared Function Create(title As String) As DRAVOLIOGroupBox
            Return New DRAVOLIOGroupBox(title)
        End Function

        ''' <summary>
        ''' Each chained value equals the matching field initializer, so unless normalization alters
        ''' a value, every setter returns early without invalidating.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOGroupBox
            Return New DRAVOLIOGroupBox() _
                .WithSurfaceSource(DRAVOLIOGroupBoxSurfaceSource.Acrylic) _
                .WithBorderRecipe(DRAVOLIOGroupBoxBorderRecipe.ListSurface) _
                .WithBorderStrength(DRAVOLIOGroupBoxBorderStrength.Level5) _
                .WithPremiumBorder(True) _
                .WithShadow(True)
        End Function

        ''' <summary>
        ''' Writes the local layout bounds through the base class and returns this instance for
        ''' chaining.
        ''' </summary>
        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOGroupBox
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOGroupBox
            ' Converts origin and size to edges; for example, (10, 20, 100, 50) becomes the
            ' rectangle left 10, top 20, right 110, bottom 70.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOGroupBox
            Return SetBounds(bounds)
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOGroupBox
            Return SetBounds(x, y, width, height)
        End Function

        ''' <summary>
        ''' Fluent wrapper around the property setter, so normalization and change checks still
        ''' apply. The With methods below follow the same pattern.
        ''' </summary>
        Public Function WithTitle(title As String) As DRAVOLIOGroupBox
            Me.Title = title
            Return Me
        End Function

        Public Function WithSurfaceSource(value As DRAVOLIOGroupBoxSurfaceSource) As DRAVOLIOGroupBox
            Me.SurfaceSource = value
            Return Me
        End Function

        Public Function WithBorderRecipe(value As DRAVOLIOGroupBoxBorderRecipe) As DRAVOLIOGroupBox
            Me.BorderRecipe = value
            Return Me
        End Function

        Public Function WithBorderStrength(value As DRAVOLIOGroupBoxBorderStrength) As DRAVOLIOGroupBox
            Me.BorderStrength = value
            Return Me
        End Function

        Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOGroupBox
            Me.SurfaceMaterial = materialKey
            Return Me
        End Function

        Public Function WithPremiumBorder(value As Boolean) As DRAVOLIOGroupBox
            Me.DrawPremiumBorder = value
            Return Me
        End Function

        Public Function WithShadow(value As Boolean) As DRAVOLIOGroupBox
            Me.DrawShadow = value
            Return Me
        End Function

        Public Function WithSeparator(value As Boolean) As DRAVOLIOGroupBox
            Me.DrawSeparator = value
            Return Me
        End Function

        Public Function WithReserveHeaderWhenEmpty(value As Boolean) As DRAVOLIOGroupBox
            Me.ReserveHeaderWhenEmpty = value
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function WithPadding(all As Single) As DRAVOLIOGroupBox
            SetPadding(all)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function WithPadding(horizontal As Single, vertical As Single) As DRAVOLIOGroupBox
            SetPadding(horizontal, vertical)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function WithPadding(left As Single,
                                    top As Single,
                                    right As Single,
                                    bottom As Single) As DRAVOLIOGroupBox
            ' Each side goes through its own setter, so up to four separate layout refresh
            ' requests and repaints can occur. Use SetPadding for a single refresh.
            Me.PaddingLeft = left
            Me.PaddingTop = top
            Me.PaddingRight = right
            Me.PaddingBottom = bottom
            Return Me
        End Function

        ''' <summary>
        ''' Delegates to AddChild and returns this instance so calls can be chained.
        ''' </summary>
        Public Function Add(control As DRAVOLIOControlBase) As DRAVOLIOGroupBox
            AddChild(control)
            Return Me
        End Function

        ''' <summary>
        ''' Delegates to AddChild with relative bounds, so the child is tracked and repositioned on
        ''' later resizes.
        ''' </summary>
        Public Function Add(control As DRAVOLIOControlBase,
                            relativeContentBounds As SKRect) As DRAVOLIOGroupBox
            AddChild(control, relativeContentBounds)
            Return Me
        End Function

        Public Function Remove(control As DRAVOLIOControlBase) As DRAVOLIOGroupBox
            RemoveChild(control)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOGroupBox
            ClearChildren()
            Return Me
        End Function

        ''' <summary>
        ''' Show, Hide, Enable and Disable set the base Visible or Enabled properties and return
        ''' this instance.
        ''' </summary>
        Public Function Show() As DRAVOLIOGroupBox
            Visible = True
            Return Me
        End Function

        Public Function Hide() As DRAVOLIOGroupBox
            Visible = False
            Return Me
        End Function

        Public Function Enable() As DRAVOLIOGroupBox
            Enabled = True
            Return Me
        End Function

        Public Function Disable() As DRAVOLIOGroupBox
            Enabled = False
            Return Me
        End Function

        Public Function WithVisible(value As Boolean) As DRAVOLIOGroupBox
            Visible = value
            Return Me
        End Function

        Public Function WithEnabled(value As Boolean) As DRAVOLIOGroupBox
            Enabled = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOGroupBox
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Gives Friend callers direct access to the base child layer; changes made there bypass
        ''' _relativeChildBounds.
        ''' </summary>
        Friend ReadOnly Property Controls As ControlsLayer
            Get
                Return ChildLayerInternal
            End Get
        End Property

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Sub SetPadding(all As Single)
            Dim next_ = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(all)
            ' Returns early only when all four sides already match the new value; a change to any
            ' one side rewrites all four.
            If Math.Abs(_paddingLeft - next_) < 0.001F AndAlso
               Math.Abs(_paddingTop - next_) < 0.001F AndAlso
               Math.Abs(_paddingRight - next_) < 0.001F AndAlso
               Math.Abs(_paddingBottom - next_) < 0.001F Then
                Return
            End If

            _paddingLeft = next_
            _paddingTop = next_
            _paddingRight = next_
            _paddingBottom = next_
            ' One refresh request and one repaint cover the whole four-sided change.
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOGroupBox) & "." & NameOf(SetPadding))
            InvalidateVisual()
        End Sub

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Sub SetPadding(horizontal As Single, vertical As Single)
            ' Horizontal applies to the left and right sides and vertical to the top and bottom,
            ' each normalized separately.
            Dim nextHorizontal = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(horizontal)
            Dim nextVertical = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(vertical)
            If Math.Abs(_paddingLeft - nextHorizontal) < 0.001F AndAlso
               Math.Abs(_paddingRight - nextHorizontal) < 0.001F AndAlso
               Math.Abs(_paddingTop - nextVertical) < 0.001F AndAlso
               Math.Abs(_paddingBottom - nextVertical) < 0.001F Then
                Return
            End If

            _paddingLeft = nextHorizontal
            _paddingRight = nextHorizontal
            _paddingTop = nextVertical
            _paddingBottom = nextVertical
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOGroupBox) & "." & NameOf(SetPadding))
            InvalidateVisual()
        End Sub

        Public Sub AddChild(child As DRAVOLIOControlBase)
            ' A null child throws here, whereas RemoveChild returns quietly on null.
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            ' No relative bounds are recorded, so the child keeps whatever bounds it is given and
            ' is not moved when the box resizes.
            ChildLayerInternal.Add(child)
            InvalidateVisual()
        End Sub

        Public Sub AddChild(child As DRAVOLIOControlBase, relativeContentBounds As SKRect)
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            ' The normalized bounds are stored before the child is added, so the dictionary holds
            ' the value that OnBoundsChanged will re-apply. Adding the same child again replaces
            ' its entry.
            Dim normalizedRelative = DRAVOLIOGroupBoxSurfacePolicy.NormalizeRelativeBounds(relativeContentBounds)
            _relativeChildBounds(child) = normalizedRelative
            ChildLayerInternal.Add(child)
            ' The child is positioned right away using the current content area. If the box has no
            ' usable bounds yet, the child gets empty bounds until OnBoundsChanged runs.
            SetChildBoundsInContent(child, normalizedRelative)
            InvalidateVisual()
        End Sub

        Public Sub RemoveChild(child As DRAVOLIOControlBase)
            ' A null child is ignored without an error.
            If child Is Nothing Then Return
            ' The child layer is only touched when one exists, but the dictionary entry is removed
            ' in every case.
            If HasChildLayerInternal() Then
                ChildLayerInternal.Remove(child)
            End If
            _relativeChildBounds.Remove(child)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clears both the child layer, when one exists, and all recorded relative bounds, so no
        ''' stale entries remain for OnBoundsChanged.
        ''' </summary>
        Public Sub ClearChildren()
            If HasChildLayerInternal() Then
                ChildLayerInternal.Clear()
            End If
            _relativeChildBounds.Clear()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Prefers the content bounds the layout system has assigned when both sides exceed 1.
        ''' Otherwise it derives the area from the box's own bounds, header height and padding.
        ''' </summary>
        Public Function GetContentBoundsLogical() As SKRect
            Dim layoutContent = GetLayoutContentBoundsLogicalInternal()
            If layoutContent.Width > 1F AndAlso layoutContent.Height > 1F Then
                Return layoutContent
            End If

            Dim bounds = BoundsLogical
            ' Bounds of 1 or less on either side yield an empty rectangle instead of a negative or
            ' degenerate content area.
            If bounds.Width <= 1F OrElse bounds.Height <= 1F Then Return SKRect.Empty

            Dim headerHeight = ResolveHeaderHeightLogical()
            Return DRAVOLIOGroupBoxSurfacePolicy.ResolveContentBounds(
                bounds,
                headerHeight,
                _paddingLeft,
                _paddingTop,
                _paddingRight,
                _paddingBottom)
        End Function

        ''' <summary>
        ''' Translates a rectangle relative to the content area into local layout bounds for the
        ''' child. For example, content at left 20, top 50 with relative bounds (0, 0, 100, 30)
        ''' gives the child (20, 50, 120, 80).
        ''' </summary>
        Public Sub SetChildBoundsInContent(child As DRAVOLIOControlBase, relativeContentBounds As SKRect)
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))

            Dim relative = DRAVOLIOGroupBoxSurfacePolicy.NormalizeRelativeBounds(relativeContentBounds)
            Dim contentBounds = GetContentBoundsLogical()
            ' A content area of 1 or less, or a relative rectangle with no positive width or
            ' height, gives the child empty bounds instead of a misplaced rectangle.
            If contentBounds.Width <= 1F OrElse contentBounds.Height <= 1F OrElse
               relative.Width <= 0F OrElse relative.Height <= 0F Then
                child.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return
            End If

            ' The relative rectangle is only offset by the content origin; this method does not
            ' clip it to the content area.
            child.SetLocalLayoutBoundsInternal(New SKRect(
                contentBounds.Left + relative.Left,
                contentBounds.Top + relative.Top,
                contentBounds.Left + relative.Right,
                contentBounds.Top + relative.Bottom))
        End Sub

        ''' <summary>
        ''' The base handler runs first, then every recorded child is repositioned against the new
        ''' content area.
        ''' </summary>
        Protected Overrides Sub OnBoundsChanged()
            MyBase.OnBoundsChanged()

            If _relativeChildBounds.Count = 0 Then Return

            ' Iterating a copy keeps the loop valid if SetChildBoundsInContent leads to changes in
            ' the dictionary while it runs.
            Dim snapshot = New List(Of KeyValuePair(Of DRAVOLIOControlBase, SKRect))(_relativeChildBounds)
            For Each pair In snapshot
                If pair.Key Is Nothing Then Continue For
                SetChildBoundsInContent(pair.Key, pair.Value)
            Next
        End Sub

        ''' <summary>
        ''' Delegates to the padding normalizer.
        ''' </summary>
        Private Shared Function SafeNonNegative(value As Single) As Single
            Return DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(value)
        End Function

        ''' <summary>
        ''' The box takes neither keyboard nor pointer focus.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The box still takes part in pointer routing even though it never takes focus.
        ''' </summary>
        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Any point inside the pixel hit bounds counts as a hit, including the header and padding.
        ''' </summary>
        Protected Overrides Function HitTest(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            Return GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' The base class is disposed first. Any exception from disposing the renderer goes to the
        ''' exception silencer instead of propagating out of Dispose.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
        End Sub

        ''' <summary>
        ''' Preferred and minimum sizes each run a full measurement with the current SizeIntent and
        ''' return a different field of the same result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' A null context becomes an unbounded available size, and MeasureSurfaceLayout then builds
        ''' a default context.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(
            context As DRAVOLIOSizeContext,
            intent As Layout.DRAVOLIOSize) As DRAVOLIOSizeResult _
            Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureSurfaceLayout(context, ResolveAvailableSize(context), intent)
        End Function

        Friend Function MeasureSurfaceLayout(
            context As DRAVOLIOSizeContext,
            availableSize As SKSize,
            intent As Layout.DRAVOLIOSize) As DRAVOLIOSizeResult _
            Implements IMASSurfaceLayoutContract.MeasureSurfaceLayout

            ' The context is replaced only when it is null; otherwise the caller's context is used
            ' unchanged.
            Dim normalizedContext = EnsureSizeContext(context, availableSize)
            Dim resolvedHeaderHeight = ResolveHeaderHeightLogical()
            Dim titleWidth = MeasureTitleWidth(normalizedContext)
            Dim existingSize = ResolveExistingLayoutSize()
            ' The top inset adds header height to top padding; for example, a 24-unit header with
            ' the default top padding of 12 gives a top inset of 36. The current bounds are passed
            ' as the existing size.
            Dim characteristics = New DRAVOLIOSurfaceLayoutCharacteristics(
                False,
                False,
                False,
                titleWidth,
                resolvedHeaderHeight,
                New DRAVOLIOLayoutInset(_paddingLeft, resolvedHeaderHeight + _paddingTop, _paddingRight, _paddingBottom),
                _drawShadow,
                existingSize)

            ' The resolver receives the GroupBox kind together with the characteristics built
            ' above and produces the desired and minimum sizes.
            Return DRAVOLIOSurfaceLayoutSizeResolver.Resolve(
                DRAVOLIOSurfaceLayoutKind.GroupBox,
                normalizedContext,
                availableSize,
                intent,
                characteristics)
        End Function

        ''' <summary>
        ''' The fallback context uses the default density, a scale of 1 and no integration context.
        ''' </summary>
        Private Shared Function EnsureSizeContext(
            context As DRAVOLIOSizeContext,
            availableSize As SKSize) As DRAVOLIOSizeContext

            If context IsNot Nothing Then Return context
            Return New DRAVOLIOSizeContext(
                availableSize,
                DRAVOLIOControlDensity.Default,
                1F,
                Nothing)
        End Function

        ''' <summary>
        ''' A missing context means no size limit, which is shown as positive infinity on both axes.
        ''' </summary>
        Private Shared Function ResolveAvailableSize(context As DRAVOLIOSizeContext) As SKSize
            If context Is Nothing Then
                Return New SKSize(Single.PositiveInfinity, Single.PositiveInfinity)
            End If

            Return context.AvailableSize
        End Function

        ''' <summary>
        ''' A null layout context yields the same unbounded fallback; otherwise the context converts
        ''' itself using its own available size.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(
                    New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                    DRAVOLIOControlDensity.Default,
                    1F,
                    Nothing)
            End If

            Return context.ToSizeContext(context.AvailableSize)
        End Function

        ''' <summary>
        ''' A title that is empty or only whitespace measures as 0, so the measurement gateway is
        ''' not called.
        ''' </summary>
        Private Function MeasureTitleWidth(context As DRAVOLIOSizeContext) As Single
            If String.IsNullOrWhiteSpace(_title) Then
                Return 0F
            End If

            ' Measured with the Button text style and unlimited width, taking only the width of
            ' the result.
            Return DRAVOLIOLayoutTextMeasureGateway.Measure(
                context.IntegrationContext,
                _title,
                Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
                Single.PositiveInfinity,
                False).Size.Width
        End Function

        ''' <summary>
        ''' Empty bounds yield SKSize.Empty; otherwise the current logical width and height are
        ''' passed to the resolver.
        ''' </summary>
        Private Function ResolveExistingLayoutSize() As SKSize
            If BoundsLogical.IsEmpty Then
                Return SKSize.Empty
            End If

            Return New SKSize(
                BoundsLogical.Width,
                BoundsLogical.Height)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas,
                                       ctx As JalriRexContext,
                                       pixelBounds As SKRect)
            ' Drawing is skipped when the canvas or context is missing, or when either pixel
            ' dimension is 2 or less.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse
               pixelBounds.Width <= 2F OrElse pixelBounds.Height <= 2F Then
                Return
            End If

            ' A new RenderSpec is built on every call, so changes to the fields appear on the next
            ' repaint without any cached state.
            _renderer.Render(
                canvas,
                ctx,
                _contract,
                pixelBounds,
                New DRAVOLIOGroupBoxRenderer.RenderSpec With {
                    .Title = DRAVOLIOGroupBoxSurfacePolicy.ResolveRenderTitle(_title),
                    .SurfaceSource = ToRendererSurfaceSource(_surfaceSource),
                    .BorderRecipe = ToRendererBorderRecipe(_borderRecipe),
                    .BorderStrength = ToRendererBorderStrength(_borderStrength),
                    .SurfaceMaterialKey = _surfaceMaterialKey,
                    .DrawShadow = _drawShadow,
                    .DrawSeparator = _drawSeparator,
                    .DrawPremiumBorder = _drawPremiumBorder,
                    .Enabled = Enabled,
                    .TitleNotchEnabled = _titleNotchEnabled,
                    .TitlePlateStrength = ToRendererTitlePlateStrength(_titlePlateStrength),
                    .TitleLift = _titleLift
                },
                Nothing)
        End Sub

        ''' <summary>
        ''' Header height depends only on the title and the reservation flag. Padding and bounds do
        ''' not affect it.
        ''' </summary>
        Private Function ResolveHeaderHeightLogical() As Single
            Return DRAVOLIOGroupBoxSurfacePolicy.ResolveHeaderHeight(
                _title,
                _reserveHeaderWhenEmpty)
        End Function

        ''' <summary>
        ''' Only Plain and TransparentFrame map directly; Acrylic and any other value fall to the
        ''' Acrylic renderer source.
        ''' </summary>
        Private Shared Function ToRendererSurfaceSource(value As DRAVOLIOGroupBoxSurfaceSource) As DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource
            Select Case value
                Case DRAVOLIOGroupBoxSurfaceSource.Plain
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource.Plain
                Case DRAVOLIOGroupBoxSurfaceSource.TransparentFrame
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource.TransparentFrame
                Case Else
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource.Acrylic
            End Select
        End Function

        ''' <summary>
        ''' Only AcrylicSurface maps specially; every other value, including out-of-range ones,
        ''' becomes ListSurface.
        ''' </summary>
        Private Shared Function ToRendererBorderRecipe(value As DRAVOLIOGroupBoxBorderRecipe) As DRAVOLIOGroupBoxRenderer.GroupBoxRenderBorderRecipe
            Select Case value
                Case DRAVOLIOGroupBoxBorderRecipe.AcrylicSurface
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderBorderRecipe.AcrylicSurface
                Case Else
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderBorderRecipe.ListSurface
            End Select
        End Function

        ''' <summary>
        ''' Levels 1 to 5 map one to one; any other value, including undefined numbers, maps to
        ''' Level6.
        ''' </summary>
        Private Shared Function ToRendererBorderStrength(value As DRAVOLIOGroupBoxBorderStrength) As DRAVOLIOSurfaceFrameStrength
            Select Case value
                Case DRAVOLIOGroupBoxBorderStrength.Level1
                    Return DRAVOLIOSurfaceFrameStrength.Level1
                Case DRAVOLIOGroupBoxBorderStrength.Level2
                    Return DRAVOLIOSurfaceFrameStrength.Level2
                Case DRAVOLIOGroupBoxBorderStrength.Level3
                    Return DRAVOLIOSurfaceFrameStrength.Level3
                Case DRAVOLIOGroupBoxBorderStrength.Level4
                    Return DRAVOLIOSurfaceFrameStrength.Level4
                Case DRAVOLIOGroupBoxBorderStrength.Level5
                    Return DRAVOLIOSurfaceFrameStrength.Level5
                Case Else
                    Return DRAVOLIOSurfaceFrameStrength.Level6
            End Select
        End Function

        ' === Title notch / plate ===
        Private _titleNotchEnabled As Boolean = True
        ''' <summary>
        ''' Premium is the default plate strength, and the setter below stores values without
        ''' normalization.
        ''' </summary>
        Private _titlePlateStrength As DRAVOLIOGroupBoxTitlePlateStrength = DRAVOLIOGroupBoxTitlePlateStrength.Premium
        ''' <summary>
        ''' The default lift comes from the group box tokens, and the TitleLift setter normalizes
        ''' later changes.
        ''' </summary>
        Private _titleLift As Single = Values.GroupBoxTokens.FloatingTitleDefaultLift

        Public Property TitleNotchEnabled As Boolean
            Get
                Return _titleNotchEnabled
            End Get
            Set(value As Boolean)
                ' Affects only drawing, so a repaint is requested without a layout refresh.
                If _titleNotchEnabled = value Then Return
                _titleNotchEnabled = value
                InvalidateVisual()
            End Set
        End Property

        Public Property TitlePlateStrength As DRAVOLIOGroupBoxTitlePlateStrength
            Get
                Return _titlePlateStrength
            End Get
            Set(value As DRAVOLIOGroupBoxTitlePlateStrength)
                ' The value is stored as given; ToRendererTitlePlateStrength maps anything other
                ' than Soft or Strong to Premium.
                If _titlePlateStrength = value Then Return
                _titlePlateStrength = value
                InvalidateVisual()
            End Set
        End Property

        Public Property TitleLift As Single
            Get
                Return _titleLift
            End Get
            Set(value As Single)
                ' The lift is normalized first and then compared within a 0.001 tolerance, so
                ' near-equal values cause no repaint.
                Dim normalized = DRAVOLIOGroupBoxSurfacePolicy.NormalizeTitleLift(value)
                If Math.Abs(_titleLift - normalized) < 0.001F Then Return
                _titleLift = normalized
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Soft and Strong map directly; Premium and any other value become the Premium renderer
        ''' strength.
        ''' </summary>
        Private Shared Function ToRendererTitlePlateStrength(
            value As DRAVOLIOGroupBoxTitlePlateStrength) As DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength
            Select Case value
                Case DRAVOLIOGroupBoxTitlePlateStrength.Soft
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength.Soft
                Case DRAVOLIOGroupBoxTitlePlateStrength.Strong
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength.Strong
                Case Else
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength.Premium
            End Select
        End Function

        ''' <summary>
        ''' Fluent wrappers for the title plate settings; each goes through its property setter and
        ''' returns this instance.
        ''' </summary>
        Public Function WithTitleNotch(value As Boolean) As DRAVOLIOGroupBox
            Me.TitleNotchEnabled = value
            Return Me
        End Function

        Public Function WithTitlePlateStrength(
            value As DRAVOLIOGroupBoxTitlePlateStrength) As DRAVOLIOGroupBox
            Me.TitlePlateStrength = value
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function WithTitleLift(value As Single) As DRAVOLIOGroupBox
            Me.TitleLift = value
            Return Me
        End Function

    End Class

End Namespace
