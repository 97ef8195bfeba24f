' Draws a non-interactive text label with SkiaSharp and reports its size to layout in DIPs, and
' also declares a small event-args type that carries a message box result. Property setters store
' DIP-based settings and call InvalidateVisual only when a value actually changes. Measurement and
' Render both start from CreateResolvedPaint, which combines the theme typography, a resolved text
' color and any font size or weight override; padding and font size are then multiplied by the
' context's DPI scale so all text work happens in pixels. Multi-line text goes through BuildLines,
' which wraps on spaces and tabs and enforces MaxLines, while single-line text is shortened with
' an ellipsis to fit the width. Every label instance shares one locked, per-weight typeface cache.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Components
Imports JalriRex.Composition
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.TextRendering
Imports JalriRex.Values
Imports JalriRex.Values.Typography

Namespace JalriRex.Controls

    ''' <summary>
    ''' Normalized JalriRex label control.
    ''' 
    ''' Label is a control-tree primitive. It delegates text metrics and complex
    ''' text shaping to DRAVOLIOShapedText.
    ''' 
    ''' DRAVOLIOLabel participates in the normalized pixel rendering pipeline:
    ''' - layout/model state remains DIP;
    ''' - Render receives pixel bounds and theme context;
    ''' - layout measurement returns logical DIP size for layout participation;
    ''' - single-line and multiline text share the same shaped text engine.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOLabel
        Inherits ControlsBase
        Implements IMASLayoutParticipant

        ''' <summary>
        ''' Shared ReadOnly, so the contract is resolved once for the type when the class is first
        ''' initialized, not per instance.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOLabel))

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(text As String)
            MyBase.New()
            ' A null argument is stored as an empty string, which keeps the rule that _text is
            ' never Nothing.
            _text = If(text, String.Empty)
        End Sub

        Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOLabel
            Return New DRAVOLIOLabel(text)
        End Function

        Private _text As String = String.Empty

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' Null becomes empty and the comparison is ordinal, so a change in culture or case
                ' folding never suppresses a real text change; TextChanged is raised before the
                ' visual is invalidated.
                Dim newValue As String = If(value, String.Empty)
                If Not String.Equals(_text, newValue, StringComparison.Ordinal) Then
                    _text = newValue
                    RaiseTextChanged()
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The variant and the style are kept separately: setting LabelVariant overwrites
        ''' _textStyle, but setting TextStyle leaves the variant as it was, so whichever is assigned
        ''' last decides the drawn style.
        ''' </summary>
        Private _labelVariant As DRAVOLIOLabelVariant = DRAVOLIOLabelVariant.Body
        Private _textStyle As TextStyle = TextStyle.Body

        Public Property LabelVariant As DRAVOLIOLabelVariant
            Get
                Return _labelVariant
            End Get
            Set(value As DRAVOLIOLabelVariant)
                If _labelVariant <> value Then
                    _labelVariant = value
                    ' The style is derived from the variant only here, at assignment time; see
                    ' ResolveTextStyleFromVariant for the mapping.
                    _textStyle = ResolveTextStyleFromVariant(value)
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Enum LabelTextRole
            Primary
            Secondary
            Muted
            Disabled
            Inverse
            OnBrandPrimary
            OnBrandPrimaryStrong
        End Enum

        ''' <summary>
        ''' Secondary is the default role, so an unconfigured label is drawn with the theme's
        ''' SecondaryText color.
        ''' </summary>
        Private _textRole As LabelTextRole = LabelTextRole.Secondary
        Public Property TextStyle As TextStyle
            Get
                Return _textStyle
            End Get
            Set(value As Values.Typography.TextStyle)
                If _textStyle <> value Then
                    _textStyle = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property TextRole As LabelTextRole
            Get
                Return _textRole
            End Get
            Set(value As LabelTextRole)
                If _textRole <> value Then
                    _textRole = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes the same field as HorizontalAlignment, so both properties always report
        ''' the same value.
        ''' </summary>
        <Obsolete("Use HorizontalAlignment instead. TextAlign is a compatibility alias and no longer exposes TypographyTextPrimitives.")>
        Public Property TextAlign As DRAVOLIOHorizontalAlignment
            Get
                Return _horizontalAlignment
            End Get
            Set(value As DRAVOLIOHorizontalAlignment)
                ' Route through the alignment property to preserve invalidation.
                HorizontalAlignment = value
            End Set
        End Property

        Private _horizontalAlignment As DRAVOLIOHorizontalAlignment = DRAVOLIOHorizontalAlignment.Left

        Public Property HorizontalAlignment As DRAVOLIOHorizontalAlignment
            Get
                Return _horizontalAlignment
            End Get
            Set(value As DRAVOLIOHorizontalAlignment)
                If _horizontalAlignment <> value Then
                    _horizontalAlignment = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        Private _verticalAlignment As DRAVOLIOVerticalAlignment = DRAVOLIOVerticalAlignment.Center

        Public Property VerticalAlignment As DRAVOLIOVerticalAlignment
            Get
                Return _verticalAlignment
            End Get
            Set(value As DRAVOLIOVerticalAlignment)
                If _verticalAlignment <> value Then
                    _verticalAlignment = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Padding is kept in DIPs and converted to pixels only when measuring or rendering, by
        ''' multiplying with the DPI scale.
        ''' </summary>
        Private _paddingLeft As Single = 0.0F
        Private _paddingTop As Single = 0.0F
        Private _paddingRight As Single = 0.0F
        Private _paddingBottom As Single = 0.0F

        Public Property PaddingLeft As Single
            Get
                Return _paddingLeft
            End Get
            Set(value As Single)
                ' Each single-side setter passes all four values through SetPaddingCore, so a NaN,
                ' infinite or negative input becomes 0 and the three untouched sides are resent
                ' unchanged.
                SetPaddingCore(SafeNonNegative(value), _paddingTop, _paddingRight, _paddingBottom)
            End Set
        End Property

        Public Property PaddingTop As Single
            Get
                Return _paddingTop
            End Get
            Set(value As Single)
                SetPaddingCore(_paddingLeft, SafeNonNegative(value), _paddingRight, _paddingBottom)
            End Set
        End Property

        Public Property PaddingRight As Single
            Get
                Return _paddingRight
            End Get
            Set(value As Single)
                SetPaddingCore(_paddingLeft, _paddingTop, SafeNonNegative(value), _paddingBottom)
            End Set
        End Property

        Public Property PaddingBottom As Single
            Get
                Return _paddingBottom
            End Get
            Set(value As Single)
                SetPaddingCore(_paddingLeft, _paddingTop, _paddingRight, SafeNonNegative(value))
            End Set
        End Property

        Public Sub SetPadding(all As Single)
            Dim value As Single = SafeNonNegative(all)
            SetPaddingCore(value, value, value, value)
        End Sub

        Public Sub SetPadding(horizontal As Single, vertical As Single)
            Dim h As Single = SafeNonNegative(horizontal)
            Dim v As Single = SafeNonNegative(vertical)
            ' Horizontal goes to left and right, vertical to top and bottom; e.g. SetPadding(8, 4)
            ' yields left 8, top 4, right 8, bottom 4.
            SetPaddingCore(h, v, h, v)
        End Sub

        Public Sub SetPadding(left As Single, top As Single, right As Single, bottom As Single)
            SetPaddingCore(SafeNonNegative(left),
                           SafeNonNegative(top),
                           SafeNonNegative(right),
                           SafeNonNegative(bottom))
        End Sub

        Public Sub SetBounds(bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        Public Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            ' Width and height are clamped at 0, so a negative size collapses the rectangle onto
            ' its origin instead of producing an inverted rect.
            BoundsLogical = New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height))
        End Sub

        Public Function WithBounds(bounds As SKRect) As DRAVOLIOLabel
            SetBounds(bounds)
            Return Me
        End Function

        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOLabel
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOLabel
            Text = value
            Return Me
        End Function

        ''' <summary>
        ''' Standardized measurement contract. Returns the pixel size without a width constraint.
        ''' </summary>
        Public Function MeasurePreferredSize(ctx As ThemeContext) As SKSize
            ' A width of 0 means no constraint, which also makes a multi-line label measure as a
            ' single line (see the availableTextWidthPx check in the overload below).
            Return MeasurePreferredSize(ctx, 0.0F)
        End Function

        ''' <summary>
        ''' Primary shaped-text measurement funnel.
        ''' MeasurePreferredSize receives ctx and maxWidthDip, internally converts to pixels, 
        ''' calls DRAVOLIOShapedText, and returns the size in pixels.
        ''' </summary>
        Public Function MeasurePreferredSize(ctx As ThemeContext, maxWidthDip As Single) As SKSize
            ' Without a theme context or typography there is no paint to measure with, so the size
            ' is empty rather than a guess.
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return SKSize.Empty

            Using paint As SKPaint = CreateResolvedPaint(ctx)
                If paint Is Nothing Then Return SKSize.Empty

                Dim scale As Single = PixelSnap.SafeDpi(ctx.Dpi)
                Dim horizontalPaddingPx As Single = (_paddingLeft + _paddingRight) * scale
                Dim verticalPaddingPx As Single = (_paddingTop + _paddingBottom) * scale
                ' Example at a scale of 1.5 with 4 DIP padding on each side: maxWidthDip 200 gives
                ' 300 px, horizontal padding 12 px, and 288 px left for text.
                Dim maxTextWidthPx As Single = If(maxWidthDip > 0.0F, maxWidthDip * scale, 0.0F)
                Dim availableTextWidthPx As Single = Math.Max(0.0F, maxTextWidthPx - horizontalPaddingPx)

                ' Wrapping only happens when multi-line is on and more than 1 px remains;
                ' otherwise the whole text, newlines included, is measured as one line below.
                If _multiLine AndAlso availableTextWidthPx > 1.0F Then
                    Dim lines As List(Of String) = BuildLines(_text, paint, availableTextWidthPx)
                    ' No lines (for example empty text) still reports the padding so an empty
                    ' label keeps its padded size.
                    If lines.Count = 0 Then Return New SKSize(horizontalPaddingPx, verticalPaddingPx)

                    Dim maxWidthPx As Single = 0.0F
                    For Each line As String In lines
                        ' The widest wrapped line sets the width, not the constraint, so a short
                        ' wrapped text can report less than maxWidthDip.
                        maxWidthPx = Math.Max(maxWidthPx, DRAVOLIOShapedText.MeasureWidth(line, paint))
                    Next

                    Return New SKSize(maxWidthPx + horizontalPaddingPx,
                                      ResolveTotalTextHeight(paint, lines.Count) + verticalPaddingPx)
                End If

                Dim singleLineWidthPx As Single = DRAVOLIOShapedText.MeasureWidth(_text, paint)
                Dim metrics As SKFontMetrics = paint.FontMetrics
                ' Single-line height is the font's ascent-to-descent span; Skia reports ascent as
                ' negative, so Descent - Ascent is positive, e.g. 4 - (-12) = 16 px.
                Dim singleLineHeightPx As Single = Math.Max(0.0F, metrics.Descent - metrics.Ascent)
                Return New SKSize(singleLineWidthPx + horizontalPaddingPx,
                                  singleLineHeightPx + verticalPaddingPx)
            End Using
        End Function

        Public Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' With no theme context the label reports a fixed fallback of 120 by 28 DIPs instead
            ' of measuring.
            If context Is Nothing OrElse context.ThemeContext Is Nothing Then Return New SKSize(120.0F, 28.0F)

            Dim maxWidthDip As Single = 0.0F
            ' Zero, negative or infinite available width is treated as unconstrained by leaving
            ' maxWidthDip at 0.
            If context.AvailableSize.Width > 0.0F AndAlso Not Single.IsInfinity(context.AvailableSize.Width) Then
                maxWidthDip = context.AvailableSize.Width
            End If

            ' MeasurePreferredSize works in pixels, so the result is divided by the scale to hand
            ' layout a DIP size: 288 px at 1.5 becomes 192 DIPs.
            Return PixelSizeToLogicalSize(MeasurePreferredSize(context.ThemeContext, maxWidthDip), context.ThemeContext)
        End Function

        Public Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            ' Word-wrapped multi-line text uses the width-constrained preferred size, so the
            ' minimum width never exceeds it.
            If context Is Nothing OrElse context.ThemeContext Is Nothing Then Return SKSize.Empty
            ' Wrapped text can shrink to the available width, so its minimum equals the
            ' constrained preferred size; every other configuration takes its minimum from the
            ' unconstrained measurement below.
            If _multiLine AndAlso _wordWrap Then Return GetPreferredLayoutSize(context)
            ' Otherwise min size is the unconstrained preferred size.
            Return PixelSizeToLogicalSize(MeasurePreferredSize(context.ThemeContext, 0.0F), context.ThemeContext)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Empty text draws nothing, while measurement still reports the padding, so an empty
            ' label takes space but stays blank.
            If String.IsNullOrEmpty(_text) Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim scale As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Padding is applied in pixels using the same scale as measurement, so the drawn text
            ' area matches what layout was told.
            Dim textBounds As New SKRect(
                pixelBounds.Left + _paddingLeft * scale,
                pixelBounds.Top + _paddingTop * scale,
                pixelBounds.Right - _paddingRight * scale,
                pixelBounds.Bottom - _paddingBottom * scale)

            ' A padded area of 1 px or less in either direction is skipped rather than drawn and
            ' clipped to nothing.
            If textBounds.Width <= 1.0F OrElse textBounds.Height <= 1.0F Then Return

            ' The save count is restored in Finally so the clip never leaks into later drawing on
            ' the shared canvas, even if drawing throws.
            Dim saved As Integer = canvas.Save()
            Try
                ' The clip keeps ellipsized or overflowing lines, and centered text wider than the
                ' area, inside the padded bounds; the final True requests anti-aliased clip edges.
                canvas.ClipRect(textBounds, SKClipOperation.Intersect, True)

                If _multiLine Then
                    DrawMultiLine(canvas, ctx, textBounds)
                Else
                    DrawSingleLine(canvas, ctx, textBounds)
                End If

            Finally
                canvas.RestoreToCount(saved)
            End Try
        End Sub

        ''' <summary>
        ''' Labels are display-only: they never take keyboard or pointer focus, and
        ''' ExcludeFromPointerRouting lets pointer input fall through to whatever lies beneath.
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

        Private Sub DrawSingleLine(canvas As SKCanvas,
                                   ctx As ThemeContext,
                                   bounds As SKRect)
            Using paint As SKPaint = CreateResolvedPaint(ctx)
                If paint Is Nothing Then Return

                ' The text is first shortened to the available width; an empty result means
                ' nothing could fit and nothing is drawn.
                Dim visibleText As String = DRAVOLIOTextCore.FitEllipsis(_text, bounds.Width, paint)
                If visibleText.Length = 0 Then Return

                ' The width of the shortened text, not of the full text, drives alignment so that
                ' centered or right-aligned ellipsized text stays inside the bounds.
                Dim textWidth As Single = DRAVOLIOShapedText.MeasureWidth(visibleText, paint)
                Dim x As Single = ResolveAlignedX(bounds, textWidth)
                Dim baselineY As Single = ResolveSingleLineBaseline(bounds, paint)

                ' Simple LTR ASCII text bypasses complex shaping.
                ' RTL and non-ASCII text still goes through DRAVOLIOShapedText.
                DrawResolvedLabelText(canvas, visibleText, x, baselineY, paint)
            End Using
        End Sub

        Private Sub DrawMultiLine(canvas As SKCanvas,
                                  ctx As ThemeContext,
                                  bounds As SKRect)
            Using paint As SKPaint = CreateResolvedPaint(ctx)
                If paint Is Nothing Then Return

                ' Lines are rebuilt on every render from the current bounds width, so resizing the
                ' label rewraps the text without needing a new measurement.
                Dim lines As List(Of String) = BuildLines(_text, paint, bounds.Width)
                If lines.Count = 0 Then Return

                Dim metrics As SKFontMetrics = paint.FontMetrics
                Dim lineHeight As Single = ResolveLineHeight(paint)
                Dim totalHeight As Single = ResolveTotalTextHeight(paint, lines.Count)
                Dim firstBaseline As Single

                Select Case _verticalAlignment
                    Case DRAVOLIOVerticalAlignment.Top
                        ' Ascent is negative, so subtracting it moves the first baseline down by
                        ' the glyph height above the baseline; e.g. top 10 and ascent -12 give
                        ' baseline 22.
                        firstBaseline = bounds.Top - metrics.Ascent

                    Case DRAVOLIOVerticalAlignment.Bottom
                        ' The block of totalHeight is placed so its bottom meets the bounds, and
                        ' the first baseline sits one ascent below the block's top.
                        firstBaseline = bounds.Bottom - totalHeight - metrics.Ascent

                    Case Else
                        ' Any alignment other than Top or Bottom centers the whole block of lines
                        ' around the vertical middle of the bounds.
                        firstBaseline = bounds.MidY - totalHeight * 0.5F - metrics.Ascent
                End Select

                For Each lineText As String In lines
                    ' Blank lines from empty paragraphs are not drawn but still advance the
                    ' baseline below, keeping paragraph gaps.
                    If lineText.Length > 0 Then
                        Dim lineWidth As Single = DRAVOLIOShapedText.MeasureWidth(lineText, paint)
                        Dim x As Single = ResolveAlignedX(bounds, lineWidth)
                        DrawResolvedLabelText(canvas, lineText, x, firstBaseline, paint)
                    End If

                    ' Each line steps by the resolved line height, matching the height
                    ' ResolveTotalTextHeight used for positioning.
                    firstBaseline += lineHeight
                Next
            End Using
        End Sub

        Private Function BuildLines(text As String,
                                    paint As SKPaint,
                                    maxWidth As Single) As List(Of String)
            Dim result As New List(Of String)
            ' CR/LF variants are unified first so the splits below only need to look for LF.
            Dim normalized As String = NormalizeNewLines(If(text, String.Empty))

            ' Returns no lines for empty text or a width of 1 px or less; callers treat zero lines
            ' as nothing to draw.
            If normalized.Length = 0 OrElse maxWidth <= 1.0F Then Return result

            ' MaxLines 0 means unlimited, expressed here as Integer.MaxValue so the count checks
            ' below need no special case.
            Dim maxLinesValue As Integer = If(_maxLines <= 0, Integer.MaxValue, _maxLines)

            If Not _wordWrap Then
                Dim nowrapLines As String() = normalized.Split(New Char() {ChrW(10)})

                For lineIndex As Integer = 0 To nowrapLines.Length - 1
                    Dim lineText As String = nowrapLines(lineIndex)
                    If result.Count >= maxLinesValue Then Exit For
                    ' Without wrapping, each hard line keeps its leading spaces, loses trailing
                    ' whitespace and is shortened on its own with an ellipsis.
                    result.Add(DRAVOLIOTextCore.FitEllipsis(lineText.TrimEnd(), maxWidth, paint))
                Next

                ApplyFinalEllipsisIfNeeded(result, maxWidth, paint)
                Return result
            End If

            Dim paragraphs As String() = normalized.Split(New Char() {ChrW(10)})

            For paragraphIndex As Integer = 0 To paragraphs.Length - 1
                Dim paragraph As String = paragraphs(paragraphIndex)
                If result.Count >= maxLinesValue Then Exit For

                If paragraph.Length = 0 Then
                    result.Add(String.Empty)
                Else
                    ' Splitting on space and tab with empty entries removed collapses runs of
                    ' whitespace to single spaces and drops leading indentation; a paragraph of
                    ' only spaces therefore yields no line at all, unlike an empty paragraph.
                    Dim words As String() = paragraph.Split(
                        New Char() {ChrW(32), ChrW(9)},
                        StringSplitOptions.RemoveEmptyEntries)

                    Dim currentLine As String = String.Empty

                    For wordIndex As Integer = 0 To words.Length - 1
                        If result.Count >= maxLinesValue Then Exit For
                        Dim word As String = words(wordIndex)
                        ' Words are rejoined with a single space, so the measured candidate is
                        ' exactly the text that will be drawn for the line.
                        Dim candidate As String = If(currentLine.Length = 0, word, currentLine & " " & word)

                        ' Greedy fill: the word joins the current line while the joined text fits.
                        ' Example with room for two words: "aa bb cc" becomes "aa bb" then "cc".
                        If DRAVOLIOShapedText.MeasureWidth(candidate, paint) <= maxWidth Then
                            currentLine = candidate
                        Else
                            If currentLine.Length > 0 Then
                                result.Add(currentLine)
                                currentLine = String.Empty
                            End If

                            If result.Count >= maxLinesValue Then Exit For

                            ' A single word wider than the line is not broken; it gets a line of
                            ' its own, ellipsized, and the next word starts a fresh line.
                            If DRAVOLIOShapedText.MeasureWidth(word, paint) > maxWidth Then
                                result.Add(DRAVOLIOTextCore.FitEllipsis(word, maxWidth, paint))
                            Else
                                currentLine = word
                            End If
                        End If
                    Next

                    ' The limit is checked again after the word loop so a paragraph cut short by
                    ' MaxLines does not append its leftover partial line.
                    If result.Count >= maxLinesValue Then Exit For
                    If currentLine.Length > 0 Then result.Add(currentLine)
                End If
            Next

            ApplyFinalEllipsisIfNeeded(result, maxWidth, paint)
            Return result
        End Function

        Private Sub ApplyFinalEllipsisIfNeeded(lines As List(Of String),
                                               maxWidth As Single,
                                               paint As SKPaint)
            ' Nothing to trim when MaxLines is 0 (unlimited) or there are no lines.
            If lines Is Nothing OrElse lines.Count = 0 OrElse _maxLines <= 0 Then Return

            If lines.Count > _maxLines Then
                lines.RemoveRange(_maxLines, lines.Count - _maxLines)
            End If

            If lines.Count = _maxLines Then
                ' When the line budget is used up, the last line is passed through FitEllipsis
                ' again so that cut-off text is marked on the final visible line.
                lines(lines.Count - 1) = DRAVOLIOTextCore.FitEllipsis(lines(lines.Count - 1), maxWidth, paint)
            End If
        End Sub

        Private Shared Sub DrawResolvedLabelText(canvas As SKCanvas,
                                                 text As String,
                                                 x As Single,
                                                 baselineY As Single,
                                                 paint As SKPaint)
            If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then Return

            ' Fast path only for non-RTL text whose characters are all at or below code 126.
            ' Anything else, including DEL and all non-ASCII, goes through DRAVOLIOShapedText.
            If IsSimpleLeftToRightText(text) Then
                canvas.DrawText(text, x, baselineY, paint)
                Return
            End If

            DRAVOLIOShapedText.Draw(canvas, text, x, baselineY, paint)
        End Sub

        Private Shared Function IsSimpleLeftToRightText(text As String) As Boolean
            ' Empty text counts as simple, although DrawResolvedLabelText already returns early
            ' for empty strings.
            If String.IsNullOrEmpty(text) Then Return True
            ' Right-to-left detection comes first, so any RTL text always takes the shaped path
            ' regardless of its characters.
            If DRAVOLIOShapedText.IsRtl(text) Then Return False

            For Each ch As Char In text
                Dim value As Integer = AscW(ch)
                If value < 0 OrElse value > 126 Then Return False
            Next

            Return True
        End Function

        ''' <summary>
        ''' Returns a new paint that the caller owns; every caller wraps it in Using so it is
        ''' disposed after each measure or draw.
        ''' </summary>
        Private Function CreateResolvedPaint(ctx As ThemeContext) As SKPaint
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return Nothing

            Dim resolvedColor As SKColor = ResolveTextColor(ctx)
            Dim paint As SKPaint = ctx.Typography.CreatePaint(_textStyle, resolvedColor)
            If paint Is Nothing Then Return Nothing

            Dim scaleVal As Single = PixelSnap.SafeDpi(ctx.Dpi)

            ' A FontSize of 0 keeps the size chosen by the text style; a positive DIP size is
            ' scaled to pixels, e.g. 14 DIPs at a scale of 1.5 gives 21 px.
            If _fontSizeDip > 0.0F Then
                paint.TextSize = _fontSizeDip * scaleVal
            End If

            ' FontWeight 0 means keep the style's typeface; a failed typeface lookup also leaves
            ' it unchanged.
            If _fontWeight > 0 Then
                Dim typeface As SKTypeface = ResolveTypeface(_fontWeight)
                If typeface IsNot Nothing Then
                    paint.Typeface = typeface
                End If
            End If

            Return paint
        End Function

        Private Function ResolveTextColor(ctx As ThemeContext) As SKColor
            ' Precedence: an explicit TextColor beats everything, including the disabled state;
            ' without a theme the fallback is black; a disabled control then uses DisabledText
            ' whatever its role.
            If _hasTextColor Then Return _textColor
            If ctx?.TextColorTheme Is Nothing Then Return SKColors.Black

            Dim colors As ITextColorTheme = ctx.TextColorTheme

            If Not Enabled Then Return colors.DisabledText

            Select Case _textRole
                Case LabelTextRole.Primary
                    Return colors.PrimaryText

                Case LabelTextRole.Secondary
                    Return colors.SecondaryText

                Case LabelTextRole.Muted
                    Return colors.MutedText

                Case LabelTextRole.Disabled
                    Return colors.DisabledText

                Case LabelTextRole.Inverse
                    Return colors.InverseText

                Case LabelTextRole.OnBrandPrimary
                    Return colors.OnBrandPrimaryText

                Case LabelTextRole.OnBrandPrimaryStrong
                    Return colors.OnBrandPrimaryStrongText

                Case Else
                    Return colors.SecondaryText
            End Select
        End Function

        Private Function ResolveAlignedX(bounds As SKRect,
                                         textWidth As Single) As Single
            Select Case _horizontalAlignment
                Case DRAVOLIOHorizontalAlignment.Center
                    ' Centering subtracts half the text width from the midpoint, so text wider
                    ' than the bounds starts left of them and is trimmed equally by the render
                    ' clip.
                    Return bounds.MidX - textWidth * 0.5F

                Case DRAVOLIOHorizontalAlignment.Right
                    Return bounds.Right - textWidth

                Case Else
                    Return bounds.Left
            End Select
        End Function

        Private Function ResolveSingleLineBaseline(bounds As SKRect,
                                                   paint As SKPaint) As Single
            Dim metrics As SKFontMetrics = paint.FontMetrics

            Select Case _verticalAlignment
                Case DRAVOLIOVerticalAlignment.Top
                    ' Top places the glyph top at the bounds top: baseline = top - ascent.
                    Return bounds.Top - metrics.Ascent

                Case DRAVOLIOVerticalAlignment.Bottom
                    ' Bottom puts the descent line on the bounds bottom, so descenders stay
                    ' inside.
                    Return bounds.Bottom - metrics.Descent

                Case Else
                    ' Centers the ascent-to-descent box: with MidY 50, ascent -12 and descent 4
                    ' the baseline is 50 - (-8)/2 = 54, so the glyph box runs from 42 to 58 around
                    ' 50.
                    Return bounds.MidY - (metrics.Ascent + metrics.Descent) * 0.5F
            End Select
        End Function

        Private Function ResolveLineHeight(paint As SKPaint) As Single
            Dim metrics As SKFontMetrics = paint.FontMetrics
            ' The font's own height is floored at 1 px so the line step can never be zero or
            ' negative.
            Dim fontLineHeight As Single = Math.Max(1.0F, metrics.Descent - metrics.Ascent)
            Dim multipliedHeight As Single = paint.TextSize * _lineHeightMultiplier
            ' The larger of font height and size times multiplier wins; e.g. TextSize 16 with 1.25
            ' gives 20, which beats a font height of 18.6.
            Return Math.Max(fontLineHeight, multipliedHeight)
        End Function

        Private Function ResolveTotalTextHeight(paint As SKPaint,
                                                lineCount As Integer) As Single
            ' Zero or negative counts give 0 height; otherwise every line uses the same height,
            ' with no special case for the last one.
            If lineCount <= 0 Then Return 0.0F
            Return lineCount * ResolveLineHeight(paint)
        End Function

        Private Sub SetPaddingCore(left As Single,
                                   top As Single,
                                   right As Single,
                                   bottom As Single)
            ' Changes under 0.001 on every side are ignored, so resetting padding to nearly the
            ' same values causes no redraw.
            If NearlyEqual(_paddingLeft, left) AndAlso
               NearlyEqual(_paddingTop, top) AndAlso
               NearlyEqual(_paddingRight, right) AndAlso
               NearlyEqual(_paddingBottom, bottom) Then Return

            _paddingLeft = left
            _paddingTop = top
            _paddingRight = right
            _paddingBottom = bottom
            InvalidateVisual()
        End Sub

        Private Shared Function PixelSizeToLogicalSize(sizePx As SKSize,
                                                       ctx As ThemeContext) As SKSize
            If ctx Is Nothing Then Return SKSize.Empty

            Dim scale As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' A second guard against a non-positive scale so the division below can never divide
            ' by zero.
            If scale <= 0.0F Then scale = 1.0F

            Return New SKSize(
                Math.Max(0.0F, sizePx.Width / scale),
                Math.Max(0.0F, sizePx.Height / scale))
        End Function

        Private Shared Function ResolveTextStyleFromVariant(value As DRAVOLIOLabelVariant) As TextStyle
            Select Case value
                ' Title and Heading share the Title style, and Subtitle shares Body; unknown
                ' variants fall back to Body.
                Case DRAVOLIOLabelVariant.Title
                    Return TextStyle.Title
                Case DRAVOLIOLabelVariant.Heading
                    Return TextStyle.Title
                Case DRAVOLIOLabelVariant.Subtitle
                    Return TextStyle.Body
                Case DRAVOLIOLabelVariant.Body
                    Return TextStyle.Body
                Case DRAVOLIOLabelVariant.Caption
                    Return TextStyle.Small
                Case DRAVOLIOLabelVariant.Micro
                    Return TextStyle.Micro
                Case DRAVOLIOLabelVariant.Button
                    Return TextStyle.Button
                Case DRAVOLIOLabelVariant.TopBarTitle
                    Return TextStyle.TopBarTitle
                Case Else
                    Return TextStyle.Body
            End Select
        End Function

        Private Shared Function NormalizeFontWeight(value As Integer) As Integer
            If value <= 0 Then Return 0
            ' Zero or negative means no weight override; anything else is clamped to 100-900, so
            ' 50 becomes 100 and 1000 becomes 900.
            Return Math.Min(900, Math.Max(100, value))
        End Function

        Private Shared Function NormalizeNewLines(value As String) As String
            ' CRLF is replaced before lone CR, so "a" CR LF "b" becomes a single LF rather than
            ' two line breaks.
            Return (If(value, String.Empty)).Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10))
        End Function

        Private Shared Function SafeNonNegative(value As Single) As Single
            ' Used for all padding inputs: NaN, infinities and negatives all become 0.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        Private Shared Function NearlyEqual(a As Single, b As Single) As Boolean
            ' Tolerance used to avoid redraws for float-level noise in padding, line-height and
            ' font-size setters.
            Return Math.Abs(a - b) < 0.001F
        End Function


        ''' <summary>
        ''' Multi-line is off and wrapping is on by default, so WordWrap takes effect only once
        ''' MultiLine is set.
        ''' </summary>
        Private _maxLines As Integer = 0
        Private _lineHeightMultiplier As Single = 1.25F
        Private _multiLine As Boolean = False
        Private _wordWrap As Boolean = True

        Public Property MultiLine As Boolean
            Get
                Return _multiLine
            End Get
            Set(value As Boolean)
                If _multiLine <> value Then
                    _multiLine = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property WordWrap As Boolean
            Get
                Return _wordWrap
            End Get
            Set(value As Boolean)
                If _wordWrap <> value Then
                    _wordWrap = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property MaxLines As Integer
            Get
                Return _maxLines
            End Get
            Set(value As Integer)
                ' Negative values are clamped to 0, which means unlimited lines.
                Dim newValue As Integer = Math.Max(0, value)
                If _maxLines <> newValue Then
                    _maxLines = newValue
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property LineHeightMultiplier As Single
            Get
                Return _lineHeightMultiplier
            End Get
            Set(value As Single)
                ' Anything non-finite or zero/negative is treated as the default
                ' font-lineheight multiplier so a caller-supplied error value
                ' never collapses the layout to zero pixels.
                Dim newValue As Single =
                    If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F,
                       1.25F, value)
                If Not NearlyEqual(_lineHeightMultiplier, newValue) Then
                    _lineHeightMultiplier = newValue
                    InvalidateVisual()
                End If
            End Set
        End Property

        Private _fontSizeDip As Single = 0.0F
        Private _fontWeight As Integer = 0
        Private _textColor As SKColor = SKColors.Transparent
        Private _hasTextColor As Boolean = False

        Public Property FontSize As Single
            Get
                Return _fontSizeDip
            End Get
            Set(value As Single)
                ' NaN, infinities and negatives become 0, which CreateResolvedPaint treats as
                ' keeping the style's font size.
                Dim newValue As Single =
                    If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F,
                       0.0F, value)
                If Not NearlyEqual(_fontSizeDip, newValue) Then
                    _fontSizeDip = newValue
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property FontWeight As Integer
            Get
                Return _fontWeight
            End Get
            Set(value As Integer)
                ' Normalizing before comparing means, e.g., 950 and 900 count as the same weight
                ' and do not trigger a redraw.
                Dim newValue As Integer = NormalizeFontWeight(value)
                If _fontWeight <> newValue Then
                    _fontWeight = newValue
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property TextColor As SKColor
            Get
                Return _textColor
            End Get
            Set(value As SKColor)
                ' The flag check lets the first assignment count as a change even when the color
                ' equals the stored default, so setting Transparent explicitly still overrides the
                ' theme.
                If Not _hasTextColor OrElse Not _textColor.Equals(value) Then
                    _textColor = value
                    _hasTextColor = True
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public ReadOnly Property HasTextColor As Boolean
            Get
                Return _hasTextColor
            End Get
        End Property

        Public Sub ClearTextColor()
            If _hasTextColor Then
                _hasTextColor = False
                ' Clearing returns color resolution to the theme and role; the stored color is
                ' reset only to keep the field in a known state.
                _textColor = SKColors.Transparent
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Shared by every label and guarded by _typefaceLock, since the dictionary is not safe for
        ''' concurrent writers.
        ''' </summary>
        Private Shared ReadOnly _typefaceCache As New Dictionary(Of Integer, SKTypeface)
        Private Shared ReadOnly _typefaceLock As New Object

        Private Shared Function ResolveTypeface(fontWeight As Integer) As SKTypeface
            ' The key is normalized so callers passing out-of-range weights share the clamped
            ' entry.
            Dim key As Integer = NormalizeFontWeight(fontWeight)

            SyncLock _typefaceLock
                If _typefaceCache.ContainsKey(key) Then
                    Return _typefaceCache(key)
                End If

                ' A preferred family is tried first, then a fallback family with the same weight,
                ' width and slant.
                Dim typeface As SKTypeface =
                    SKTypeface.FromFamilyName("Segoe UI Variable",
                        New SKFontStyle(key, SKFontStyleWidth.Normal, SKFontStyleSlant.Upright))

                If typeface Is Nothing Then
                    typeface =
                        SKTypeface.FromFamilyName("Segoe UI",
                            New SKFontStyle(key, SKFontStyleWidth.Normal, SKFontStyleSlant.Upright))
                End If

                ' The result is stored even if both lookups returned Nothing, so each weight is
                ' requested from the font system at most once.
                _typefaceCache(key) = typeface
                Return typeface
            End SyncLock
        End Function

    End Class

    ''' <summary>
    ''' Provides completion state for a message box.
    ''' </summary>
    Friend NotInheritable Class MessageBoxCompletedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Gets the resulting message box options selected by the user.
        ''' </summary>
        ''' <value>
        ''' The resulting message box options selected by the user.
        ''' </value>
        Public ReadOnly Property Result As MessageBoxResult

        ''' <summary>
        ''' Creates and initializes a new instance of a MessageBoxCompletedEventArgs class.
        ''' </summary>
        ''' <param name="result">The resulting message box options selected by the user.</param>
        Public Sub New(ByVal result As MessageBoxResult)
            ' The property is ReadOnly and auto-implemented, so the constructor assigns its
            ' generated backing field directly.
            _Result = result
        End Sub
    End Class

End Namespace
