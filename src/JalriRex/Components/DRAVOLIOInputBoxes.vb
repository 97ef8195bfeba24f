' Three Skia-drawn input boxes share a base class and add their own input rules: a numeric box, a
' password box with a show/hide toggle, and a file-path box. The numeric and path boxes override
' the base FilterIncomingText hook, and their option setters re-run the same filtering on the
' current text, so changing a rule rewrites text already entered. The password box instead
' reserves a right-hand strip, paints an eye toggle there and tracks hover and press state through
' the mouse overrides. Each class offers chainable With/As methods that set a property and return
' the same instance.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Text
Imports SkiaSharp
Imports JalriRex.Layout
Imports JalriRex.General
Imports JalriRex.Architecture
Imports System.IO
Imports System.Windows.Forms
Imports JalriRex.Theming

Namespace JalriRex.Components

    ''' <summary>
    ''' Text box that keeps its text as an optional sign, digits and at most one decimal separator.
    ''' IntegerValue and DoubleValue parse that text back into numbers on demand. Nothing numeric is
    ''' cached; the text is the only state.
    ''' </summary>
    Public NotInheritable Class DRAVOLIONumericTextBox
        Inherits DRAVOLIOInputBoxSkiaBase

        ''' <summary>
        ''' Resolved once, when the type is first initialized; if resolution throws, the type cannot
        ''' be initialized and no instance can be created.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIONumericTextBox))

        ''' <summary>
        ''' Defaults accept negative whole numbers with "." as the separator; the Double constructor
        ''' and AllowDecimalNumbers switch decimals on.
        ''' </summary>
        Private _allowNegative As Boolean = True
        Private _allowDecimal As Boolean = False
        Private _decimalSeparator As Char = "."c

        Public Sub New()
        End Sub

        Public Sub New(value As Integer)
            SetIntegerValue(value)
        End Sub

        Public Sub New(value As Double)
            ' The field is set directly rather than through AllowDecimal, so decimal mode is
            ' already on when the formatted text arrives and the setter's renormalization of the
            ' still-empty text is skipped.
            _allowDecimal = True
            SetDoubleValue(value)
        End Sub

        Public Shared Function [Default]() As DRAVOLIONumericTextBox
            Return New DRAVOLIONumericTextBox()
        End Function

        Public Shared Function Create() As DRAVOLIONumericTextBox
            Return New DRAVOLIONumericTextBox()
        End Function

        ''' <summary>
        ''' Converts position plus size into a left/top/right/bottom rectangle, e.g. (10, 20, 100,
        ''' 30) becomes (10, 20, 110, 50).
        ''' </summary>
        Public Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            BoundsLogical = New SKRect(x, y, x + width, y + height)
        End Sub

        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIONumericTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithPlaceholder(value As String) As DRAVOLIONumericTextBox
            Placeholder = If(value, String.Empty)
            Return Me
        End Function

        Public Function WithMaxLength(value As Integer) As DRAVOLIONumericTextBox
            ' Negative lengths are clamped to zero before reaching the base property.
            MaxLength = Math.Max(0, value)
            Return Me
        End Function

        Public Function WithIntegerValue(value As Integer) As DRAVOLIONumericTextBox
            SetIntegerValue(value)
            Return Me
        End Function

        Public Function WithDoubleValue(value As Double) As DRAVOLIONumericTextBox
            SetDoubleValue(value)
            Return Me
        End Function

        Public Function AllowDecimalNumbers() As DRAVOLIONumericTextBox
            AllowDecimal = True
            Return Me
        End Function

        Public Function AllowOnlyInteger() As DRAVOLIONumericTextBox
            AllowDecimal = False
            Return Me
        End Function

        Public Function AllowNegativeNumbers() As DRAVOLIONumericTextBox
            AllowNegative = True
            Return Me
        End Function

        Public Function DisallowNegativeNumbers() As DRAVOLIONumericTextBox
            AllowNegative = False
            Return Me
        End Function

        Public Function WithDecimalSeparator(value As Char) As DRAVOLIONumericTextBox
            DecimalSeparator = value
            Return Me
        End Function

        Public Function AsReadOnly() As DRAVOLIONumericTextBox
            [ReadOnly] = True
            Return Me
        End Function

        Public Function AsEditable() As DRAVOLIONumericTextBox
            [ReadOnly] = False
            Return Me
        End Function

        Public Function WithValidation(state As TextInput.DRAVOLIOTextValidationState,
                                       Optional message As String = Nothing) As DRAVOLIONumericTextBox
            SetValidation(state, message)
            Return Me
        End Function

        Public Function WithoutValidation() As DRAVOLIONumericTextBox
            ClearValidation()
            Return Me
        End Function

        Public Function ShowValidation(value As Boolean) As DRAVOLIONumericTextBox
            ShowValidationIndicator = value
            Return Me
        End Function

        Public Function OnTextChanged(handler As Action(Of String)) As DRAVOLIONumericTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' The wrapping lambda is not kept anywhere, so this subscription cannot be removed
            ' later with RemoveHandler.
            AddHandler TextChanged, Sub(sender, e) handler(Text)
            Return Me
        End Function

        Public Function OnValueChanged(handler As Action(Of Double?)) As DRAVOLIONumericTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' Fires on every text change and passes the parsed DoubleValue, which is Nothing for
            ' empty or unparsable text such as a lone "-".
            AddHandler TextChanged, Sub(sender, e) handler(DoubleValue)
            Return Me
        End Function

        Public Function FocusInput() As DRAVOLIONumericTextBox
            FocusText()
            Return Me
        End Function

        Public Function SelectTextAll() As DRAVOLIONumericTextBox
            SelectAll()
            Return Me
        End Function

        Public Function ClearValue() As DRAVOLIONumericTextBox
            Clear()
            Return Me
        End Function

        Public Property AllowNegative As Boolean
            Get
                Return _allowNegative
            End Get
            Set(value As Boolean)
                ' No-op when unchanged; otherwise the current text is refiltered, e.g. turning
                ' negatives off changes "-5" to "5".
                If _allowNegative = value Then Return
                _allowNegative = value
                NormalizeCurrentText()
            End Set
        End Property

        Public Property AllowDecimal As Boolean
            Get
                Return _allowDecimal
            End Get
            Set(value As Boolean)
                ' Turning decimals off merges the digits rather than truncating, e.g. "3.75"
                ' becomes "375".
                If _allowDecimal = value Then Return
                _allowDecimal = value
                NormalizeCurrentText()
            End Set
        End Property

        Public Property DecimalSeparator As Char
            Get
                Return _decimalSeparator
            End Get
            Set(value As Char)
                ' Any separator other than "." or "," is silently ignored. On a real change the
                ' refilter rewrites the existing separator, so "1.5" becomes "1,5".
                If value <> "."c AndAlso value <> ","c Then Return
                If _decimalSeparator = value Then Return
                _decimalSeparator = value
                NormalizeCurrentText()
            End Set
        End Property

        Public ReadOnly Property IntegerValue As Integer?
            Get
                ' Whitespace-only text gives Nothing. Text that fails to parse also gives Nothing:
                ' "1.5" (Integer style allows no decimal point), a lone "-", or values beyond
                ' Integer range such as "99999999999".
                If String.IsNullOrWhiteSpace(Text) Then Return Nothing
                Dim parsed As Integer
                If Integer.TryParse(NormalizeForParsing(Text),
                                    NumberStyles.Integer,
                                    CultureInfo.InvariantCulture,
                                    parsed) Then
                    Return parsed
                End If
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property DoubleValue As Double?
            Get
                ' Same approach as IntegerValue, but with Float style the separator is accepted
                ' once NormalizeForParsing has turned "," into "." for the invariant culture, e.g.
                ' "2,5" reads as 2.5.
                If String.IsNullOrWhiteSpace(Text) Then Return Nothing
                Dim parsed As Double
                If Double.TryParse(NormalizeForParsing(Text),
                                   NumberStyles.Float,
                                   CultureInfo.InvariantCulture,
                                   parsed) Then
                    Return parsed
                End If
                Return Nothing
            End Get
        End Property

        Public Sub SetIntegerValue(value As Integer)
            ' Invariant formatting yields only digits and an optional leading "-", which the
            ' filter accepts.
            Text = value.ToString(CultureInfo.InvariantCulture)
        End Sub

        Public Sub SetDoubleValue(value As Double)
            ' A "0." pattern with 340 optional digits writes fixed-point without an exponent or
            ' trailing zeros: 1.5 gives "1.5", 2.0 gives "2" (the point is dropped), and 1E-05
            ' gives "0.00001".
            Dim s = value.ToString("0." & New String("#"c, 340), CultureInfo.InvariantCulture)
            ' The invariant "." is swapped for "," to match the active separator, so 1.5 shows as
            ' "1,5".
            If _decimalSeparator = ","c Then
                s = s.Replace("."c, ","c)
            End If
            Text = s
        End Sub

        ''' <summary>
        ''' No left icon and no reserved right width, so the text area has the full width.
        ''' </summary>
        Protected Overrides ReadOnly Property HasLeftIcon As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides ReadOnly Property RightReservedWidthDip As Single
            Get
                Return 0.0F
            End Get
        End Property

        Protected Overrides ReadOnly Property InteractionKindValue As Integer
            Get
                Return 16
            End Get
        End Property

        ''' <summary>
        ''' Scans left to right, keeping digits, a "-" only while nothing has been kept yet, and the
        ''' first "." or "," rewritten as the current separator. Examples: "-12.3.4" gives "-12.34",
        ''' "a-1" gives "-1", and "1-2" gives "12".
        ''' </summary>
        Protected Overrides Function FilterIncomingText(value As String) As String
            If String.IsNullOrEmpty(value) Then Return ""

            Dim source = value
            Dim sb As New StringBuilder(source.Length)
            Dim hasNegative As Boolean = False
            Dim hasDecimal As Boolean = False

            For i As Integer = 0 To source.Length - 1
                Dim ch = source(i)
                If Char.IsDigit(ch) Then
                    sb.Append(ch)
                ElseIf _allowNegative AndAlso ch = "-"c Then
                    If Not hasNegative AndAlso sb.Length = 0 Then
                        sb.Append(ch)
                        hasNegative = True
                    End If
                ElseIf _allowDecimal Then
                    If ch = "."c OrElse ch = ","c Then
                        If Not hasDecimal Then
                            sb.Append(_decimalSeparator)
                            hasDecimal = True
                        End If
                    End If
                End If
            Next

            ' Runs the second normalization pass over the filtered result.
            Return NormalizeNumericString(sb.ToString())
        End Function

        ''' <summary>
        ''' Shared by the option setters. Text is reassigned only when filtering changes it, so an
        ''' unchanged value raises no extra text change.
        ''' </summary>
        Private Sub NormalizeCurrentText()
            Dim normalized = FilterIncomingText(Text)
            If Not String.Equals(Text, normalized, StringComparison.Ordinal) Then
                Text = normalized
            End If
        End Sub

        ''' <summary>
        ''' Strips leading minus signs when negatives are off. With decimals off it deletes both
        ''' separator characters; otherwise it keeps the first current separator and deletes later
        ''' ones, e.g. "1,2,3" with "," gives "1,23".
        ''' </summary>
        Private Function NormalizeNumericString(value As String) As String
            If String.IsNullOrEmpty(value) Then Return ""

            Dim result = value

            If Not _allowNegative AndAlso result.StartsWith("-", StringComparison.Ordinal) Then
                ' TrimStart removes every leading "-", not just one.
                result = result.TrimStart("-"c)
            End If

            If Not _allowDecimal Then
                result = result.Replace(".", "")
                result = result.Replace(",", "")
                Return result
            End If

            Dim sepIndex = result.IndexOf(_decimalSeparator)
            If sepIndex >= 0 Then
                ' The integer part includes the separator itself (sepIndex + 1), so only
                ' separators after it are removed.
                Dim intPart = result.Substring(0, sepIndex + 1)
                Dim decimalPart = result.Substring(sepIndex + 1).Replace(_decimalSeparator.ToString(), "")
                result = intPart & decimalPart
            End If

            Return result
        End Function

        Private Function NormalizeForParsing(value As String) As String
            ' Null becomes empty and surrounding spaces are trimmed before the separator swap.
            Dim result = (If(value, "")).Trim()
            If result.Length = 0 Then Return ""
            If _decimalSeparator = ","c Then
                result = result.Replace(","c, "."c)
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Masked text box that draws an eye button in a reserved right strip. PasswordVisible maps
    ''' onto the base UseSystemPasswordChar flag, and the two private flags hold the button's hover
    ''' and pressed look between mouse events.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOPasswordTextBox
        Inherits DRAVOLIOInputBoxSkiaBase

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPasswordTextBox))

        Private _toggleHover As Boolean
        Private _togglePressed As Boolean
        ''' <summary>
        ''' Must stay equal in RightReservedWidthDip and GetToggleButtonRectPx so the painted strip
        ''' and the hit area line up. The stroke width is scaled by DPI in DrawEyeGlyph.
        ''' </summary>
        Private Const TOGGLE_RESERVED_WIDTH_DIP As Single = 34.0F
        Private Const EYE_STROKE_DIP As Single = 1.7F

        Public Event PasswordVisibilityChanged As EventHandler

        Public Sub New()
            Placeholder = "Password"
            ' Instances start masked, so PasswordVisible is False until shown.
            UseSystemPasswordChar = True
        End Sub

        Public Sub New(text As String)
            ' Chains to the parameterless constructor first so the placeholder and masking are in
            ' place before the text is assigned.
            Me.New()
            Me.Text = If(text, String.Empty)
        End Sub

        Public Shared Function [Default]() As DRAVOLIOPasswordTextBox
            Return New DRAVOLIOPasswordTextBox()
        End Function

        Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOPasswordTextBox
            Return New DRAVOLIOPasswordTextBox(If(text, String.Empty))
        End Function

        Public Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            BoundsLogical = New SKRect(x, y, x + width, y + height)
        End Sub

        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPasswordTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOPasswordTextBox
            Text = If(value, String.Empty)
            Return Me
        End Function

        Public Function WithPlaceholder(value As String) As DRAVOLIOPasswordTextBox
            Placeholder = If(value, String.Empty)
            Return Me
        End Function

        Public Function WithMaxLength(value As Integer) As DRAVOLIOPasswordTextBox
            MaxLength = Math.Max(0, value)
            Return Me
        End Function

        Public Function AsReadOnly() As DRAVOLIOPasswordTextBox
            [ReadOnly] = True
            Return Me
        End Function

        Public Function AsEditable() As DRAVOLIOPasswordTextBox
            [ReadOnly] = False
            Return Me
        End Function

        Public Function WithValidation(state As TextInput.DRAVOLIOTextValidationState,
                                       Optional message As String = Nothing) As DRAVOLIOPasswordTextBox
            SetValidation(state, message)
            Return Me
        End Function

        Public Function WithoutValidation() As DRAVOLIOPasswordTextBox
            ClearValidation()
            Return Me
        End Function

        Public Function ShowValidation(value As Boolean) As DRAVOLIOPasswordTextBox
            ShowValidationIndicator = value
            Return Me
        End Function

        Public Function OnTextChanged(handler As Action(Of String)) As DRAVOLIOPasswordTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler TextChanged, Sub(sender, e) handler(Text)
            Return Me
        End Function

        Public Function OnPasswordChanged(handler As Action(Of String)) As DRAVOLIOPasswordTextBox
            ' Alias of OnTextChanged; the handler receives the unmasked Text value.
            Return OnTextChanged(handler)
        End Function

        Public Function OnVisibilityChanged(handler As Action(Of Boolean)) As DRAVOLIOPasswordTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' The handler receives the new PasswordVisible value, which is already updated when
            ' the event is raised.
            AddHandler PasswordVisibilityChanged, Sub(sender, e) handler(PasswordVisible)
            Return Me
        End Function

        Public Function FocusInput() As DRAVOLIOPasswordTextBox
            FocusText()
            Return Me
        End Function

        Public Function SelectTextAll() As DRAVOLIOPasswordTextBox
            SelectAll()
            Return Me
        End Function

        Public Function ClearPassword() As DRAVOLIOPasswordTextBox
            Clear()
            Return Me
        End Function

        Public Property PasswordVisible As Boolean
            Get
                ' Visible means the base masking is off; the two are always inverses.
                Return Not UseSystemPasswordChar
            End Get
            Set(value As Boolean)
                ' Only a real change flips masking, raises PasswordVisibilityChanged and then
                ' requests a redraw, so repeated ShowPassword calls fire nothing.
                Dim useSystem = Not value
                If UseSystemPasswordChar <> useSystem Then
                    UseSystemPasswordChar = useSystem
                    RaiseEvent PasswordVisibilityChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Function ShowPassword() As DRAVOLIOPasswordTextBox
            PasswordVisible = True
            Return Me
        End Function

        Public Function HidePassword() As DRAVOLIOPasswordTextBox
            PasswordVisible = False
            Return Me
        End Function

        Public Function TogglePasswordVisibility() As DRAVOLIOPasswordTextBox
            PasswordVisible = Not PasswordVisible
            Return Me
        End Function

        Protected Overrides ReadOnly Property HasLeftIcon As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides ReadOnly Property RightReservedWidthDip As Single
            Get
                Return (TOGGLE_RESERVED_WIDTH_DIP)
            End Get
        End Property

        Protected Overrides ReadOnly Property InteractionKindValue As Integer
            Get
                Return 16
            End Get
        End Property

        ''' <summary>
        ''' Paints the toggle as a filled oval inset 4.5 DIP inside the reserved strip (6.75 px at
        ''' DPI 1.5), then the eye glyph. It bails out on missing canvas, context or theme, or a
        ''' strip of one pixel or less.
        ''' </summary>
        Protected Overrides Sub DrawRightAdornment(canvas As SKCanvas,
                                                   ctx As ThemeContext,
                                                   rightRect As SKRect,
                                                   dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If rightRect.Width <= 1.0F OrElse rightRect.Height <= 1.0F Then Return

            Dim theme = ctx.InputTheme
            If theme Is Nothing Then Return

            Dim toggleRect = InsetRect(rightRect, 4.5F * dpi)
            Dim fillColor = theme.Text.Placeholder.WithAlpha(CByte(140))
            Dim glyphColor = theme.Text.Normal.WithAlpha(CByte(220))

            ' Fill precedence is disabled, then pressed, then hover, then the resting placeholder
            ' tint. Pressed and hover use the theme's state fill when that fill is enabled,
            ' otherwise a faint Normal text tint.
            If Not Enabled Then
                fillColor = theme.Text.Disabled.WithAlpha(CByte(60))
                glyphColor = theme.Text.Disabled.WithAlpha(CByte(150))
            ElseIf _togglePressed Then
                fillColor = If(theme.States.Pressed.Fill.Enabled,
                           theme.States.Pressed.Fill.Color.WithAlpha(CByte(130)),
                           theme.Text.Normal.WithAlpha(CByte(70)))

            ElseIf _toggleHover Then
                fillColor = If(theme.States.Hover.Fill.Enabled,
                           theme.States.Hover.Fill.Color.WithAlpha(CByte(100)),
                           theme.Text.Normal.WithAlpha(CByte(42)))

            End If

            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = fillColor
            }
                canvas.DrawOval(toggleRect, p)
            End Using

            ' The eye is slashed while the text is masked, so the icon shows the current state.
            DrawEyeGlyph(canvas, toggleRect, glyphColor, dpi, UseSystemPasswordChar)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
            ' The base handler runs first. A redraw is requested only when the pointer crosses the
            ' toggle's edge, not on every move.
            MyBase.OnMouseMove(ctx, ptPx)
            Dim isHover = IsPointInToggleButton(ctx, ptPx)
            If isHover <> _toggleHover Then
                _toggleHover = isHover
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
            ' Leaving clears both flags but requests a single redraw, and only if either was set.
            MyBase.OnMouseLeave(ctx)
            Dim changed As Boolean
            If _toggleHover Then
                _toggleHover = False
                changed = True
            End If
            If _togglePressed Then
                _togglePressed = False
                changed = True
            End If
            If changed Then InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As ThemeContext,
                                                 ptPx As SKPoint,
                                                 button As Integer) As Boolean
            ' A left press on the toggle is consumed, returning True without calling the base
            ' handler, so the field does not also handle that click.
            If button = CInt(Windows.Forms.MouseButtons.Left) AndAlso IsPointInToggleButton(ctx, ptPx) Then
                _togglePressed = True
                InvalidateVisual()
                Return True
            End If
            Return MyBase.OnMouseDown(ctx, ptPx, button)
        End Function

        Protected Overrides Function OnMouseUp(ctx As ThemeContext,
                                               ptPx As SKPoint,
                                               button As Integer) As Boolean
            ' Only a release that follows a press on the toggle is handled here. The visibility
            ' flips only if the pointer is still inside, so dragging off cancels. Hover is taken
            ' from the release point.
            If button = CInt(Windows.Forms.MouseButtons.Left) AndAlso _togglePressed Then
                Dim inside = IsPointInToggleButton(ctx, ptPx)
                _togglePressed = False
                _toggleHover = inside
                If inside Then TogglePasswordVisibility()
                InvalidateVisual()
                Return True
            End If
            Return MyBase.OnMouseUp(ctx, ptPx, button)
        End Function

        ''' <summary>
        ''' A context-less call or a degenerate toggle rectangle counts as a miss.
        ''' </summary>
        Private Function IsPointInToggleButton(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then Return False
            Dim toggleRect = GetToggleButtonRectPx(ctx)
            If toggleRect.Width <= 1.0F OrElse toggleRect.Height <= 1.0F Then Return False
            Return toggleRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Rebuilds the toggle's pixel rectangle from the field bounds: snapped DPI, ring metrics,
        ''' the snapped base rectangle, then the right accessory slot of the reserved width. Unlike
        ''' the painted oval, this hit rectangle is not inset.
        ''' </summary>
        Private Function GetToggleButtonRectPx(ctx As ThemeContext) As SKRect
            Dim fieldRectPx = GetPixelBounds(ctx)
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim ringMetrics As SurfaceRing.Metrics = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim baseRectPx = SurfaceRing.SnapBaseRect(fieldRectPx, ringMetrics)
            Return JalriRex.Layout.InputLayoutPrimitives.ComputeInputRightAccessoryRect(baseRectPx, dpi, (TOGGLE_RESERVED_WIDTH_DIP))
        End Function

        ''' <summary>
        ''' Moves every edge inward by amount; an amount larger than half the size yields an
        ''' inverted rectangle.
        ''' </summary>
        Private Shared Function InsetRect(r As SKRect, amount As Single) As SKRect
            Return New SKRect(r.Left + amount, r.Top + amount, r.Right - amount, r.Bottom - amount)
        End Function

        Private Shared Sub DrawEyeGlyph(canvas As SKCanvas,
                                        rect As SKRect,
                                        color As SKColor,
                                        dpi As Single,
                                        slashed As Boolean)
            If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            ' Stroke is 1.7 DIP times the snapped DPI but never under one pixel, e.g. 1.7 px at
            ' DPI 1 and 1 px (not 0.85) at DPI 0.5.
            Dim stroke = Math.Max(1.0F, EYE_STROKE_DIP * PixelSnap.SafeDpi(dpi))
            Dim cx = rect.MidX
            Dim cy = rect.MidY
            ' Half-axes come from the rectangle: in a 24 px square rx is 6.72 and ry is 4.8.
            Dim rx = rect.Width * 0.28F
            Dim ry = rect.Height * 0.2F

            Using strokePaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = stroke,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round,
                .Color = color
            }
                Using p As New SKPath()
                    ' Two cubic curves run from the left corner to the right corner and back. The
                    ' corners sit 1.9·rx from centre, about 12.8 px in a 24 px square, slightly
                    ' past its edges. The controls at ±1.9·ry raise the outline to about 0.285 of
                    ' the height.
                    p.MoveTo(cx - rx * 1.9F, cy)
                    p.CubicTo(cx - rx, cy - ry * 1.9F, cx + rx, cy - ry * 1.9F, cx + rx * 1.9F, cy)
                    p.CubicTo(cx + rx, cy + ry * 1.9F, cx - rx, cy + ry * 1.9F, cx - rx * 1.9F, cy)
                    canvas.DrawPath(p, strokePaint)
                End Using

                ' Pupil radius is 0.55 of the smaller half-axis, about 2.6 px in a 24 px square.
                canvas.DrawCircle(cx, cy, Math.Min(rx, ry) * 0.55F, strokePaint)

                If slashed Then
                    ' Diagonal from the lower-left to the upper-right, inset 22% from each edge.
                    canvas.DrawLine(rect.Left + rect.Width * 0.22F,
                                    rect.Bottom - rect.Height * 0.22F,
                                    rect.Right - rect.Width * 0.22F,
                                    rect.Top + rect.Height * 0.22F,
                                    strokePaint)
                End If
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Single-line path box. NormalizePathText is the one cleaning routine: the input filter, the
    ''' option setters and NormalizedPathText all pass text through it, using the current settings.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOPathTextBox
        Inherits DRAVOLIOInputBoxSkiaBase

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPathTextBox))

        ''' <summary>
        ''' By default wildcards and other special characters are stripped, outer spaces are
        ''' trimmed, and slashes are left as typed, with backslash as the target if normalization is
        ''' enabled.
        ''' </summary>
        Private _allowWildcards As Boolean
        Private _trimOuterSpacesOnAssign As Boolean = True
        Private _normalizeSlashes As Boolean = False
        Private _preferredSlash As Char = "\"c

        Public Sub New()
            Placeholder = "Path..."
        End Sub

        Public Sub New(path As String)
            Me.New()
            Me.Text = If(path, String.Empty)
        End Sub

        Public Shared Function [Default]() As DRAVOLIOPathTextBox
            Return New DRAVOLIOPathTextBox()
        End Function

        Public Shared Function Create(Optional path As String = Nothing) As DRAVOLIOPathTextBox
            Return New DRAVOLIOPathTextBox(If(path, String.Empty))
        End Function

        Public Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            BoundsLogical = New SKRect(x, y, x + width, y + height)
        End Sub

        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPathTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOPathTextBox
            Text = If(value, String.Empty)
            Return Me
        End Function

        Public Function WithPath(value As String) As DRAVOLIOPathTextBox
            Text = If(value, String.Empty)
            Return Me
        End Function

        Public Function WithPlaceholder(value As String) As DRAVOLIOPathTextBox
            Placeholder = If(value, String.Empty)
            Return Me
        End Function

        Public Function WithMaxLength(value As Integer) As DRAVOLIOPathTextBox
            MaxLength = Math.Max(0, value)
            Return Me
        End Function

        Public Function AllowPathWildcards() As DRAVOLIOPathTextBox
            AllowWildcards = True
            Return Me
        End Function

        Public Function DisallowPathWildcards() As DRAVOLIOPathTextBox
            AllowWildcards = False
            Return Me
        End Function

        Public Function EnableSlashNormalization() As DRAVOLIOPathTextBox
            NormalizeSlashes = True
            Return Me
        End Function

        Public Function DisableSlashNormalization() As DRAVOLIOPathTextBox
            NormalizeSlashes = False
            Return Me
        End Function

        Public Function UseBackslashes() As DRAVOLIOPathTextBox
            PreferredSlash = "\"c
            Return Me
        End Function

        Public Function UseForwardSlashes() As DRAVOLIOPathTextBox
            PreferredSlash = "/"c
            Return Me
        End Function

        Public Function TrimOuterSpaces() As DRAVOLIOPathTextBox
            TrimOuterSpacesOnAssign = True
            Return Me
        End Function

        Public Function PreserveOuterSpaces() As DRAVOLIOPathTextBox
            TrimOuterSpacesOnAssign = False
            Return Me
        End Function

        Public Function AsReadOnly() As DRAVOLIOPathTextBox
            [ReadOnly] = True
            Return Me
        End Function

        Public Function AsEditable() As DRAVOLIOPathTextBox
            [ReadOnly] = False
            Return Me
        End Function

        Public Function WithValidation(state As TextInput.DRAVOLIOTextValidationState,
                                       Optional message As String = Nothing) As DRAVOLIOPathTextBox
            SetValidation(state, message)
            Return Me
        End Function

        Public Function WithoutValidation() As DRAVOLIOPathTextBox
            ClearValidation()
            Return Me
        End Function

        Public Function ShowValidation(value As Boolean) As DRAVOLIOPathTextBox
            ShowValidationIndicator = value
            Return Me
        End Function

        Public Function OnTextChanged(handler As Action(Of String)) As DRAVOLIOPathTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler TextChanged, Sub(sender, e) handler(Text)
            Return Me
        End Function

        Public Function OnPathChanged(handler As Action(Of String)) As DRAVOLIOPathTextBox
            Return OnTextChanged(handler)
        End Function

        Public Function FocusInput() As DRAVOLIOPathTextBox
            FocusText()
            Return Me
        End Function

        Public Function SelectTextAll() As DRAVOLIOPathTextBox
            SelectAll()
            Return Me
        End Function

        Public Function ClearPath() As DRAVOLIOPathTextBox
            Clear()
            Return Me
        End Function

        Public Property AllowWildcards As Boolean
            Get
                Return _allowWildcards
            End Get
            Set(value As Boolean)
                If _allowWildcards = value Then Return
                _allowWildcards = value
                ' Refilters the current text. Allowing wildcards cannot bring back characters
                ' already removed.
                NormalizeCurrentText()
            End Set
        End Property

        Public Property TrimOuterSpacesOnAssign As Boolean
            Get
                Return _trimOuterSpacesOnAssign
            End Get
            Set(value As Boolean)
                If _trimOuterSpacesOnAssign = value Then Return
                _trimOuterSpacesOnAssign = value
                ' Turning trimming off does not restore spaces already trimmed; it only affects
                ' later text.
                NormalizeCurrentText()
            End Set
        End Property

        Public Property NormalizeSlashes As Boolean
            Get
                Return _normalizeSlashes
            End Get
            Set(value As Boolean)
                If _normalizeSlashes = value Then Return
                _normalizeSlashes = value
                NormalizeCurrentText()
            End Set
        End Property

        Public Property PreferredSlash As Char
            Get
                Return _preferredSlash
            End Get
            Set(value As Char)
                ' Characters other than "\" and "/" are silently ignored. With NormalizeSlashes
                ' off, the refilter leaves slashes unchanged.
                If value <> "\"c AndAlso value <> "/"c Then Return
                If _preferredSlash = value Then Return
                _preferredSlash = value
                NormalizeCurrentText()
            End Set
        End Property

        ''' <summary>
        ''' Computed on every read from the current Text and settings; nothing is stored.
        ''' </summary>
        Public ReadOnly Property NormalizedPathText As String
            Get
                Return NormalizePathText(Text)
            End Get
        End Property

        Public ReadOnly Property HasInvalidPathChars As Boolean
            Get
                ' Checks the raw Text, so it can report characters the filter would drop. Null or
                ' empty text is never invalid.
                Dim value = If(Text, "")
                If value.Length = 0 Then Return False

                ' The runtime's invalid list is used as-is. The six quote/wildcard/redirect
                ' characters are added only while wildcards are disallowed.
                Dim invalids = Path.GetInvalidPathChars()
                For Each ch In value
                    If Array.IndexOf(invalids, ch) >= 0 Then Return True
                    If Not _allowWildcards Then
                        Select Case ch
                            Case """"c, "*"c, "?"c, "<"c, ">"c, "|"c
                                Return True
                        End Select
                    End If
                Next

                Return False
            End Get
        End Property

        Public ReadOnly Property LooksLikeAbsolutePath As Boolean
            Get
                ' Works on the normalized text. It is true for a leading "\\" or "//" and for
                ' drive-letter forms such as "C:\temp" or "C:/temp"; "C:temp" and "/usr" are
                ' false. Char.IsLetter accepts any Unicode letter as the drive.
                Dim value = NormalizedPathText
                If String.IsNullOrWhiteSpace(value) Then Return False

                If value.StartsWith("\\", StringComparison.Ordinal) OrElse value.StartsWith("//", StringComparison.Ordinal) Then
                    Return True
                End If

                If value.Length >= 3 AndAlso Char.IsLetter(value(0)) AndAlso value(1) = ":"c Then
                    If value(2) = "\"c OrElse value(2) = "/"c Then
                        Return True
                    End If
                End If

                Return False
            End Get
        End Property

        Protected Overrides ReadOnly Property HasLeftIcon As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides ReadOnly Property RightReservedWidthDip As Single
            Get
                Return 0.0F
            End Get
        End Property

        Protected Overrides ReadOnly Property InteractionKindValue As Integer
            Get
                Return 16
            End Get
        End Property

        Protected Overrides Function FilterIncomingText(value As String) As String
            ' Incoming text goes through the same routine as the setters, so typed and pasted
            ' input obey identical rules.
            Return NormalizePathText(value)
        End Function

        ''' <summary>
        ''' Text is reassigned only when normalization actually changes it.
        ''' </summary>
        Private Sub NormalizeCurrentText()
            Dim normalized = NormalizePathText(Text)
            If Not String.Equals(Text, normalized, StringComparison.Ordinal) Then
                Text = normalized
            End If
        End Sub

        Private Function NormalizePathText(value As String) As String
            ' Line breaks are removed without inserting anything, so a pasted "C:\a" + CRLF + "b"
            ' joins into "C:\ab".
            Dim normalized As String = If(value, "")
            normalized = normalized.Replace(vbCrLf, "")
            normalized = normalized.Replace(vbCr, "")
            normalized = normalized.Replace(vbLf, "")

            ' Trimming happens before the character filter. Spaces exposed by removed characters
            ' stay, e.g. "a |" becomes "a " with wildcards disallowed.
            If _trimOuterSpacesOnAssign Then
                normalized = normalized.Trim()
            End If

            ' Empty or all-space input returns early with an empty string.
            If normalized.Length = 0 Then Return ""

            Dim invalids = Path.GetInvalidPathChars()
            Dim sb As New StringBuilder(normalized.Length)

            For Each ch In normalized
                ' Characters on the runtime's invalid list are dropped even when wildcards are
                ' allowed.
                If Array.IndexOf(invalids, ch) >= 0 Then Continue For
                If Not _allowWildcards AndAlso (ch = """"c OrElse ch = "*"c OrElse
                                                ch = "<"c OrElse ch = ">"c OrElse
                                                ch = "?"c OrElse ch = "|"c) Then Continue For
                sb.Append(ch)
            Next

            normalized = sb.ToString()

            ' Runs last, converting every slash of the other kind: "C:/a\b" becomes "C:\a\b" with
            ' backslash preferred, and a leading "//" becomes "\\", which LooksLikeAbsolutePath
            ' still accepts.
            If _normalizeSlashes AndAlso normalized.Length > 0 Then
                normalized = If(_preferredSlash = "\"c,
                     normalized.Replace("/"c, "\"c),
                     normalized.Replace("\"c, "/"c))
            End If

            Return normalized
        End Function
    End Class

End Namespace
