' Provides a password input box drawn with SkiaSharp, plus a static policy class that holds its
' text rules and key rules. The box sits on the shared input base. It reserves a strip at the
' right and draws a round reveal button there, and it tracks hover and pressed state for that
' button through its own mouse handlers. Visibility is stored only as the inverse of
' UseSystemPasswordChar, and PasswordVisible is the one place that changes it, raises
' PasswordVisibilityChanged and repaints. Enabling, showing or detaching the box always masks the
' password again, and text from any route goes through the policy's control-character filter.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports ZenleNor.Components.Governance
Imports ZenleNor.Icons
Imports ZenleNor.General
Imports ZenleNor.Architecture
Imports ZenleNor.Layout
Imports ZenleNor.Theming


Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIOPasswordTextBox
        Inherits DRAVOLIOInputBoxSkiaBase

        ''' <summary>
        ''' Resolved once, during type initialization, before any instance of the control exists.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPasswordTextBox))

        ''' <summary>
        ''' True while the pointer is over the reveal button; mouse moves set it, and leave, release
        ''' or reset clear it.
        ''' </summary>
        Private _toggleHover As Boolean
        ''' <summary>
        ''' Set only by a left press inside the reveal button; a left release with this set is taken
        ''' by this class instead of the base.
        ''' </summary>
        Private _togglePressed As Boolean

        Public Event PasswordVisibilityChanged As EventHandler

        Public Sub New()
            ' Every instance starts with the default placeholder and with the password masked.
            Placeholder = DRAVOLIOPasswordTextBoxPolicy.ResolveDefaultPlaceholder()
            UseSystemPasswordChar = True
        End Sub

        Public Sub New(text As String)
            Me.New()
            ' Runs after the parameterless constructor, so the placeholder and masking are already
            ' set when the filtered text is assigned.
            Me.Text = DRAVOLIOPasswordTextBoxPolicy.NormalizePasswordText(text)
        End Sub

        Friend Shared Function [Default]() As DRAVOLIOPasswordTextBox
            Return New DRAVOLIOPasswordTextBox()
        End Function

        Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOPasswordTextBox
            ' The text is filtered here and filtered again by the constructor; both passes only
            ' remove control characters, so the result is the same.
            Return New DRAVOLIOPasswordTextBox(DRAVOLIOPasswordTextBoxPolicy.NormalizePasswordText(text))
        End Function

        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            ' Converts an origin and a size into edges, for example (10, 20, 100, 30) becomes left
            ' 10, top 20, right 110, bottom 50.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        End Sub

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPasswordTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOPasswordTextBox
            Text = DRAVOLIOPasswordTextBoxPolicy.NormalizePasswordText(value)
            Return Me
        End Function

        Public Function WithPlaceholder(value As String) As DRAVOLIOPasswordTextBox
            Placeholder = DRAVOLIOPasswordTextBoxPolicy.NormalizePlaceholder(value)
            Return Me
        End Function

        Public Function WithMaxLength(value As Integer) As DRAVOLIOPasswordTextBox
            ' A negative length is raised to 0, and any other value is kept as it is.
            MaxLength = DRAVOLIOPasswordTextBoxPolicy.NormalizeMaxLength(value)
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

        Public Function WithValidation(state As ZenleNor.TextInput.DRAVOLIOTextValidationState,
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

        Friend Function OnTextChanged(handler As Action(Of String)) As DRAVOLIOPasswordTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' Every call adds one more subscription that is never removed here; the handler gets
            ' the current Text, read when the event fires.
            AddHandler TextChanged, Sub(sender, e) handler(Text)
            Return Me
        End Function

        Friend Function OnPasswordChanged(handler As Action(Of String)) As DRAVOLIOPasswordTextBox
            ' Only forwards to OnTextChanged, so both register on the same TextChanged event.
            Return OnTextChanged(handler)
        End Function

        Friend Function OnVisibilityChanged(handler As Action(Of Boolean)) As DRAVOLIOPasswordTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' The handler gets PasswordVisible as it is after the change, because the setter
            ' raises the event after updating the mask.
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

        ''' <summary>
        ''' Backed only by UseSystemPasswordChar, so true means the base shows plain characters.
        ''' </summary>
        Public Property PasswordVisible As Boolean
            Get
                Return Not UseSystemPasswordChar
            End Get
            Set(value As Boolean)
                Dim maskedPassword As Boolean = DRAVOLIOPasswordTextBoxPolicy.ResolveMaskedFromVisible(value)
                ' Returns early when the state is unchanged, so the event and the repaint only
                ' happen on a real change.
                If UseSystemPasswordChar = maskedPassword Then Return
                UseSystemPasswordChar = maskedPassword
                RaiseEvent PasswordVisibilityChanged(Me, EventArgs.Empty)
                InvalidateVisual()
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
            ' Flips whatever the current state is; the mouse-release handler uses this.
            PasswordVisible = Not PasswordVisible
            Return Me
        End Function

        Protected Overrides ReadOnly Property HasLeftIcon As Boolean
            Get
                ' Always false, so no left icon space is reserved.
                Return False
            End Get
        End Property

        Protected Overrides ReadOnly Property RightReservedWidthDip As Single
            Get
                ' Width in DIPs kept free at the right for the reveal button;
                ' GetToggleButtonRectPx uses the same token for hit testing.
                Return Values.InputTokens.PasswordRevealReservedWidth
            End Get
        End Property

        Protected Overrides ReadOnly Property InteractionKindValue As Integer
            Get
                Return CInt(InputControlKind.PasswordTextBox)
            End Get
        End Property

        Protected Overrides Sub DrawRightAdornment(canvas As SKCanvas, ctx As JalriRexContext, rightRect As SKRect, dpi As Single)
            ' Missing drawing objects, a strip of 1 px or less, or a missing input theme all skip
            ' drawing without an error.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If rightRect.Width <= 1.0F OrElse rightRect.Height <= 1.0F Then Return

            Dim theme As IMASInputTheme = ctx.InputTheme
            If theme Is Nothing Then Return

            ' Both insets scale with dpi. At dpi 1.5 a 40x30 strip loses 6.75 px per side and
            ' gives a 26.5x16.5 button; the glyph inset of 7.5 px per side then leaves 11.5x1.5.
            Dim buttonBounds As SKRect = InsetRect(rightRect, 4.5F * dpi)
            Dim buttonFill As SKColor = theme.Text.Placeholder.WithAlpha(140)
            Dim glyphColor As SKColor = theme.Text.Normal.WithAlpha(220)

            ' Priority runs disabled, then pressed, then hover, then the placeholder-based
            ' default. Pressed and hover use the theme's state fill when it is enabled and a faint
            ' text color otherwise.
            If Not Enabled Then
                buttonFill = theme.Text.Disabled.WithAlpha(60)
                glyphColor = theme.Text.Disabled.WithAlpha(150)
            ElseIf _togglePressed Then
                If theme.States.Pressed.Fill.Enabled Then
                    buttonFill = theme.States.Pressed.Fill.Color.WithAlpha(130)
                Else
                    buttonFill = theme.Text.Normal.WithAlpha(70)
                End If
            ElseIf _toggleHover Then
                If theme.States.Hover.Fill.Enabled Then
                    buttonFill = theme.States.Hover.Fill.Color.WithAlpha(100)
                Else
                    buttonFill = theme.Text.Normal.WithAlpha(42)
                End If
            End If

            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = buttonFill
            }
                canvas.DrawOval(buttonBounds, fill)
            End Using

            Dim glyphBounds As SKRect = InsetRect(buttonBounds, 5.0F * dpi)
            ' An open glyph is drawn while the password is visible, and a closed one while it is
            ' masked.
            DRAVOLIOIconPainter.DrawPasswordVisibilityGlyph(canvas, glyphBounds, PixelSnap.SafeDpi(dpi), DRAVOLIOPasswordTextBoxPolicy.ResolveRevealGlyphIsOpen(PasswordVisible), glyphColor)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            ' The base handler always runs first; this override only adds hover tracking for the
            ' reveal button.
            MyBase.OnMouseMove(ctx, ptPx)

            Dim hover As Boolean = IsPointInToggleButton(ctx, ptPx)
            ' Only repaints when the pointer crosses the button edge, not on every move.
            If hover = _toggleHover Then Return

            _toggleHover = hover
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            MyBase.OnMouseLeave(ctx)

            ' Leaving clears a pending press, so a release outside the control falls to the base
            ' and does not toggle.
            Dim changed As Boolean = False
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

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' A left press on the button is claimed here and the base handler is not called for
            ' it; other presses go to the base.
            If button = CInt(MouseButtons.Left) AndAlso IsPointInToggleButton(ctx, ptPx) Then
                _togglePressed = True
                InvalidateVisual()
                Return True
            End If

            Return MyBase.OnMouseDown(ctx, ptPx, button)
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button = CInt(MouseButtons.Left) AndAlso _togglePressed Then
                ' The toggle fires only if the release is still inside the button, so dragging off
                ' the button after pressing cancels it.
                Dim clicked As Boolean = IsPointInToggleButton(ctx, ptPx)
                _togglePressed = False
                ' Hover is synced to the release point, because no move event may follow the
                ' release.
                _toggleHover = clicked
                If clicked Then TogglePasswordVisibility()
                InvalidateVisual()
                Return True
            End If

            Return MyBase.OnMouseUp(ctx, ptPx, button)
        End Function

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' Focus is requested before any filtering, so even swallowed keys focus the box.
            RequestFocus()

            ' Returning True consumes copy and cut shortcuts before the base can act on them.
            If DRAVOLIOPasswordTextBoxPolicy.ShouldBlockClipboardExport(keyCode, Control.ModifierKeys) Then Return True

            ' Escape hides a revealed password and is consumed; when the password is masked,
            ' Escape goes to the base.
            If DRAVOLIOPasswordTextBoxPolicy.ShouldHideRevealFromKey(keyCode, PasswordVisible) Then
                HidePassword()
                Return True
            End If

            Return MyBase.OnKeyDown(ctx, keyCode)
        End Function

        Protected Overrides Function FilterIncomingText(value As String) As String
            ' Applies the same control-character filter to text coming through the base as to text
            ' set through this class.
            Return DRAVOLIOPasswordTextBoxPolicy.NormalizePasswordText(value)
        End Function

        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()
            ' Disabling or enabling the box always masks the password and clears the button state;
            ' the visible and detached overrides below do the same.
            ResetRevealInteractionState(hidePassword:=True)
        End Sub

        Protected Overrides Sub OnVisibleChanged()
            MyBase.OnVisibleChanged()
            ResetRevealInteractionState(hidePassword:=True)
        End Sub

        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            ResetRevealInteractionState(hidePassword:=True)
        End Sub

        Friend Function CreatePasswordTextBoxReadinessManifest() As DRAVOLIOPasswordTextBoxReadinessManifest
            Return DRAVOLIOPasswordTextBoxReadinessManifest.CreateCurrent()
        End Function

        Private Function IsPointInToggleButton(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then Return False
            Dim buttonBounds As SKRect = GetToggleButtonRectPx(ctx)
            ' A collapsed rectangle of 1 px or less never counts as a hit.
            If buttonBounds.Width <= 1.0F OrElse buttonBounds.Height <= 1.0F Then Return False
            Return buttonBounds.Contains(ptPx.X, ptPx.Y)
        End Function

        Private Function GetToggleButtonRectPx(ctx As JalriRexContext) As SKRect
            ' Uses pixel bounds and a safe dpi value, so hit testing works in the same pixel space
            ' as the mouse points.
            Dim bounds As SKRect = GetPixelBounds(ctx)
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Snaps the base rectangle with ring metrics before computing the accessory strip.
            Dim ringMetrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            ' The same reserved width as RightReservedWidthDip, so the hit-tested strip matches the
            ' strip the button is drawn in.
            Return InputLayoutPrimitives.ComputeInputRightAccessoryRect(DRAVOLIOSurfaceInteractionRing.SnapBaseRect(bounds, ringMetrics), dpi, Values.InputTokens.PasswordRevealReservedWidth)
        End Function

        Private Sub ResetRevealInteractionState(hidePassword As Boolean)
            Dim changed As Boolean = False
            If _toggleHover Then
                _toggleHover = False
                changed = True
            End If

            If _togglePressed Then
                _togglePressed = False
                changed = True
            End If

            ' Masking through PasswordVisible already raises the event and repaints, so changed is
            ' reset to skip a second repaint.
            If hidePassword AndAlso PasswordVisible Then
                PasswordVisible = False
                changed = False
            End If

            If changed Then InvalidateVisual()
        End Sub

        Private Shared Function InsetRect(r As SKRect, amount As Single) As SKRect
            ' Insets every side by the same amount; the callers do not clamp an inset wider than
            ' half the rectangle.
            Return New SKRect(r.Left + amount, r.Top + amount, r.Right - amount, r.Bottom - amount)
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOPasswordTextBox
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class

    ''' <summary>
    ''' Stateless rules with no instance; the private constructor blocks creating one.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPasswordTextBoxPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizePasswordText(value As String) As String
            ' Null becomes empty, and every control character is removed, not replaced.
            Return RemoveUnsupportedControlCharacters(If(value, String.Empty))
        End Function

        Friend Shared Function NormalizePlaceholder(value As String) As String
            Dim normalized As String = If(value, String.Empty)
            ' Line breaks and tabs become spaces before control characters are stripped. Without
            ' this, "Enter\r\nPassword" would become "EnterPassword" instead of "Enter Password"
            ' after the spaces are collapsed.
            normalized = NormalizePasswordText(normalized.Replace(ControlChars.CrLf, " ").
                                  Replace(ControlChars.Cr, " ").
                                  Replace(ControlChars.Lf, " ").
                                  Replace(ControlChars.Tab, " "))
            ' Collapsing runs before trimming, so "  a   b " becomes " a b " and then "a b".
            normalized = CollapseSpaces(normalized).Trim()
            Return normalized
        End Function

        Friend Shared Function ResolveDefaultPlaceholder() As String
            Return "Password"
        End Function

        Friend Shared Function NormalizeMaxLength(value As Integer) As Integer
            If value < 0 Then Return 0
            Return value
        End Function

        Friend Shared Function ResolveMaskedFromVisible(passwordVisible As Boolean) As Boolean
            ' Masked is simply the inverse of visible.
            Return Not passwordVisible
        End Function

        Friend Shared Function ShouldHideRevealFromKey(keyCode As Keys, passwordVisible As Boolean) As Boolean
            Return passwordVisible AndAlso keyCode = Keys.Escape
        End Function

        Friend Shared Function ShouldBlockClipboardExport(keyCode As Keys, modifiers As Keys) As Boolean
            ' The modifier bits are tested separately, because the key argument may carry them
            ' too.
            Dim controlPressed As Boolean = (modifiers And Keys.Control) = Keys.Control
            Dim shiftPressed As Boolean = (modifiers And Keys.Shift) = Keys.Shift
            ' Masking with Keys.KeyCode removes modifier flags, so Ctrl+C compares equal to
            ' Keys.C.
            Dim key As Keys = keyCode And Keys.KeyCode

            If controlPressed Then
                Select Case key
                    ' Ctrl+C, Ctrl+X and Ctrl+Insert are blocked whether or not Shift is also
                    ' held.
                    Case Keys.C, Keys.X, Keys.Insert
                        Return True
                End Select
            End If

            ' Shift+Delete is also blocked; Shift alone with any other key is allowed.
            Return shiftPressed AndAlso key = Keys.Delete
        End Function

        Friend Shared Function ResolveRevealGlyphIsOpen(passwordVisible As Boolean) As Boolean
            Return passwordVisible
        End Function

        Friend Shared Function ResolveRevealIconKind(passwordVisible As Boolean) As DRAVOLIOIconKind
            ' Maps visible to Info and masked to Security.
            Return If(passwordVisible, DRAVOLIOIconKind.Info, DRAVOLIOIconKind.Security)
        End Function

        ''' <summary>
        ''' Each of these four route checks returns the constant True.
        ''' </summary>
        Friend Shared Function HasOfficialTextInputBaseRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasOfficialDravolioIconRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeTextBoxRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelPasswordRoute() As Boolean
            Return True
        End Function

        Private Shared Function RemoveUnsupportedControlCharacters(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            Dim sb As New System.Text.StringBuilder(value.Length)
            For Each ch As Char In value
                ' Char.IsControl covers C0 and C1 control codes, so tabs and line breaks are
                ' dropped here too.
                If Not Char.IsControl(ch) Then sb.Append(ch)
            Next
            Return sb.ToString()
        End Function

        Private Shared Function CollapseSpaces(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            Dim sb As New System.Text.StringBuilder(value.Length)
            Dim wasSpace As Boolean = False
            For Each ch As Char In value
                If Char.IsWhiteSpace(ch) Then
                    If Not wasSpace Then sb.Append(" "c)
                    wasSpace = True
                Else
                    sb.Append(ch)
                    wasSpace = False
                End If
            Next
            Return sb.ToString()
        End Function

    End Class

End Namespace
