' Provides a container control that draws a titled, bordered panel through its own renderer and
' hosts child controls in a padded content area below a header band. Property setters clean up
' their input, ignore changes that would leave the value the same, and request a repaint. The
' fluent With*, Add and Show methods call those setters and return the same instance, so calls can
' be chained. A child added with a relative rectangle has that rectangle stored and is placed
' again against the content area whenever OnBoundsChanged runs. On each paint, Render copies the
' current fields into a renderer spec and maps each public enum to the renderer's matching enum.
Imports SkiaSharp

Imports JalriRex.Theming
Imports JalriRex.Architecture
Imports JalriRex.Rendering
Imports JalriRex.Controls.Base

Namespace JalriRex.Controls

    ''' <summary>
    ''' Sealed panel control; the layout numbers here are in logical units, while Render and HitTest
    ''' work in pixels.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOGroupBox
        Inherits ControlsBase

        ''' <summary>
        ''' Converted by ToRendererSurfaceSource, where any value other than Plain or
        ''' TransparentFrame, including an undefined cast value, draws as Acrylic.
        ''' </summary>
        Public Enum GroupBoxSurfaceSource
            Acrylic = 0
            Plain
            TransparentFrame
        End Enum

        ''' <summary>
        ''' Only AcrylicSurface is matched explicitly, so ListSurface and any undefined value both
        ''' reach the renderer as ListSurface.
        ''' </summary>
        Public Enum GroupBoxBorderRecipe
            ListSurface = 0
            AcrylicSurface
        End Enum

        ''' <summary>
        ''' Numbering starts at 1, so the type's default value 0 matches no member and falls through
        ''' to FrameSurfaceStrength.Level6 in ToRendererBorderStrength.
        ''' </summary>
        Public Enum GroupBoxBorderStrength
            Level1 = 1
            Level2
            Level3
            Level4
            Level5
            Level6
        End Enum
        ''' <summary>
        ''' Soft and Strong are matched explicitly, so any value outside 0 to 2 renders as Premium.
        ''' </summary>
        Public Enum GroupBoxTitlePlateStrength
            Soft = 0
            Premium = 1
            Strong = 2
        End Enum

        ''' <summary>
        ''' Resolved once per instance while field initializers run, then handed unchanged to every
        ''' renderer call.
        ''' </summary>
        Private ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOGroupBox))
        ''' <summary>
        ''' Owned by this instance and released in Dispose after the base cleanup.
        ''' </summary>
        Private ReadOnly _renderer As New DRAVOLIOGroupBoxRenderer()
        Private _title           As String                = String.Empty
        Private _surfaceSource   As GroupBoxSurfaceSource = GroupBoxSurfaceSource.Acrylic
        Private _borderRecipe    As GroupBoxBorderRecipe  = GroupBoxBorderRecipe.ListSurface
        Private _borderStrength  As GroupBoxBorderStrength = GroupBoxBorderStrength.Level5
        Private _drawShadow      As Boolean = True
        Private _drawSeparator   As Boolean = False
        Private _drawPremiumBorder        As Boolean = True
        ''' <summary>
        ''' When True, the 34-unit header band is kept even when the title is blank, so content does
        ''' not shift up when the title is cleared.
        ''' </summary>
        Private _reserveHeaderWhenEmpty   As Boolean = True
        ''' <summary>
        ''' Initial padding in logical units; the setters keep these fields finite and non-negative.
        ''' </summary>
        Private _paddingLeft     As Single = 14.0F
        Private _paddingTop      As Single = 12.0F
        Private _paddingRight    As Single = 14.0F
        Private _paddingBottom   As Single = 14.0F
        ''' <summary>
        ''' Holds only children added through the overload that takes a rectangle; each value is an
        ''' offset rectangle measured from the content area's top-left corner.
        ''' </summary>
        Private ReadOnly _relativeChildBounds As New Dictionary(Of ControlsBase, SKRect)()
        Private _titleNotchEnabled As Boolean = True
        Private _titlePlateStrength As GroupBoxTitlePlateStrength = GroupBoxTitlePlateStrength.Premium
        ''' <summary>
        ''' Fraction between 0 and 1 that is passed to the renderer; 0.38 is also the fallback the
        ''' setter uses for NaN or infinite input.
        ''' </summary>
        Private _titleLift As Single = 0.38F

        ''' <summary>
        ''' Leaves every field at its initializer value: empty title, Acrylic surface, ListSurface
        ''' border at Level5, shadow and premium border on.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Shared Function Create() As DRAVOLIOGroupBox
            Return New DRAVOLIOGroupBox()
        End Function

        Public Shared Function Create(title As String) As DRAVOLIOGroupBox
            Return New DRAVOLIOGroupBox(title)
        End Function

        ''' <summary>
        ''' Every value set here already equals the field default, so each setter returns early and
        ''' the result matches New().
        ''' </summary>
        Public Shared Function [Default]() As DRAVOLIOGroupBox
            Return New DRAVOLIOGroupBox() _
                .WithSurfaceSource(GroupBoxSurfaceSource.Acrylic) _
                .WithBorderRecipe(GroupBoxBorderRecipe.ListSurface) _
                .WithBorderStrength(GroupBoxBorderStrength.Level5) _
                .WithPremiumBorder(True) _
                .WithShadow(True)
        End Function

        ''' <summary>
        ''' A null title is stored as empty; the field is set directly, so construction raises no
        ''' text change and requests no repaint.
        ''' </summary>
        Public Sub New(ByVal title As String)
            _title = If(title, String.Empty)
        End Sub

        ' =========================
        '  공개 속성 (디자이너/런타임)
        ' =========================
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Null becomes empty, and the comparison is ordinal, so a change in letter case
                ' alone still counts as a change and raises TextChanged before the repaint
                ' request.
                Dim nextValue = If(value, String.Empty)
                If String.Equals(_title, nextValue, StringComparison.Ordinal) Then Return
                _title = nextValue
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property SurfaceSource As GroupBoxSurfaceSource
            Get
                Return _surfaceSource
            End Get
            Set(value As GroupBoxSurfaceSource)
                If _surfaceSource = value Then Return
                _surfaceSource = value
                InvalidateVisual()
            End Set
        End Property

        Public Property BorderRecipe As GroupBoxBorderRecipe
            Get
                Return _borderRecipe
            End Get
            Set(value As GroupBoxBorderRecipe)
                If _borderRecipe = value Then Return
                _borderRecipe = value
                InvalidateVisual()
            End Set
        End Property

        Public Property BorderStrength As GroupBoxBorderStrength
            Get
                Return _borderStrength
            End Get
            Set(value As GroupBoxBorderStrength)
                If _borderStrength = value Then Return
                _borderStrength = value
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
                InvalidateVisual()
            End Set
        End Property

        Public Property PaddingLeft As Single
            Get
                Return _paddingLeft
            End Get
            Set(value As Single)
                ' Bad input is clamped to 0 first, and differences under 0.001 are ignored; for
                ' example, 14.0005 against the current 14 causes no repaint.
                Dim nextValue = SafeNonNegative(value)
                If Math.Abs(_paddingLeft - nextValue) < 0.001F Then Return
                _paddingLeft = nextValue
                InvalidateVisual()
            End Set
        End Property

        Public Property PaddingTop As Single
            Get
                Return _paddingTop
            End Get
            Set(value As Single)
                Dim nextValue = SafeNonNegative(value)
                If Math.Abs(_paddingTop - nextValue) < 0.001F Then Return
                _paddingTop = nextValue
                InvalidateVisual()
            End Set
        End Property

        Public Property PaddingRight As Single
            Get
                Return _paddingRight
            End Get
            Set(value As Single)
                Dim nextValue = SafeNonNegative(value)
                If Math.Abs(_paddingRight - nextValue) < 0.001F Then Return
                _paddingRight = nextValue
                InvalidateVisual()
            End Set
        End Property

        Public Property PaddingBottom As Single
            Get
                Return _paddingBottom
            End Get
            Set(value As Single)
                Dim nextValue = SafeNonNegative(value)
                If Math.Abs(_paddingBottom - nextValue) < 0.001F Then Return
                _paddingBottom = nextValue
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gives assembly-internal code direct access to the base child layer without the repaint
        ''' that AddChild requests.
        ''' </summary>
        Friend ReadOnly Property Controls As ControlsLayer
            Get
                Return ChildLayerInternal
            End Get
        End Property

        ''' <summary>
        ''' Returns early only when all four sides are already within 0.001 of the new value;
        ''' otherwise it writes all four and requests a single repaint.
        ''' </summary>
        Public Sub SetPadding(all As Single)
            Dim value = SafeNonNegative(all)
            If Math.Abs(_paddingLeft - value) < 0.001F AndAlso
               Math.Abs(_paddingTop - value) < 0.001F AndAlso
               Math.Abs(_paddingRight - value) < 0.001F AndAlso
               Math.Abs(_paddingBottom - value) < 0.001F Then
                Return
            End If
            _paddingLeft = value
            _paddingTop = value
            _paddingRight = value
            _paddingBottom = value
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Horizontal sets left and right, vertical sets top and bottom, and all four sides are
        ''' compared before anything is written.
        ''' </summary>
        Public Sub SetPadding(horizontal As Single, vertical As Single)
            Dim nextHorizontal = SafeNonNegative(horizontal)
            Dim nextVertical = SafeNonNegative(vertical)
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
            InvalidateVisual()
        End Sub

        '' =========================
        ''  Child Layer (core content)
        '' =========================
        Public Sub AddChild(child As ControlsBase)
            ' A child added this way keeps whatever bounds it already has and is not tracked, so
            ' resizing the group box never moves it.
            If child Is Nothing Then
                Throw New ArgumentNullException(NameOf(child))
            End If

            ChildLayerInternal.Add(child)
            InvalidateVisual()
        End Sub

        Public Sub AddChild(child As ControlsBase, relativeContentBounds As SKRect)
            If child Is Nothing Then
                Throw New ArgumentNullException(NameOf(child))
            End If

            ' The indexer replaces any earlier entry for the same child, so adding a child again
            ' updates its stored offset rectangle.
            _relativeChildBounds(child) = relativeContentBounds
            ' The child is placed right away against the current content area; if the box is still
            ' too small, the child gets Empty bounds until OnBoundsChanged places it again.
            SetChildBoundsInContent(child, relativeContentBounds)
            ChildLayerInternal.Add(child)
            InvalidateVisual()
        End Sub

        Public Sub RemoveChild(child As ControlsBase)
            ' Nothing is silently ignored here, while both AddChild overloads throw; the layer is
            ' touched only when HasChildLayerInternal reports that one exists.
            If child Is Nothing Then Return
            If HasChildLayerInternal() Then ChildLayerInternal.Remove(child)
            _relativeChildBounds.Remove(child)
            InvalidateVisual()
        End Sub

        Public Sub ClearChildren()
            If HasChildLayerInternal() Then ChildLayerInternal.Clear()
            _relativeChildBounds.Clear()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' With bounds (0,0,300,200) and a header: left 14, top 0+34+12=46, right 286, bottom 186,
        ''' which gives 272 by 140; with no header, top is 12.
        ''' </summary>
        Public Function GetContentBoundsLogical() As SKRect
            Dim bounds = BoundsLogical
            ' Empty is returned for boxes 1 unit or less in either size, and also when padding and
            ' header use up the space; for example, a height of 50 with a header gives top 46 and
            ' bottom 36.
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Dim headerH = ResolveHeaderHeightLogical()
            Dim left = bounds.Left + _paddingLeft
            Dim top = bounds.Top + headerH + _paddingTop
            Dim right = bounds.Right - _paddingRight
            Dim bottom = bounds.Bottom - _paddingBottom
            Dim rect As New SKRect(left, top, right, bottom)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                Return SKRect.Empty
            End If
            Return rect
        End Function

        ''' <summary>
        ''' The offset is shifted by the content origin but not scaled or clipped, so with content
        ''' at (14,46) an offset of (0,0,100,24) becomes (14,46,114,70), even if it runs past the
        ''' content edge.
        ''' </summary>
        Public Sub SetChildBoundsInContent(child As ControlsBase, relativeContentBounds As SKRect)
            If child Is Nothing Then
                Throw New ArgumentNullException(NameOf(child))
            End If

            Dim content = GetContentBoundsLogical()
            ' With no usable content area, the child collapses to Empty instead of being placed
            ' from a zero origin.
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then
                child.BoundsLogical = SKRect.Empty
                Return
            End If

            child.BoundsLogical = New SKRect(
                content.Left + relativeContentBounds.Left,
                content.Top + relativeContentBounds.Top,
                content.Left + relativeContentBounds.Right,
                content.Top + relativeContentBounds.Bottom)
        End Sub

        Protected Overrides Sub OnBoundsChanged()
            ' Base handling runs first; only tracked children are placed again, using their stored
            ' offsets against the new content area.
            MyBase.OnBoundsChanged()
            If _relativeChildBounds.Count = 0 Then
                Return
            End If

            ' Loops over a copy, so changes to _relativeChildBounds made while children are being
            ' placed cannot break the enumeration.
            Dim snapshot = New List(Of KeyValuePair(Of ControlsBase, SKRect))(_relativeChildBounds)
            For Each item In snapshot
                If item.Key Is Nothing Then
                    Continue For
                End If
                SetChildBoundsInContent(item.Key, item.Value)
            Next
        End Sub

        Public Function SetBounds(bounds As SKRect) As DRAVOLIOGroupBox
            BoundsLogical = bounds
            Return Me
        End Function

        ''' <summary>
        ''' Width and height become right and bottom edges; for example, (10,20,300,200) gives the
        ''' rectangle (10,20,310,220).
        ''' </summary>
        Public Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOGroupBox
            BoundsLogical = New SKRect(x, y, x + width, y + height)
            Return Me
        End Function

        Public Function WithBounds(bounds As SKRect) As DRAVOLIOGroupBox
            Return SetBounds(bounds)
        End Function

        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOGroupBox
            Return SetBounds(x, y, width, height)
        End Function

        ''' <summary>
        ''' The With* helpers go through the public properties, so null handling, clamping and the
        ''' early return for unchanged values all apply.
        ''' </summary>
        Public Function WithTitle(title As String) As DRAVOLIOGroupBox
            Me.Title = title
            Return Me
        End Function

        Public Function WithSurfaceSource(value As GroupBoxSurfaceSource) As DRAVOLIOGroupBox
            Me.SurfaceSource = value
            Return Me
        End Function

        Public Function WithBorderRecipe(value As GroupBoxBorderRecipe) As DRAVOLIOGroupBox
            Me.BorderRecipe = value
            Return Me
        End Function

        Public Function WithBorderStrength(value As GroupBoxBorderStrength) As DRAVOLIOGroupBox
            Me.BorderStrength = value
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

        Public Function WithTitleNotch(value As Boolean) As DRAVOLIOGroupBox
            Me.TitleNotchEnabled = value
            Return Me
        End Function

        Public Function WithTitlePlateStrength(value As GroupBoxTitlePlateStrength) As DRAVOLIOGroupBox
            Me.TitlePlateStrength = value
            Return Me
        End Function

        Public Function WithTitleLift(value As Single) As DRAVOLIOGroupBox
            Me.TitleLift = value
            Return Me
        End Function

        Public Function WithPadding(all As Single) As DRAVOLIOGroupBox
            SetPadding(all)
            Return Me
        End Function

        Public Function WithPadding(horizontal As Single, vertical As Single) As DRAVOLIOGroupBox
            SetPadding(horizontal, vertical)
            Return Me
        End Function

        ''' <summary>
        ''' Each side goes through its own setter, so this can request up to four repaints, while
        ''' the SetPadding overloads request at most one.
        ''' </summary>
        Public Function WithPadding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOGroupBox
            Me.PaddingLeft = left
            Me.PaddingTop = top
            Me.PaddingRight = right
            Me.PaddingBottom = bottom
            Return Me
        End Function

        Public Function Add(control As ControlsBase) As DRAVOLIOGroupBox
            AddChild(control)
            Return Me
        End Function

        Public Function Add(control As ControlsBase, relativeContentBounds As SKRect) As DRAVOLIOGroupBox
            AddChild(control, relativeContentBounds)
            Return Me
        End Function

        Public Function Remove(control As ControlsBase) As DRAVOLIOGroupBox
            RemoveChild(control)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOGroupBox
            ClearChildren()
            Return Me
        End Function

        ''' <summary>
        ''' Show, Hide, Enable and Disable only set the base Visible and Enabled properties.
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

        ' =========================
        '  상태 훅
        ' =========================
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            ' Nothing is drawn without a canvas and theme context, or when the pixel area is 2
            ' pixels or less in either size.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 2.0F OrElse pixelBounds.Height <= 2.0F Then Return

            ' The spec is built fresh on every paint, and Enabled comes from the base property so
            ' the disabled state reaches the renderer; padding is not part of the spec.
            Dim spec As New DRAVOLIOGroupBoxRenderer.RenderSpec() With {
                .Title = _title,
                .SurfaceSource = ToRendererSurfaceSource(_surfaceSource),
                .BorderRecipe = ToRendererBorderRecipe(_borderRecipe),
                .BorderStrength = ToRendererBorderStrength(_borderStrength),
                .DrawShadow = _drawShadow,
                .DrawSeparator = _drawSeparator,
                .DrawPremiumBorder = _drawPremiumBorder,
                .Enabled = Enabled,
                .TitleNotchEnabled = _titleNotchEnabled,
                .TitlePlateStrength = ToRendererTitlePlateStrength(_titlePlateStrength),
                .TitleLift = _titleLift
            }

            _renderer.Render(canvas, ctx, _contract, pixelBounds, spec, Nothing)
        End Sub

        ''' <summary>
        ''' The box takes neither keyboard nor pointer focus, yet it stays in pointer routing and
        ''' claims hits over its whole rectangle.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The whole pixel rectangle counts as a hit, including the header band and the padding.
        ''' </summary>
        Protected Overrides Function HitTest(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            Return GetPixelBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Base disposal runs first; any exception from the renderer's Dispose goes to the
            ' silencer, so it does not escape this method.
            MyBase.Dispose(disposing)
            Try
                _renderer.Dispose()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The header is a fixed 34 logical units; a title that is only whitespace counts as empty
        ''' unless ReserveHeaderWhenEmpty is set.
        ''' </summary>
        Private Function ResolveHeaderHeightLogical() As Single
            Dim hasHeader = _reserveHeaderWhenEmpty OrElse Not String.IsNullOrWhiteSpace(_title)
            If Not hasHeader Then
                Return 0.0F
            End If

            Return 34.0F
        End Function

        ''' <summary>
        ''' Case Else serves as the fallback, so Acrylic also covers any value that is not a defined
        ''' member.
        ''' </summary>
        Private Shared Function ToRendererSurfaceSource(value As GroupBoxSurfaceSource) As DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource
            Select Case value
                Case GroupBoxSurfaceSource.Plain
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource.Plain
                Case GroupBoxSurfaceSource.TransparentFrame
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource.TransparentFrame
                Case Else
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource.Acrylic
            End Select
        End Function

        Private Shared Function ToRendererBorderRecipe(value As GroupBoxBorderRecipe) As DRAVOLIOGroupBoxRenderer.GroupBoxRenderBorderRecipe
            Select Case value
                Case GroupBoxBorderRecipe.AcrylicSurface
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderBorderRecipe.AcrylicSurface
                Case Else
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderBorderRecipe.ListSurface
            End Select
        End Function

        ''' <summary>
        ''' Level6 and any undefined value, such as a cast 0, both map to
        ''' FrameSurfaceStrength.Level6.
        ''' </summary>
        Private Shared Function ToRendererBorderStrength(value As GroupBoxBorderStrength) As FrameSurfaceStrength
            Select Case value
                Case GroupBoxBorderStrength.Level1
                    Return FrameSurfaceStrength.Level1
                Case GroupBoxBorderStrength.Level2
                    Return FrameSurfaceStrength.Level2
                Case GroupBoxBorderStrength.Level3
                    Return FrameSurfaceStrength.Level3
                Case GroupBoxBorderStrength.Level4
                    Return FrameSurfaceStrength.Level4
                Case GroupBoxBorderStrength.Level5
                    Return FrameSurfaceStrength.Level5
                Case Else
                    Return FrameSurfaceStrength.Level6
            End Select
        End Function

        ''' <summary>
        ''' NaN, positive or negative infinity, and negative numbers all become 0; any other value
        ''' passes through unchanged.
        ''' </summary>
        Private Shared Function SafeNonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If
            Return value
        End Function

        ''' <summary>
        ''' Passed to the renderer as TitleNotchEnabled; it follows the same rule of no repaint when
        ''' the value is unchanged.
        ''' </summary>
        Public Property TitleNotchEnabled As Boolean
            Get
                Return _titleNotchEnabled
            End Get
            Set(value As Boolean)
                If _titleNotchEnabled = value Then
                    Return
                End If

                _titleNotchEnabled = value
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Passed to the renderer after ToRendererTitlePlateStrength converts it.
        ''' </summary>
        Public Property TitlePlateStrength As GroupBoxTitlePlateStrength
            Get
                Return _titlePlateStrength
            End Get
            Set(value As GroupBoxTitlePlateStrength)
                If _titlePlateStrength = value Then
                    Return
                End If

                _titlePlateStrength = value
                InvalidateVisual()
            End Set
        End Property

        Public Property TitleLift As Single
            Get
                Return _titleLift
            End Get
            Set(value As Single)
                ' NaN or infinity falls back to 0.38 before clamping; otherwise the value is
                ' clamped to the range 0 to 1, so 1.5 becomes 1.0 and -0.2 becomes 0.0.
                Dim nextValue = value
                If Single.IsNaN(nextValue) OrElse Single.IsInfinity(nextValue) Then
                    nextValue = 0.38F
                End If
                If nextValue < 0.0F Then
                    nextValue = 0.0F
                End If
                If nextValue > 1.0F Then
                    nextValue = 1.0F
                End If

                ' Uses the same 0.001 tolerance as the padding setters, so tiny float changes do
                ' not cause a repaint.
                If Math.Abs(_titleLift - nextValue) < 0.001F Then
                    Return
                End If

                _titleLift = nextValue
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Premium is the fallback, so only Soft and Strong are matched explicitly.
        ''' </summary>
        Private Shared Function ToRendererTitlePlateStrength(value As GroupBoxTitlePlateStrength) As DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength
            Select Case value
                Case GroupBoxTitlePlateStrength.Soft
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength.Soft
                Case GroupBoxTitlePlateStrength.Strong
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength.Strong
                Case Else
                    Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength.Premium
            End Select
        End Function

    End Class

End Namespace
