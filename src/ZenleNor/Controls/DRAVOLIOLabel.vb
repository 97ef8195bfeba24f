' Draws a non-interactive text label with SkiaSharp and reports its size to the layout system.
' Property setters normalize input through DRAVOLIOLabelTypographyPolicy, then either repaint only
' (color, role, alignment) or also drop the cached text layouts. Render insets the bounds by
' DPI-scaled padding and clips to them, then picks DrawSingleLine or DrawMultiLine. Each builds a
' paint with CreateResolvedPaint, reads its text from a per-instance layout cache keyed on text,
' width, theme, DPI and typography inputs, and draws at pixel-rounded positions. Layout requests
' go through MeasureIntrinsicSize, which measures in pixels via MeasurePreferredSize and converts
' to DIP when a theme context exists, and otherwise asks the text measure gateway.
Imports SkiaSharp

Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Math

Imports ZenleNor.Architecture
Imports ZenleNor.General
Imports ZenleNor.Composition
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.TextRendering
Imports ZenleNor.Values.DRAVOLIOTypography
Imports ZenleNor.RuntimeEnvironment

Namespace ZenleNor.Controls
    Public NotInheritable Class DRAVOLIOLabel
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once, when the type is first used. If this call throws, the type initializer
        ''' fails and every later use of DRAVOLIOLabel throws TypeInitializationException.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOLabel))

        ''' <summary>
        ''' Guards _typefaceCache, which is Shared and so read and written by every label instance
        ''' on any thread that resolves a typeface.
        ''' </summary>
        Private Shared ReadOnly _typefaceLock As New Object()
        ''' <summary>
        ''' Maps a normalized font weight to the typeface built for it, so each weight is looked up
        ''' by family name at most once per process.
        ''' </summary>
        Private Shared ReadOnly _typefaceCache As New Dictionary(Of Integer, SKTypeface)()

        ''' <summary>
        ''' Always holds normalized text: both the constructor and the Text setter pass input
        ''' through NormalizeLabelText before storing it.
        ''' </summary>
        Private _text As String = String.Empty
        Private _labelVariant As DRAVOLIOLabelVariant = DRAVOLIOLabelVariant.Body
        Private _textStyle As DRAVOLIOTextStyle = DRAVOLIOTextStyle.Body
        Private _textRole As DRAVOLIOLabelTextRole = DRAVOLIOLabelTextRole.Primary
        Private _horizontalAlignment As DRAVOLIOHorizontalAlignment = DRAVOLIOHorizontalAlignment.Left
        Private _verticalAlignment As DRAVOLIOVerticalAlignment = DRAVOLIOVerticalAlignment.Center
        Private _paddingLeft As Single = 0F
        Private _paddingTop As Single = 0F
        Private _paddingRight As Single = 0F
        Private _paddingBottom As Single = 0F
        Private _multiLine As Boolean = False
        Private _wordWrap As Boolean = True
        ''' <summary>
        ''' Stored after NormalizeMaxLines and handed unchanged to BuildWrappedLines; it is also
        ''' part of the multi-line cache key.
        ''' </summary>
        Private _maxLines As Integer = 0
        ''' <summary>
        ''' Scales TextSize to give the multi-line row pitch in ResolveLineHeight; single-line
        ''' measurement and drawing do not use it.
        ''' </summary>
        Private _lineHeightMultiplier As Single = 1.25F

        ''' <summary>
        ''' Tells an explicit TextColor apart from none; while False, _textColor is ignored and the
        ''' policy picks the color from role, enabled state and theme.
        ''' </summary>
        Private _hasTextColor As Boolean = False
        Private _textColor As SKColor = SKColors.Transparent
        ''' <summary>
        ''' Zero keeps the size from the text style; a positive value is in DIP and is multiplied by
        ''' the DPI scale in CreateResolvedPaint.
        ''' </summary>
        Private _fontSizeDip As Single = 0F
        ''' <summary>
        ''' Zero keeps the text style's typeface; a positive value makes CreateResolvedPaint swap in
        ''' a typeface from the shared weight cache.
        ''' </summary>
        Private _fontWeight As Integer = 0

        ''' <summary>
        ''' Single-line layout cache: the inputs a fit was computed from, followed by its outputs
        ''' (fitted text and its pixel width). Valid is cleared by InvalidateTypographyLayoutCache.
        ''' </summary>
        Private _singleLineLayoutValid As Boolean
        Private _singleLineLayoutText As String = Nothing
        Private _singleLineLayoutWidthPx As Single
        Private _singleLineLayoutThemeStamp As Integer
        Private _singleLineLayoutDpi As Single
        Private _singleLineLayoutTextStyle As DRAVOLIOTextStyle
        Private _singleLineLayoutFontSizeDip As Single
        Private _singleLineLayoutFontWeight As Integer
        Private _singleLineLayoutFittedText As String = String.Empty
        Private _singleLineLayoutTextWidthPx As Single
        Private _singleLineLayoutEnvironmentStamp As DRAVOLIORuntimeEnvironmentStamp

        ''' <summary>
        ''' Multi-line layout cache with the same scheme plus wrap inputs (WordWrap, MaxLines,
        ''' multiplier) and outputs (lines, per-line widths, line height, total height, ascent,
        ''' descent).
        ''' </summary>
        Private _multiLineLayoutValid As Boolean
        Private _multiLineLayoutText As String = Nothing
        Private _multiLineLayoutWidthPx As Single
        Private _multiLineLayoutThemeStamp As Integer
        Private _multiLineLayoutDpi As Single
        Private _multiLineLayoutTextStyle As DRAVOLIOTextStyle
        Private _multiLineLayoutFontSizeDip As Single
        Private _multiLineLayoutFontWeight As Integer
        Private _multiLineLayoutWordWrap As Boolean
        Private _multiLineLayoutMaxLines As Integer
        Private _multiLineLayoutLineHeightMultiplier As Single
        Private _multiLineLayoutLines As String()
        Private _multiLineLayoutWidthsPx As Single()
        Private _multiLineLayoutLineHeightPx As Single
        Private _multiLineLayoutTotalHeightPx As Single
        Private _multiLineLayoutAscentPx As Single
        Private _multiLineLayoutDescentPx As Single
        Private _multiLineLayoutEnvironmentStamp As DRAVOLIORuntimeEnvironmentStamp

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The text is normalized here too, so a label built with text and one given the same text
        ''' through the setter hold identical strings.
        ''' </summary>
        Public Sub New(text As String)
            _text = DRAVOLIOLabelTypographyPolicy.NormalizeLabelText(text)
        End Sub

        ''' <summary>
        ''' Factory form of the text constructor; a null argument is passed straight to
        ''' NormalizeLabelText.
        ''' </summary>
        Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOLabel
            Return New DRAVOLIOLabel(text)
        End Function

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' Comparing after normalization means assigning input that normalizes to the
                ' current text raises no TextChanged and keeps the cached layouts.
                Dim normalizedText As String = DRAVOLIOLabelTypographyPolicy.NormalizeLabelText(value)
                If String.Equals(_text, normalizedText, StringComparison.Ordinal) Then Return

                _text = normalizedText
                ' TextChanged fires before the caches are invalidated; handlers that read Text see
                ' the new value.
                RaiseTextChanged()
                InvalidateTypographyLayoutCache()
            End Set
        End Property

        Public Property LabelVariant As DRAVOLIOLabelVariant
            Get
                Return _labelVariant
            End Get
            Set(value As DRAVOLIOLabelVariant)
                ' Setting a variant also overwrites _textStyle with the style mapped from it. A
                ' later TextStyle assignment wins, and re-assigning the same variant does not
                ' restore the mapped style because of the early return.
                Dim normalizedVariant As DRAVOLIOLabelVariant = DRAVOLIOLabelTypographyPolicy.NormalizeVariant(value)
                If _labelVariant = normalizedVariant Then Return

                _labelVariant = normalizedVariant
                _textStyle = DRAVOLIOLabelTypographyPolicy.ResolveTextStyleFromVariant(normalizedVariant)
                InvalidateTypographyLayoutCache()
            End Set
        End Property

        Public Property TextStyle As DRAVOLIOTextStyle
            Get
                Return _textStyle
            End Get
            Set(value As DRAVOLIOTextStyle)
                ' TextStyle changes font metrics, so both layout caches are dropped, not only the
                ' visual.
                If _textStyle = value Then Return

                _textStyle = value
                InvalidateTypographyLayoutCache()
            End Set
        End Property

        Public Property TextRole As DRAVOLIOLabelTextRole
            Get
                Return _textRole
            End Get
            Set(value As DRAVOLIOLabelTextRole)
                ' Role only affects the color chosen at paint time and is not part of any layout
                ' cache key, so a repaint is enough.
                Dim normalizedRole As DRAVOLIOLabelTextRole = DRAVOLIOLabelTypographyPolicy.NormalizeTextRole(value)
                If _textRole = normalizedRole Then Return

                _textRole = normalizedRole
                InvalidateVisual()
            End Set
        End Property

        <Obsolete("Use HorizontalAlignment instead. TextAlign is a compatibility alias and no longer exposes TypographyTextPrimitives.")>
        Friend Property TextAlign As DRAVOLIOHorizontalAlignment
            Get
                Return _horizontalAlignment
            End Get
            Set(value As DRAVOLIOHorizontalAlignment)
                ' Routes through HorizontalAlignment so the alias gets the same normalization and
                ' change check.
                HorizontalAlignment = value
            End Set
        End Property

        Public Property HorizontalAlignment As DRAVOLIOHorizontalAlignment
            Get
                Return _horizontalAlignment
            End Get
            Set(value As DRAVOLIOHorizontalAlignment)
                ' Alignment is applied at draw time in ResolveAlignedX, outside the cached
                ' layouts, so only a repaint is requested.
                Dim normalizedAlignment As DRAVOLIOHorizontalAlignment = DRAVOLIOLabelTypographyPolicy.NormalizeHorizontalAlignment(value)
                If _horizontalAlignment = normalizedAlignment Then Return

                _horizontalAlignment = normalizedAlignment
                InvalidateVisual()
            End Set
        End Property

        Public Property VerticalAlignment As DRAVOLIOVerticalAlignment
            Get
                Return _verticalAlignment
            End Get
            Set(value As DRAVOLIOVerticalAlignment)
                ' Vertical placement is computed at draw time from cached metrics, so the layouts
                ' stay valid.
                Dim normalizedAlignment As DRAVOLIOVerticalAlignment = DRAVOLIOLabelTypographyPolicy.NormalizeVerticalAlignment(value)
                If _verticalAlignment = normalizedAlignment Then Return

                _verticalAlignment = normalizedAlignment
                InvalidateVisual()
            End Set
        End Property

        Public Property MultiLine As Boolean
            Get
                Return _multiLine
            End Get
            Set(value As Boolean)
                ' Switching modes drops both caches; the cache for the mode not in use is
                ' recomputed when next needed.
                If _multiLine = value Then Return

                _multiLine = value
                InvalidateTypographyLayoutCache()
            End Set
        End Property

        Public Property WordWrap As Boolean
            Get
                Return _wordWrap
            End Get
            Set(value As Boolean)
                If _wordWrap = value Then Return

                _wordWrap = value
                InvalidateTypographyLayoutCache()
            End Set
        End Property

        Public Property MaxLines As Integer
            Get
                Return _maxLines
            End Get
            Set(value As Integer)
                Dim normalizedMaxLines As Integer = DRAVOLIOLabelTypographyPolicy.NormalizeMaxLines(value)
                If _maxLines = normalizedMaxLines Then Return

                _maxLines = normalizedMaxLines
                InvalidateTypographyLayoutCache()
            End Set
        End Property

        Public Property LineHeightMultiplier As Single
            Get
                Return _lineHeightMultiplier
            End Get
            Set(value As Single)
                Dim normalizedMultiplier As Single = DRAVOLIOLabelTypographyPolicy.NormalizeLineHeightMultiplier(value)
                ' Float values are compared with NearlyEqual, so changes smaller than 0.001 are
                ' ignored; a NaN from the policy never compares equal and always counts as a
                ' change.
                If NearlyEqual(_lineHeightMultiplier, normalizedMultiplier) Then Return

                _lineHeightMultiplier = normalizedMultiplier
                InvalidateTypographyLayoutCache()
            End Set
        End Property

        Public Property FontSize As Single
            Get
                Return _fontSizeDip
            End Get
            Set(value As Single)
                Dim normalizedSize As Single = DRAVOLIOLabelTypographyPolicy.NormalizeFontSize(value)
                If NearlyEqual(_fontSizeDip, normalizedSize) Then Return

                _fontSizeDip = normalizedSize
                InvalidateTypographyLayoutCache()
            End Set
        End Property

        Public Property FontWeight As Integer
            Get
                Return _fontWeight
            End Get
            Set(value As Integer)
                Dim normalizedWeight As Integer = DRAVOLIOLabelTypographyPolicy.NormalizeFontWeight(value)
                If _fontWeight = normalizedWeight Then Return

                _fontWeight = normalizedWeight
                InvalidateTypographyLayoutCache()
            End Set
        End Property

        Public Property TextColor As SKColor
            Get
                Return _textColor
            End Get
            Set(value As SKColor)
                ' While no explicit color is set, the first assignment always takes effect, even
                ' when the value equals the Transparent placeholder.
                If _hasTextColor AndAlso _textColor.Equals(value) Then Return

                _textColor = value
                _hasTextColor = True
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property HasTextColor As Boolean
            Get
                Return _hasTextColor
            End Get
        End Property

        ''' <summary>
        ''' Returns the label to policy-resolved colors; the stored value is reset so a later
        ''' TextColor assignment is never skipped as equal.
        ''' </summary>
        Public Sub ClearTextColor()
            If Not _hasTextColor Then Return

            _hasTextColor = False
            _textColor = SKColors.Transparent
            InvalidateVisual()
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property PaddingLeft As Single
            Get
                Return _paddingLeft
            End Get
            Set(value As Single)
                ' Each side setter keeps the other three sides and sanitizes only the side being
                ' set; NaN, infinity and negatives become 0.
                SetPaddingCore(SafeNonNegative(value), _paddingTop, _paddingRight, _paddingBottom)
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property PaddingTop As Single
            Get
                Return _paddingTop
            End Get
            Set(value As Single)
                SetPaddingCore(_paddingLeft, SafeNonNegative(value), _paddingRight, _paddingBottom)
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property PaddingRight As Single
            Get
                Return _paddingRight
            End Get
            Set(value As Single)
                SetPaddingCore(_paddingLeft, _paddingTop, SafeNonNegative(value), _paddingBottom)
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property PaddingBottom As Single
            Get
                Return _paddingBottom
            End Get
            Set(value As Single)
                SetPaddingCore(_paddingLeft, _paddingTop, _paddingRight, SafeNonNegative(value))
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetPadding(all As Single)
            Dim normalizedAll As Single = SafeNonNegative(all)
            SetPaddingCore(normalizedAll, normalizedAll, normalizedAll, normalizedAll)
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetPadding(horizontal As Single, vertical As Single)
            Dim normalizedHorizontal As Single = SafeNonNegative(horizontal)
            Dim normalizedVertical As Single = SafeNonNegative(vertical)
            ' Horizontal applies to left and right, vertical to top and bottom.
            SetPaddingCore(normalizedHorizontal, normalizedVertical, normalizedHorizontal, normalizedVertical)
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetPadding(left As Single, top As Single, right As Single, bottom As Single)
            SetPaddingCore(SafeNonNegative(left), SafeNonNegative(top), SafeNonNegative(right), SafeNonNegative(bottom))
        End Sub

        Friend Sub SetBounds(bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        ''' <summary>
        ''' Width and height are clamped at zero before the right and bottom edges are built, so
        ''' x=10 with width -5 gives a zero-width rect at 10 rather than an inverted one.
        ''' </summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            SetLocalLayoutBoundsInternal(
                New SKRect(
                    x,
                    y,
                    x + Math.Max(0F, width),
                    y + Math.Max(0F, height)))
        End Sub

        ''' <summary>
        ''' Fluent helpers: each applies the change through the normal setter path and returns this
        ''' same instance for chaining.
        ''' </summary>
        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOLabel
            SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOLabel
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOLabel
            Text = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOLabel
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' A max width of 0 means unconstrained: no wrapping width is available, so even a
        ''' multi-line label is measured as one line.
        ''' </summary>
        Friend Function MeasurePreferredSize(ctx As JalriRexContext) As SKSize
            Return MeasurePreferredSize(ctx, 0F)
        End Function

        ''' <summary>
        ''' Returns pixels, not DIP: padding and max width are multiplied by the DPI scale. Returns
        ''' Empty when the context, its typography or the paint is missing.
        ''' </summary>
        Friend Function MeasurePreferredSize(ctx As JalriRexContext, maxWidthDip As Single) As SKSize
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return SKSize.Empty

            Using paint As SKPaint = CreateResolvedPaint(ctx)
                If paint Is Nothing Then Return SKSize.Empty

                Dim scale As Single = PixelSnap.SafeDpi(ctx.Dpi)
                ' Example at scale 2 with 4 DIP padding on each side and maxWidthDip 100: padding
                ' is 16 px, max width 200 px, text width 184 px.
                Dim horizontalPaddingPx As Single = (_paddingLeft + _paddingRight) * scale
                Dim verticalPaddingPx As Single = (_paddingTop + _paddingBottom) * scale
                Dim maxWidthPx As Single = If(maxWidthDip > 0F, maxWidthDip * scale, 0F)
                Dim availableTextWidthPx As Single = Math.Max(0F, maxWidthPx - horizontalPaddingPx)

                ' Wrapping needs more than 1 px of text width; at 1 px or less (including the
                ' unconstrained case) the single-line branch below is used.
                If _multiLine AndAlso availableTextWidthPx > 1F Then
                    Dim lines As List(Of String) = BuildLines(_text, paint, availableTextWidthPx)
                    ' No wrapped lines gives a size made only of the padding.
                    If lines.Count = 0 Then Return New SKSize(horizontalPaddingPx, verticalPaddingPx)

                    ' The measured width is the widest wrapped line, not the wrap width, so a
                    ' short text reports less than the space it was offered.
                    Dim maxLineWidth As Single = 0F
                    For Each line In lines
                        maxLineWidth = Math.Max(maxLineWidth, DRAVOLIOShapedText.MeasureWidth(line, paint))
                    Next

                    ' Height uses ResolveTotalTextHeight, i.e. line count times the
                    ' multiplier-aware line height used when drawing.
                    Return New SKSize(
                        maxLineWidth + horizontalPaddingPx,
                        ResolveTotalTextHeight(paint, lines.Count) + verticalPaddingPx)
                End If

                ' The single-line branch uses the text as rendered on one line, and its height is
                ' descent minus ascent with no line-height multiplier, unlike the multi-line
                ' branch.
                Dim textWidthPx As Single = DRAVOLIOShapedText.MeasureWidth(DRAVOLIOLabelTypographyPolicy.ResolveRenderableText(_text, False), paint)
                Dim metrics As SKFontMetrics = paint.FontMetrics
                Dim lineHeightPx As Single = Math.Max(0F, metrics.Descent - metrics.Ascent)

                Return New SKSize(
                    textWidthPx + horizontalPaddingPx,
                    lineHeightPx + verticalPaddingPx)
            End Using
        End Function

        ''' <summary>
        ''' Both layout entry points run a full MeasureIntrinsicSize and keep one part of the
        ''' result, so asking for preferred and minimum sizes measures twice.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Desired size is measured first because the minimum for wrapping text is derived from it;
        ''' padding is passed separately and the maximum size is unbounded.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim availableWidthDip As Single = resolvedContext.AvailableSize.Width

            Dim desiredSize As SKSize = ResolveIntrinsicDesiredSize(resolvedContext, availableWidthDip)
            Dim minSize As SKSize = ResolveIntrinsicMinimumSize(resolvedContext, desiredSize)
            Dim padding As New DRAVOLIOLayoutInset(_paddingLeft, _paddingTop, _paddingRight, _paddingBottom)
            Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                _multiLine OrElse _wordWrap,
                False,
                padding,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Function ResolveIntrinsicDesiredSize(
            context As DRAVOLIOSizeContext,
            availableWidthDip As Single) As SKSize
            ' Non-positive or infinite available widths collapse to 0, which MeasurePreferredSize
            ' treats as unconstrained.
            Dim measureWidthDip As Single = 0F
            If availableWidthDip > 0F AndAlso Not Single.IsInfinity(availableWidthDip) Then
                measureWidthDip = availableWidthDip
            End If

            ' With a theme context the pixel measurement is reused and converted to DIP, keeping
            ' measurement consistent with the paint used for drawing.
            If context IsNot Nothing AndAlso context.ThemeContext IsNot Nothing Then
                Return PixelSizeToLogicalSize(
                    MeasurePreferredSize(context.ThemeContext, measureWidthDip),
                    context.ThemeContext)
            End If

            ' Without a theme context the gateway measures the style's text directly; it receives
            ' the raw available width (not the collapsed one), and wraps only when both MultiLine
            ' and WordWrap are on.
            Dim textMeasureWidthDip As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveLabelTextMeasureWidth(
                availableWidthDip,
                _paddingLeft,
                _paddingRight)
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveLabelDesiredSize(
                DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context?.IntegrationContext,
                    DRAVOLIOLabelTypographyPolicy.ResolveRenderableText(_text, _multiLine),
                    _textStyle,
                    textMeasureWidthDip,
                    _multiLine AndAlso _wordWrap).Size,
                _paddingLeft,
                _paddingTop,
                _paddingRight,
                _paddingBottom)
        End Function

        Private Function ResolveIntrinsicMinimumSize(context As DRAVOLIOSizeContext, desiredSize As SKSize) As SKSize
            ' Minimum size is the desired size measured with no width limit, except for wrapping
            ' multi-line text handled below.
            Dim unconstrainedDesiredSize As SKSize = ResolveIntrinsicDesiredSize(context, 0F)
            ' For wrapping multi-line text, the minimum height is a single line. The width is the
            ' smaller of the width-constrained desired and single-line widths, never negative.
            If _multiLine AndAlso _wordWrap Then
                ' Measures the whole text on one unwrapped line with padding, to get a single-line
                ' height and width.
                Dim singleLineDesiredSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveLabelDesiredSize(
                    DRAVOLIOLayoutTextMeasureGateway.Measure(
                        context?.IntegrationContext,
                        DRAVOLIOLabelTypographyPolicy.ResolveRenderableText(_text, False),
                        _textStyle,
                        Single.PositiveInfinity,
                        False).Size,
                    _paddingLeft,
                    _paddingTop,
                    _paddingRight,
                    _paddingBottom)
                ' Example: wrapped desired width 120 and single-line size 300 x 20 give a minimum
                ' of 120 x 20, so the label may shrink to one line's height but not wider than its
                ' wrapped width.
                Return New SKSize(
                    Math.Max(
                        0F,
                        Math.Min(desiredSize.Width, singleLineDesiredSize.Width)),
                    Math.Max(0F, singleLineDesiredSize.Height))
            End If

            Return unconstrainedDesiredSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing layout context is replaced by the default from EnsureContext rather than
            ' failing.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Divides pixel sizes by the DPI scale to get DIP: 200 x 40 px at scale 2 gives 100 x 20;
        ''' results are clamped at zero.
        ''' </summary>
        Private Shared Function PixelSizeToLogicalSize(
            sizePx As SKSize,
            ctx As JalriRexContext) As SKSize
            If ctx Is Nothing Then Return SKSize.Empty

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Guards the division when SafeDpi still yields a non-positive value.
            If dpi <= 0F Then dpi = 1F

            Return New SKSize(
                Math.Max(0F, sizePx.Width / dpi),
                Math.Max(0F, sizePx.Height / dpi))
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Empty text returns before any paint is created, so nothing is measured or cached for
            ' it.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse String.IsNullOrEmpty(_text) Then Return
            ' Bounds of 1 px or less on either axis are treated as nothing to draw.
            If pixelBounds.Width <= 1F OrElse pixelBounds.Height <= 1F Then Return

            Dim scale As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Padding is stored in DIP and scaled here; at scale 1.5 a 4 DIP left padding moves
            ' the text area 6 px right.
            Dim drawBounds As New SKRect(
                pixelBounds.Left + _paddingLeft * scale,
                pixelBounds.Top + _paddingTop * scale,
                pixelBounds.Right - _paddingRight * scale,
                pixelBounds.Bottom - _paddingBottom * scale)

            If drawBounds.Width <= 1F OrElse drawBounds.Height <= 1F Then Return

            ' The clip is pushed inside Save and undone in Finally, so it never leaks to later
            ' drawing even if text drawing throws.
            Dim restoreCount As Integer = canvas.Save()
            Try
                ' Clipping keeps overflowing text, such as centered text wider than the area,
                ' inside the padded rect.
                canvas.ClipRect(drawBounds, SKClipOperation.Intersect, True)

                If _multiLine Then
                    DrawMultiLine(canvas, ctx, drawBounds)
                Else
                    DrawSingleLine(canvas, ctx, drawBounds)
                End If
            Finally
                canvas.RestoreToCount(restoreCount)
            End Try
        End Sub

        ''' <summary>
        ''' The label takes neither keyboard nor pointer focus and asks to be left out of pointer
        ''' routing.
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

        Private Sub DrawSingleLine(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect)
            ' The paint is created per draw and disposed at the end of the Using block; only its
            ' results, not the paint, are cached.
            Using paint As SKPaint = CreateResolvedPaint(ctx)
                If paint Is Nothing Then Return

                Dim renderedText As String = String.Empty
                Dim renderedTextWidthPx As Single = 0F
                ResolveSingleLineLayout(ctx, bounds.Width, paint, renderedText, renderedTextWidthPx)
                ' An empty fitted text (for example when the area is 1 px wide or less) draws
                ' nothing.
                If renderedText.Length = 0 Then Return

                Dim x As Single = ResolveAlignedX(bounds, renderedTextWidthPx, renderedText, ctx)
                ' Single-line vertical placement is delegated to the policy's ResolveBaseline with
                ' the current vertical alignment.
                Dim baselineY As Single = ResolveSingleLineBaseline(bounds, paint)
                DrawResolvedLabelText(canvas, renderedText, x, baselineY, paint)
            End Using
        End Sub

        Private Sub DrawMultiLine(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect)
            Using paint As SKPaint = CreateResolvedPaint(ctx)
                If paint Is Nothing Then Return

                Dim lines() As String = Nothing
                Dim widths() As Single = Nothing
                Dim lineHeightPx As Single = 0F
                Dim totalHeightPx As Single = 0F
                Dim ascentPx As Single = 0F
                Dim descentPx As Single = 0F
                ' The returned arrays are the cache's own arrays; this method only reads them.
                ResolveMultiLineLayout(ctx, bounds.Width, paint, lines, widths, lineHeightPx, totalHeightPx, ascentPx, descentPx)
                If lines Is Nothing OrElse lines.Length = 0 Then Return

                Dim firstBaselineY As Single

                ' SkiaSharp ascent is negative, so subtracting it moves the first baseline below
                ' the block top. Example: bounds 0 to 100, ascent -12, 3 lines of 20 px (total
                ' 60): Top gives 12, Bottom gives 52, Center gives 50 - 30 + 12 = 32.
                Select Case _verticalAlignment
                    Case DRAVOLIOVerticalAlignment.Top
                        firstBaselineY = bounds.Top - ascentPx
                    Case DRAVOLIOVerticalAlignment.Bottom
                        firstBaselineY = bounds.Bottom - totalHeightPx - ascentPx
                    Case Else
                        firstBaselineY = bounds.MidY - totalHeightPx * 0.5F - ascentPx
                End Select

                For i As Integer = 0 To lines.Length - 1
                    ' Empty lines are not drawn but still advance the baseline below, so blank
                    ' lines keep their vertical space.
                    Dim line As String = If(lines(i), String.Empty)
                    If line.Length > 0 Then
                        ' Uses the cached width when present and measures the line only if the
                        ' widths array is missing or shorter.
                        Dim lineWidth As Single = If(widths IsNot Nothing AndAlso i < widths.Length, widths(i), DRAVOLIOShapedText.MeasureWidth(line, paint))
                        Dim x As Single = ResolveAlignedX(bounds, lineWidth, line, ctx)
                        DrawResolvedLabelText(canvas, line, x, firstBaselineY, paint)
                    End If

                    firstBaselineY += lineHeightPx
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Produces the text to draw on one line within maxWidthPx and its pixel width, reusing the
        ''' previous result when nothing that affects it changed. Width of 1 px or less yields empty
        ''' output without touching the cache.
        ''' </summary>
        Private Sub ResolveSingleLineLayout(
            ctx As JalriRexContext,
            maxWidthPx As Single,
            paint As SKPaint,
            ByRef fittedText As String,
            ByRef textWidthPx As Single)
            fittedText = String.Empty
            textWidthPx = 0F

            If ctx Is Nothing OrElse paint Is Nothing OrElse maxWidthPx <= 1F Then Return

            Dim renderableText As String = DRAVOLIOLabelTypographyPolicy.ResolveRenderableText(_text, False)
            ' The environment stamp includes the text direction, so a change of direction for the
            ' same context is a cache miss.
            Dim expectedEnvironmentStamp As DRAVOLIORuntimeEnvironmentStamp =
                DRAVOLIORuntimeEnvironmentStampBuilder.FromThemeContextAndTextDirection(
                    ctx,
                    DRAVOLIOShapedText.IsRtl(renderableText)).Build()
            ' Cheap text and width checks come first; the full comparison of environment, theme
            ' stamp, DPI, style, size and weight runs only if they match.
            If _singleLineLayoutValid AndAlso
               String.Equals(_singleLineLayoutText, renderableText, StringComparison.Ordinal) AndAlso
               NearlyEqual(_singleLineLayoutWidthPx, maxWidthPx) Then
                ' A stamp that was never stored is compared as Empty instead of failing on null.
                If (If(_singleLineLayoutEnvironmentStamp, DRAVOLIORuntimeEnvironmentStamp.Empty).SameAs(expectedEnvironmentStamp)) AndAlso
                   _singleLineLayoutThemeStamp = ctx.ThemeStamp AndAlso
                   NearlyEqual(_singleLineLayoutDpi, PixelSnap.SafeDpi(ctx.Dpi)) AndAlso
                   _singleLineLayoutTextStyle = _textStyle AndAlso
                   NearlyEqual(_singleLineLayoutFontSizeDip, _fontSizeDip) AndAlso
                   _singleLineLayoutFontWeight = _fontWeight Then
                    fittedText = _singleLineLayoutFittedText
                    textWidthPx = _singleLineLayoutTextWidthPx
                    Return
                End If
            End If

            ' Any miss recomputes the fit with DRAVOLIOTextCore.FitEllipsis and measures it; an
            ' empty fit keeps width 0.
            fittedText = DRAVOLIOTextCore.FitEllipsis(renderableText, maxWidthPx, paint)
            If fittedText.Length > 0 Then
                textWidthPx = DRAVOLIOShapedText.MeasureWidth(fittedText, paint)
            End If

            ' Every input that fed the fit is recorded, including the width and DPI checked on the
            ' next call.
            _singleLineLayoutValid = True
            _singleLineLayoutText = renderableText
            _singleLineLayoutWidthPx = maxWidthPx
            _singleLineLayoutThemeStamp = ctx.ThemeStamp
            _singleLineLayoutDpi = PixelSnap.SafeDpi(ctx.Dpi)
            _singleLineLayoutTextStyle = _textStyle
            _singleLineLayoutFontSizeDip = _fontSizeDip
            _singleLineLayoutFontWeight = _fontWeight
            _singleLineLayoutFittedText = fittedText
            _singleLineLayoutTextWidthPx = textWidthPx
            _singleLineLayoutEnvironmentStamp = expectedEnvironmentStamp
        End Sub

        ''' <summary>
        ''' Multi-line counterpart of ResolveSingleLineLayout: wraps the text to maxWidthPx and
        ''' returns lines, per-line widths and vertical metrics, reusing the cached result when all
        ''' inputs match.
        ''' </summary>
        Private Sub ResolveMultiLineLayout(
            ctx As JalriRexContext,
            maxWidthPx As Single,
            paint As SKPaint,
            ByRef lines() As String,
            ByRef widths() As Single,
            ByRef lineHeightPx As Single,
            ByRef totalHeightPx As Single,
            ByRef ascentPx As Single,
            ByRef descentPx As Single)
            lines = Nothing
            widths = Nothing
            lineHeightPx = 0F
            totalHeightPx = 0F
            ascentPx = 0F
            descentPx = 0F

            If ctx Is Nothing OrElse paint Is Nothing OrElse maxWidthPx <= 1F Then Return

            Dim renderableText As String = DRAVOLIOLabelTypographyPolicy.ResolveRenderableText(_text, True)
            Dim expectedEnvironmentStamp As DRAVOLIORuntimeEnvironmentStamp =
                DRAVOLIORuntimeEnvironmentStampBuilder.FromThemeContextAndTextDirection(
                    ctx,
                    DRAVOLIOShapedText.IsRtl(renderableText)).Build()
            ' Besides the single-line key fields, WordWrap, MaxLines and the line-height
            ' multiplier must match, since they change the wrapped result.
            If _multiLineLayoutValid AndAlso
               String.Equals(_multiLineLayoutText, renderableText, StringComparison.Ordinal) AndAlso
               NearlyEqual(_multiLineLayoutWidthPx, maxWidthPx) Then
                If (If(_multiLineLayoutEnvironmentStamp, DRAVOLIORuntimeEnvironmentStamp.Empty).SameAs(expectedEnvironmentStamp)) AndAlso
                   _multiLineLayoutThemeStamp = ctx.ThemeStamp AndAlso
                   NearlyEqual(_multiLineLayoutDpi, PixelSnap.SafeDpi(ctx.Dpi)) AndAlso
                   _multiLineLayoutTextStyle = _textStyle AndAlso
                   NearlyEqual(_multiLineLayoutFontSizeDip, _fontSizeDip) AndAlso
                   _multiLineLayoutFontWeight = _fontWeight AndAlso
                   _multiLineLayoutWordWrap = _wordWrap AndAlso
                   _multiLineLayoutMaxLines = _maxLines AndAlso
                   NearlyEqual(_multiLineLayoutLineHeightMultiplier, _lineHeightMultiplier) Then
                    lines = _multiLineLayoutLines
                    widths = _multiLineLayoutWidthsPx
                    lineHeightPx = _multiLineLayoutLineHeightPx
                    totalHeightPx = _multiLineLayoutTotalHeightPx
                    ascentPx = _multiLineLayoutAscentPx
                    descentPx = _multiLineLayoutDescentPx
                    Return
                End If
            End If

            Dim wrappedLines As List(Of String) = BuildLines(renderableText, paint, maxWidthPx)
            ' An empty wrap result is cached too, with empty arrays and zero metrics, so repeated
            ' draws of such text skip BuildLines; callers see a zero-length array and draw
            ' nothing.
            If wrappedLines.Count = 0 Then
                _multiLineLayoutValid = True
                _multiLineLayoutText = renderableText
                _multiLineLayoutWidthPx = maxWidthPx
                _multiLineLayoutThemeStamp = ctx.ThemeStamp
                _multiLineLayoutDpi = PixelSnap.SafeDpi(ctx.Dpi)
                _multiLineLayoutTextStyle = _textStyle
                _multiLineLayoutFontSizeDip = _fontSizeDip
                _multiLineLayoutFontWeight = _fontWeight
                _multiLineLayoutWordWrap = _wordWrap
                _multiLineLayoutMaxLines = _maxLines
                _multiLineLayoutLineHeightMultiplier = _lineHeightMultiplier
                _multiLineLayoutLines = Array.Empty(Of String)()
                _multiLineLayoutWidthsPx = Array.Empty(Of Single)()
                _multiLineLayoutLineHeightPx = 0F
                _multiLineLayoutTotalHeightPx = 0F
                _multiLineLayoutAscentPx = 0F
                _multiLineLayoutDescentPx = 0F
                _multiLineLayoutEnvironmentStamp = expectedEnvironmentStamp
                lines = _multiLineLayoutLines
                widths = _multiLineLayoutWidthsPx
                Return
            End If

            ' Null entries from the wrapper are stored as empty strings, and empty lines get width
            ' 0 without measuring.
            Dim resolvedLines(wrappedLines.Count - 1) As String
            Dim resolvedWidths(wrappedLines.Count - 1) As Single
            For i As Integer = 0 To wrappedLines.Count - 1
                resolvedLines(i) = If(wrappedLines(i), String.Empty)
                If resolvedLines(i).Length > 0 Then
                    resolvedWidths(i) = DRAVOLIOShapedText.MeasureWidth(resolvedLines(i), paint)
                Else
                    resolvedWidths(i) = 0F
                End If
            Next

            Dim metrics As SKFontMetrics = paint.FontMetrics
            ' Line height is the pitch between baselines; the total height is line count times
            ' that pitch. Ascent and descent are taken raw from the paint.
            lineHeightPx = ResolveLineHeight(paint)
            totalHeightPx = ResolveTotalTextHeight(paint, resolvedLines.Length)
            ascentPx = metrics.Ascent
            descentPx = metrics.Descent

            _multiLineLayoutValid = True
            _multiLineLayoutText = renderableText
            _multiLineLayoutWidthPx = maxWidthPx
            _multiLineLayoutThemeStamp = ctx.ThemeStamp
            _multiLineLayoutDpi = PixelSnap.SafeDpi(ctx.Dpi)
            _multiLineLayoutTextStyle = _textStyle
            _multiLineLayoutFontSizeDip = _fontSizeDip
            _multiLineLayoutFontWeight = _fontWeight
            _multiLineLayoutWordWrap = _wordWrap
            _multiLineLayoutMaxLines = _maxLines
            _multiLineLayoutLineHeightMultiplier = _lineHeightMultiplier
            _multiLineLayoutLines = resolvedLines
            _multiLineLayoutWidthsPx = resolvedWidths
            _multiLineLayoutLineHeightPx = lineHeightPx
            _multiLineLayoutTotalHeightPx = totalHeightPx
            _multiLineLayoutAscentPx = ascentPx
            _multiLineLayoutDescentPx = descentPx
            _multiLineLayoutEnvironmentStamp = expectedEnvironmentStamp

            ' The outputs point at the newly cached arrays, so later cache hits return the same
            ' instances.
            lines = _multiLineLayoutLines
            widths = _multiLineLayoutWidthsPx
        End Sub

        Private Function BuildLines(
            text As String,
            paint As SKPaint,
            maxWidth As Single) As List(Of String)
            ' Wrapping rules live in the policy; this passes the label's current WordWrap and
            ' MaxLines with the given width.
            Return DRAVOLIOLabelTypographyPolicy.BuildWrappedLines(
                text,
                paint,
                maxWidth,
                _wordWrap,
                _maxLines)
        End Function

        Private Shared Sub DrawResolvedLabelText(
            canvas As SKCanvas,
            text As String,
            x As Single,
            baselineY As Single,
            paint As SKPaint)
            If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
            ' Both coordinates are rounded to whole pixels, midpoints away from zero (10.5 becomes
            ' 11, -10.5 becomes -11), to draw text on the pixel grid.
            Dim snappedX As Single = SnapLabelTextCoordinate(x)
            Dim snappedBaselineY As Single = SnapLabelTextCoordinate(baselineY)
            DRAVOLIOShapedText.Draw(canvas, text, snappedX, snappedBaselineY, paint)
        End Sub

        ''' <summary>
        ''' Builds a new paint the caller owns and must dispose. Returns Nothing when the context
        ''' lacks typography or the style yields no paint.
        ''' </summary>
        Private Function CreateResolvedPaint(ctx As JalriRexContext) As SKPaint
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return Nothing

            ' Color is resolved from enabled state, role and the explicit color flag, so disabling
            ' the label changes color without a layout change.
            Dim color As SKColor = DRAVOLIOLabelTypographyPolicy.ResolveTextColor(
                Enabled,
                _textRole,
                _hasTextColor,
                _textColor,
                ctx)

            Dim paint As SKPaint = ctx.Typography.CreatePaint(_textStyle, color)
            If paint Is Nothing Then Return Nothing

            Dim scale As Single = PixelSnap.SafeDpi(ctx.Dpi)

            ' A positive override replaces the style size, in DIP times the scale: 14 DIP at scale
            ' 1.5 gives 21 px.
            If _fontSizeDip > 0F Then
                paint.TextSize = _fontSizeDip * scale
            End If

            If _fontWeight > 0 Then
                ' A null typeface from the cache leaves the style's typeface in place.
                Dim typeface As SKTypeface = ResolveTypeface(_fontWeight)
                If typeface IsNot Nothing Then
                    paint.Typeface = typeface
                End If
            End If

            ' Snapping applies to the style size as well as an override, so measurement and
            ' drawing always use the same half-pixel size.
            paint.TextSize = SnapLabelTextSize(paint.TextSize)
            ConfigureLabelTextPaint(paint)

            Return paint
        End Function

        Private Function ResolveTextColor(ctx As JalriRexContext) As SKColor
            Return DRAVOLIOLabelTypographyPolicy.ResolveTextColor(
                Enabled,
                _textRole,
                _hasTextColor,
                _textColor,
                ctx)
        End Function

        Private Function ResolveAlignedX(
            bounds As SKRect,
            textWidth As Single,
            text As String,
            ctx As JalriRexContext) As Single
            ' The policy chooses the effective alignment from the requested one, the text and the
            ' context; the cases below only position the text.
            Dim effectiveAlignment As DRAVOLIOHorizontalAlignment =
                DRAVOLIOLabelTypographyPolicy.ResolveEffectiveHorizontalAlignment(_horizontalAlignment, text, ctx)

            ' Example with bounds 0 to 200 and text 80 wide: Center gives 60, Right gives 120,
            ' Left gives 0. Text wider than the bounds gets a negative offset and is clipped by
            ' Render.
            Select Case effectiveAlignment
                Case DRAVOLIOHorizontalAlignment.Center
                    Return bounds.MidX - textWidth * 0.5F

                Case DRAVOLIOHorizontalAlignment.Right
                    Return bounds.Right - textWidth

                Case Else
                    Return bounds.Left
            End Select
        End Function

        Private Function ResolveSingleLineBaseline(bounds As SKRect, paint As SKPaint) As Single
            Return DRAVOLIOLabelTypographyPolicy.ResolveBaseline(bounds, paint, _verticalAlignment)
        End Function

        Private Function ResolveLineHeight(paint As SKPaint) As Single
            Dim metrics As SKFontMetrics = paint.FontMetrics
            ' The pitch is the larger of the font's natural height (at least 1) and TextSize times
            ' the multiplier: size 16 with multiplier 1.25 and descent 4, ascent -15 gives max(19,
            ' 20) = 20.
            Return Math.Max(Math.Max(1F, metrics.Descent - metrics.Ascent), paint.TextSize * _lineHeightMultiplier)
        End Function

        Private Function ResolveTotalTextHeight(paint As SKPaint, lineCount As Integer) As Single
            ' Zero or negative counts give zero height instead of a negative value.
            If lineCount <= 0 Then Return 0F
            Return lineCount * ResolveLineHeight(paint)
        End Function

        Private Shared Sub ConfigureLabelTextPaint(paint As SKPaint)
            If paint Is Nothing Then Return
            paint.IsAntialias = True
            paint.IsDither = True
        End Sub

        ''' <summary>
        ''' Rounds to the nearest half pixel, midpoints away from zero: 13.3 becomes 13.5, 13.2
        ''' becomes 13.0. NaN and infinity fall back to 12 and non-positive sizes to 1, so the paint
        ''' never gets an unusable size.
        ''' </summary>
        Private Shared Function SnapLabelTextSize(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 12.0F
            If value <= 0F Then Return 1.0F
            Return CType(Math.Round(value * 2.0F, MidpointRounding.AwayFromZero) / 2.0R, Single)
        End Function

        Private Shared Function SnapLabelTextCoordinate(value As Single) As Single
            ' NaN or infinite coordinates are drawn at 0 instead of being passed to the canvas.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return CType(Math.Round(value, MidpointRounding.AwayFromZero), Single)
        End Function

        ''' <summary>
        ''' Looks up or builds the upright typeface for a normalized weight under the shared lock,
        ''' so concurrent labels build each weight once.
        ''' </summary>
        Private Shared Function ResolveTypeface(fontWeight As Integer) As SKTypeface
            Dim normalizedWeight As Integer = DRAVOLIOLabelTypographyPolicy.NormalizeFontWeight(fontWeight)

            SyncLock _typefaceLock
                If _typefaceCache.ContainsKey(normalizedWeight) Then
                    Return _typefaceCache(normalizedWeight)
                End If

                ' Width 5 is the normal width on SkiaSharp's font width scale; the second family
                ' name is tried only when the first lookup returns null.
                Dim typeface As SKTypeface = SKTypeface.FromFamilyName(
                    "Segoe UI Variable",
                    New SKFontStyle(normalizedWeight, 5, SKFontStyleSlant.Upright))

                If typeface Is Nothing Then
                    typeface = SKTypeface.FromFamilyName(
                        "Segoe UI",
                        New SKFontStyle(normalizedWeight, 5, SKFontStyleSlant.Upright))
                End If

                ' Whatever the lookups returned is cached, including null, so later calls for that
                ' weight return it without another lookup.
                _typefaceCache(normalizedWeight) = typeface
                Return typeface
            End SyncLock
        End Function

        Private Shared Function NormalizeFontWeight(value As Integer) As Integer
            Return DRAVOLIOLabelTypographyPolicy.NormalizeFontWeight(value)
        End Function

        Private Shared Function NormalizeNewLines(value As String) As String
            Return DRAVOLIOLabelTypographyPolicy.NormalizeLabelText(value)
        End Function

        ''' <summary>
        ''' Takes already sanitized values; a change of 0.001 or more on any side replaces all four
        ''' and drops the layout caches.
        ''' </summary>
        Private Sub SetPaddingCore(
            left As Single,
            top As Single,
            right As Single,
            bottom As Single)
            If NearlyEqual(_paddingLeft, left) AndAlso
               NearlyEqual(_paddingTop, top) AndAlso
               NearlyEqual(_paddingRight, right) AndAlso
               NearlyEqual(_paddingBottom, bottom) Then
                Return
            End If

            _paddingLeft = left
            _paddingTop = top
            _paddingRight = right
            _paddingBottom = bottom
            InvalidateTypographyLayoutCache()
        End Sub

        ''' <summary>
        ''' Clears both cache flags without releasing cached arrays or strings; each cache is
        ''' rebuilt on its next use, then a repaint is requested.
        ''' </summary>
        Private Sub InvalidateTypographyLayoutCache()
            _singleLineLayoutValid = False
            _multiLineLayoutValid = False
            InvalidateVisual()
        End Sub

        Private Shared Function SafeNonNegative(value As Single) As Single
            ' Maps NaN, infinity and negative values to 0 so padding never shrinks or shifts the
            ' text area the wrong way.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0F Then Return 0F
            Return value
        End Function

        Private Shared Function NearlyEqual(a As Single, b As Single) As Boolean
            ' Absolute tolerance of 0.001; any NaN operand makes the result False.
            Return Math.Abs(a - b) < 0.001F
        End Function

    End Class
End Namespace
