' A path-entry text box drawn with SkiaSharp on an input-box base, with a folder icon on the left
' and a round browse button in a reserved strip on the right. Text assigned through the
' constructors, WithText/WithPath, the base class's incoming-text filter and option changes all
' runs through one normalization routine in the stateless policy class. That routine strips line
' breaks, optionally trims, and drops invalid path characters and, unless wildcards are allowed,
' wildcard-like characters. It can also rewrite both slash kinds to one preferred slash. Mouse and
' key handlers track the browse button's hover and press state and raise PathBrowseRequested,
' leaving the actual picking to event handlers.
Imports System.Text
Imports System.IO
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Components.Governance
Imports ZenleNor.Architecture
Imports ZenleNor.Layout
Imports ZenleNor.TextInput
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.General
Imports ZenleNor.Icons

Namespace ZenleNor.Components
    Public NotInheritable Class DRAVOLIOPathTextBox
        Inherits DRAVOLIOInputBoxSkiaBase

        ''' <summary>
        ''' Shared, so the contract is resolved once for the type rather than for each instance.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPathTextBox))
        ''' <summary>
        ''' Option defaults: wildcards removed, outer spaces trimmed, slashes left as typed, and
        ''' backslash preferred if slash rewriting is turned on.
        ''' </summary>
        Private _allowWildcards As Boolean
        Private _trimOuterSpacesOnAssign As Boolean = True
        Private _normalizeSlashes As Boolean = False
        Private _preferredSlash As Char = "\"c
        ''' <summary>
        ''' Hover and press state for the browse button only. It is cleared together by
        ''' ResetBrowseInteractionState whenever the pointer leaves or the control is disabled,
        ''' hidden or detached.
        ''' </summary>
        Private _browseHover As Boolean
        Private _browsePressed As Boolean

        ''' <summary>
        ''' Raised only from a completed click on the browse button or from the browse keys. It
        ''' carries EventArgs.Empty, so handlers read the path from the control itself.
        ''' </summary>
        Public Event PathBrowseRequested As EventHandler

        Public Sub New()
            Placeholder = DRAVOLIOPathTextBoxPolicy.ResolveDefaultPlaceholder()
        End Sub

        ''' <summary>
        ''' Field initializers have already run, so the text is normalized with the default options.
        ''' For example, " C:/a\b " becomes "C:/a\b": it is trimmed, and both slashes are kept.
        ''' </summary>
        Public Sub New(path As String)
            Me.New()
            Text = NormalizePathText(path)
        End Sub

        Friend Shared Function [Default]() As DRAVOLIOPathTextBox
            Return New DRAVOLIOPathTextBox()
        End Function

        ''' <summary>
        ''' A Nothing path gives an empty text, because normalization treats Nothing as an empty
        ''' string.
        ''' </summary>
        Public Shared Function Create(Optional path As String = Nothing) As DRAVOLIOPathTextBox
            Return New DRAVOLIOPathTextBox(path)
        End Function

        ''' <summary>
        ''' Converts position and size to an edge rectangle. For example, (10, 20, 100, 30) becomes
        ''' SKRect(10, 20, 110, 50).
        ''' </summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        End Sub

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPathTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOPathTextBox
            Text = NormalizePathText(value)
            Return Me
        End Function

        Public Function WithPath(value As String) As DRAVOLIOPathTextBox
            Text = NormalizePathText(value)
            Return Me
        End Function

        Public Function WithPlaceholder(value As String) As DRAVOLIOPathTextBox
            Placeholder = DRAVOLIOPathTextBoxPolicy.NormalizePlaceholder(value)
            Return Me
        End Function

        ''' <summary>
        ''' Negative lengths are clamped to 0 before reaching the base property.
        ''' </summary>
        Public Function WithMaxLength(value As Integer) As DRAVOLIOPathTextBox
            MaxLength = DRAVOLIOPathTextBoxPolicy.NormalizeMaxLength(value)
            Return Me
        End Function

        ''' <summary>
        ''' The option methods below go through the property setters, so call order matters.
        ''' Disallowing wildcards after text is set removes characters such as * and ? from the
        ''' current text, and allowing them again later does not bring them back.
        ''' </summary>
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

        Public Function WithValidation(state As DRAVOLIOTextValidationState, Optional message As String = Nothing) As DRAVOLIOPathTextBox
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

        ''' <summary>
        ''' Each call adds another anonymous handler that cannot be removed later. Calling it twice
        ''' makes the handler run twice per change, and each run receives the current Text.
        ''' </summary>
        Friend Function OnTextChanged(handler As Action(Of String)) As DRAVOLIOPathTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler TextChanged, Sub(sender, e) handler(Text)
            Return Me
        End Function

        Friend Function OnPathChanged(handler As Action(Of String)) As DRAVOLIOPathTextBox
            Return OnTextChanged(handler)
        End Function

        ''' <summary>
        ''' Like OnTextChanged, each call adds a new handler that stays attached.
        ''' </summary>
        Friend Function OnBrowseRequested(handler As Action) As DRAVOLIOPathTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler PathBrowseRequested, Sub(sender, e) handler()
            Return Me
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

        ''' <summary>
        ''' Each option setter returns early when the value is unchanged; otherwise it re-normalizes
        ''' the current text. Normalization only removes or rewrites characters, so turning an
        ''' option off never restores what an earlier pass changed. For example, with slash
        ''' rewriting on and '/' preferred, "C:\a" becomes "C:/a". Disabling rewriting afterwards
        ''' leaves "C:/a".
        ''' </summary>
        Public Property AllowWildcards As Boolean
            Get
                Return _allowWildcards
            End Get
            Set(value As Boolean)
                If _allowWildcards = value Then Return
                _allowWildcards = value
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
                ' Characters other than '\' and '/' fall back to the current slash. Setting '|'
                ' therefore leaves the value equal, and the setter returns without touching the
                ' text.
                Dim normalized = DRAVOLIOPathTextBoxPolicy.NormalizePreferredSlash(value, _preferredSlash)
                If _preferredSlash = normalized Then Return
                _preferredSlash = normalized
                NormalizeCurrentText()
            End Set
        End Property

        ''' <summary>
        ''' Computed on each read from the current Text and options. It matches Text whenever that
        ''' text was already normalized under the same options.
        ''' </summary>
        Public ReadOnly Property NormalizedPathText As String
            Get
                Return NormalizePathText(Text)
            End Get
        End Property

        ''' <summary>
        ''' Checks the raw Text, not the normalized form, and uses the current wildcard option to
        ''' decide whether wildcard-like characters count.
        ''' </summary>
        Public ReadOnly Property HasInvalidPathChars As Boolean
            Get
                Return DRAVOLIOPathTextBoxPolicy.HasInvalidPathChars(Text, _allowWildcards)
            End Get
        End Property

        ''' <summary>
        ''' Tests the normalized form, so rewritten slashes and trimming are applied before the
        ''' absolute-path checks.
        ''' </summary>
        Public ReadOnly Property LooksLikeAbsolutePath As Boolean
            Get
                Return DRAVOLIOPathTextBoxPolicy.LooksLikeAbsolutePath(NormalizedPathText)
            End Get
        End Property

        Protected Overrides ReadOnly Property HasLeftIcon As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The same policy constant sizes the hit-test rectangle in GetBrowseButtonRectPx, so the
        ''' drawn button and the clickable area come from the same width.
        ''' </summary>
        Protected Overrides ReadOnly Property RightReservedWidthDip As Single
            Get
                Return DRAVOLIOPathTextBoxPolicy.BrowseReservedWidthDip
            End Get
        End Property

        Protected Overrides ReadOnly Property InteractionKindValue As Integer
            Get
                Return 22
            End Get
        End Property

        Protected Overrides Sub DrawLeftIcon(canvas As SKCanvas, iconRect As SKRect, dpi As Single)
            ' Skips drawing for a missing canvas or a rectangle of 1 pixel or less. Without a
            ' context or input theme, the muted text colour is used as the fallback.
            If canvas Is Nothing OrElse iconRect.Width <= 1.0F OrElse iconRect.Height <= 1.0F Then Return
            Dim ctx = TryGetContext()
            Dim iconColor = ZenleNor.Values.Color.Text.Muted.WithAlpha(190)
            If ctx IsNot Nothing AndAlso ctx.InputTheme IsNot Nothing Then
                iconColor = If(Enabled, ctx.InputTheme.Text.Placeholder.WithAlpha(210), ctx.InputTheme.Text.Disabled.WithAlpha(180))
            End If
            DRAVOLIOIconPainter.Draw(canvas, iconRect, PixelSnap.SafeDpi(dpi), DRAVOLIOPathTextBoxPolicy.ResolvePathIconKind(), iconColor, DRAVOLIOIconStyle.Outline, Nothing)
        End Sub

        ''' <summary>
        ''' Colour priority is disabled, then pressed, then hover. Only the disabled state changes
        ''' the glyph colour. If a theme state's fill is turned off, pressed and hover fall back to
        ''' the normal text colour at a lower alpha.
        ''' </summary>
        Protected Overrides Sub DrawRightAdornment(canvas As SKCanvas, ctx As JalriRexContext, rightRect As SKRect, dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse rightRect.Width <= 1.0F OrElse rightRect.Height <= 1.0F Then Return
            Dim theme = ctx.InputTheme
            If theme Is Nothing Then Return

            ' The button is inset 4.5 times the dpi factor and the glyph a further 5 times. With a
            ' factor of 1.0 and a 38 by 32 strip, the oval is 29 by 23 and the icon is 19 by 13. A
            ' non-square strip gives an ellipse rather than a circle.
            Dim buttonRect = InsetRect(rightRect, 4.5F * dpi)
            Dim background = theme.Text.Placeholder.WithAlpha(110)
            Dim glyph = theme.Text.Normal.WithAlpha(220)
            If Not Enabled Then
                background = theme.Text.Disabled.WithAlpha(52)
                glyph = theme.Text.Disabled.WithAlpha(145)
            ElseIf _browsePressed Then
                background = If(theme.States.Pressed.Fill.Enabled, theme.States.Pressed.Fill.Color.WithAlpha(128), theme.Text.Normal.WithAlpha(70))
            ElseIf _browseHover Then
                background = If(theme.States.Hover.Fill.Enabled, theme.States.Hover.Fill.Color.WithAlpha(98), theme.Text.Normal.WithAlpha(42))
            End If

            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = background
            }
                canvas.DrawOval(buttonRect, fill)
            End Using

            DRAVOLIOIconPainter.Draw(canvas, InsetRect(buttonRect, 5.0F * dpi), PixelSnap.SafeDpi(dpi), DRAVOLIOPathTextBoxPolicy.ResolveBrowseIconKind(), glyph, DRAVOLIOIconStyle.Outline, Nothing)
        End Sub

        ''' <summary>
        ''' The base handler runs first. A repaint is requested only when the hover state actually
        ''' flips, not on every move.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            MyBase.OnMouseMove(ctx, ptPx)
            Dim nextHover = IsPointInBrowseButton(ctx, ptPx)
            If nextHover <> _browseHover Then
                _browseHover = nextHover
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            MyBase.OnMouseLeave(ctx)
            ResetBrowseInteractionState()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' A left press on the button is consumed and not passed to the base. This keeps the
            ' caret and selection from reacting to clicks on the button.
            If button = CInt(MouseButtons.Left) AndAlso IsPointInBrowseButton(ctx, ptPx) Then
                _browsePressed = True
                InvalidateVisual()
                Return True
            End If
            Return MyBase.OnMouseDown(ctx, ptPx, button)
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Handled only if the press started on the button. The event fires only when the
            ' release is also on it, so dragging off cancels the click. The release is consumed
            ' either way. Hover is set from the release position so the button's look matches the
            ' pointer at once.
            If button = CInt(MouseButtons.Left) AndAlso _browsePressed Then
                Dim releasedOnButton = IsPointInBrowseButton(ctx, ptPx)
                _browsePressed = False
                _browseHover = releasedOnButton
                If releasedOnButton Then RaisePathBrowseRequested()
                InvalidateVisual()
                Return True
            End If
            Return MyBase.OnMouseUp(ctx, ptPx, button)
        End Function

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' In read-only mode every key goes to the base, so the browse shortcuts do nothing.
            If [ReadOnly] Then
                Return MyBase.OnKeyDown(ctx, keyCode)
            End If
            ' Modifier state is read from the global Control.ModifierKeys, not from keyCode. A
            ' browse key is consumed and does not reach the base.
            If DRAVOLIOPathTextBoxPolicy.ShouldRequestBrowseFromKey(keyCode, System.Windows.Forms.Control.ModifierKeys) Then
                RaisePathBrowseRequested()
                Return True
            End If
            Return MyBase.OnKeyDown(ctx, keyCode)
        End Function

        ''' <summary>
        ''' Text that the base class passes in goes through the same normalization as direct
        ''' assignments.
        ''' </summary>
        Protected Overrides Function FilterIncomingText(value As String) As String
            Return NormalizePathText(value)
        End Function

        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()
            ' Without this reset, a button pressed before the control was disabled, hidden or
            ' detached would keep its pressed or hover look. The same applies when no mouse-up
            ' arrives.
            ResetBrowseInteractionState()
        End Sub

        Protected Overrides Sub OnVisibleChanged()
            MyBase.OnVisibleChanged()
            ResetBrowseInteractionState()
        End Sub

        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            ResetBrowseInteractionState()
        End Sub

        Friend Function CreatePathTextBoxReadinessManifest() As DRAVOLIOPathTextBoxReadinessManifest
            Return DRAVOLIOPathTextBoxReadinessManifest.CreateCurrent()
        End Function

        Private Sub NormalizeCurrentText()
            Dim normalized = NormalizePathText(Text)
            ' Reassigns Text only when the ordinal comparison shows a real change.
            If Not String.Equals(Text, normalized, StringComparison.Ordinal) Then
                Text = normalized
            End If
        End Sub

        ''' <summary>
        ''' Reads all four option fields at call time, so results always follow the current
        ''' settings.
        ''' </summary>
        Private Function NormalizePathText(value As String) As String
            Return DRAVOLIOPathTextBoxPolicy.NormalizePathText(value, _trimOuterSpacesOnAssign, _normalizeSlashes, _preferredSlash, _allowWildcards)
        End Function

        Private Function IsPointInBrowseButton(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then Return False
            Dim rightRect = GetBrowseButtonRectPx(ctx)
            ' A missing context or a degenerate rectangle counts as outside the button.
            If rightRect.Width <= 1.0F OrElse rightRect.Height <= 1.0F Then Return False
            Return rightRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Recomputed from the current pixel bounds and dpi on each hit test, so moves or resizes
        ''' need no cached state.
        ''' </summary>
        Private Function GetBrowseButtonRectPx(ctx As JalriRexContext) As SKRect
            Dim rectPx = GetPixelBounds(ctx)
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Return InputLayoutPrimitives.ComputeInputRightAccessoryRect(DRAVOLIOSurfaceInteractionRing.SnapBaseRect(rectPx, metrics), dpi, DRAVOLIOPathTextBoxPolicy.BrowseReservedWidthDip)
        End Function

        Private Sub RaisePathBrowseRequested()
            RaiseEvent PathBrowseRequested(Me, EventArgs.Empty)
        End Sub

        Private Sub ResetBrowseInteractionState()
            Dim changed As Boolean
            If _browseHover Then
                _browseHover = False
                changed = True
            End If
            If _browsePressed Then
                _browsePressed = False
                changed = True
            End If
            ' Requests at most one repaint, and only when either flag was actually set.
            If changed Then InvalidateVisual()
        End Sub

        ''' <summary>
        ''' No clamping is applied. If the amount exceeds half of a side, Left passes Right and the
        ''' width becomes negative.
        ''' </summary>
        Private Shared Function InsetRect(r As SKRect, amount As Single) As SKRect
            Return New SKRect(r.Left + amount, r.Top + amount, r.Right - amount, r.Bottom - amount)
        End Function

#Region "Core Facade"
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOPathTextBox
            SetSize(sizeIntent)
            Return Me
        End Function
#End Region
    End Class

    ''' <summary>
    ''' Stateless rules shared by DRAVOLIOPathTextBox. Every input is null-tolerant and treated as an
    ''' empty string.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPathTextBoxPolicy
        Friend Const BrowseReservedWidthDip As Single = 38.0F

        Private Sub New()
        End Sub

        Friend Shared Function ResolveDefaultPlaceholder() As String
            Return "Path..."
        End Function

        Friend Shared Function NormalizePlaceholder(value As String) As String
            ' Line breaks and tabs become spaces, runs of whitespace collapse, and the ends are
            ' trimmed. For example, "  Select\r\n  folder\t" becomes "Select folder".
            Return CollapseSpaces((If(value, String.Empty)).Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")).Trim()
        End Function

        Friend Shared Function NormalizeMaxLength(value As Integer) As Integer
            Return System.Math.Max(0, value)
        End Function

        Friend Shared Function NormalizePreferredSlash(value As Char, fallback As Char) As Char
            If value = "\"c OrElse value = "/"c Then Return value
            ' The fallback is normalized as well: a '/' fallback gives '/', and any other fallback
            ' gives '\'.
            Return If(fallback = "/"c, "/"c, "\"c)
        End Function

        Friend Shared Function NormalizePathText(value As String, trimOuterSpacesOnAssign As Boolean, normalizeSlashes As Boolean, preferredSlash As Char, allowWildcards As Boolean) As String
            Dim working = If(value, String.Empty)
            ' Line breaks are removed without adding a space, so "C:\a" followed by a newline and
            ' "b" joins into "C:\ab". Tabs become spaces before trimming, so a trailing tab is
            ' trimmed away.
            working = working.Replace(vbCrLf, String.Empty).Replace(vbCr, String.Empty).Replace(vbLf, String.Empty).Replace(vbTab, " ")
            If trimOuterSpacesOnAssign Then working = working.Trim()
            ' Empty or all-space input returns early, before the character pass.
            If working.Length = 0 Then Return String.Empty

            ' Any preferred character other than the two slashes yields a backslash here.
            Dim normalizedSlash = NormalizePreferredSlash(preferredSlash, "\"c)
            Dim invalidChars = System.IO.Path.GetInvalidPathChars()
            Dim builder As New StringBuilder(working.Length)
            ' Each character is dropped if it is in the platform's invalid list, or if it is a
            ' wildcard-like character and wildcards are off. Otherwise it is kept, or replaced
            ' when it is a slash and rewriting is on. For example, with wildcards off, rewriting
            ' on and '/' preferred, "C:\dir\*.txt" becomes "C:/dir/.txt".
            For Each ch In working
                If Array.IndexOf(invalidChars, ch) >= 0 Then Continue For
                If Not allowWildcards AndAlso (ch = """"c OrElse ch = "*"c OrElse ch = "<"c OrElse ch = ">"c OrElse ch = "?"c OrElse ch = "|"c) Then Continue For
                If normalizeSlashes AndAlso (ch = "\"c OrElse ch = "/"c) Then
                    builder.Append(normalizedSlash)
                Else
                    builder.Append(ch)
                End If
            Next
            Return builder.ToString()
        End Function

        Friend Shared Function HasInvalidPathChars(value As String, allowWildcards As Boolean) As Boolean
            Dim working = If(value, String.Empty)
            ' Checks the raw value with no trimming, using the same character rules as
            ' NormalizePathText. It returns True at the first offending character.
            If working.Length = 0 Then Return False
            Dim invalidChars = System.IO.Path.GetInvalidPathChars()
            For Each ch In working
                If Array.IndexOf(invalidChars, ch) >= 0 Then Return True
                If Not allowWildcards AndAlso (ch = """"c OrElse ch = "*"c OrElse ch = "<"c OrElse ch = ">"c OrElse ch = "?"c OrElse ch = "|"c) Then Return True
            Next
            Return False
        End Function

        Friend Shared Function LooksLikeAbsolutePath(value As String) As Boolean
            Dim working = (If(value, String.Empty)).Trim()
            If working.Length = 0 Then Return False
            ' A leading double slash in either direction counts as absolute, as does a drive
            ' letter followed by a colon and a separator. A "~/" or "~\" prefix also counts, for
            ' example "~/docs". Anything else defers to Path.IsPathRooted, so "docs\a" gives
            ' False.
            If working.StartsWith("\\", StringComparison.Ordinal) OrElse working.StartsWith("//", StringComparison.Ordinal) Then Return True
            If working.Length >= 3 AndAlso Char.IsLetter(working(0)) AndAlso working(1) = ":"c AndAlso (working(2) = "\"c OrElse working(2) = "/"c) Then Return True
            If working.StartsWith("~/", StringComparison.Ordinal) OrElse working.StartsWith("~\", StringComparison.Ordinal) Then Return True
            Return System.IO.Path.IsPathRooted(working)
        End Function

        Friend Shared Function ShouldRequestBrowseFromKey(keyCode As Keys, modifiers As Keys) As Boolean
            ' Modifier bits are masked off the key code. F4 triggers regardless of modifiers.
            ' Modifiers are tested by inclusion, so Ctrl+Shift+Enter matches like Ctrl+Enter, and
            ' Alt+Shift+Down like Alt+Down.
            Dim key = keyCode And Keys.KeyCode
            Dim altPressed = (modifiers And Keys.Alt) = Keys.Alt
            Dim controlPressed = (modifiers And Keys.Control) = Keys.Control
            If key = Keys.F4 Then Return True
            If altPressed AndAlso key = Keys.Down Then Return True
            If controlPressed AndAlso key = Keys.Enter Then Return True
            Return False
        End Function

        Friend Shared Function ResolvePathIconKind() As DRAVOLIOIconKind
            Return DRAVOLIOIconKind.Folder
        End Function

        Friend Shared Function ResolveBrowseIconKind() As DRAVOLIOIconKind
            Return DRAVOLIOIconKind.OpenFolder
        End Function

        Friend Shared Function HasOfficialTextInputBaseRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasOfficialDravolioIconRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasOfficialFilePickerHandoffBoundary() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeTextBoxRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelPathService() As Boolean
            Return True
        End Function

        Private Shared Function CollapseSpaces(value As String) As String
            ' Collapses each run of any whitespace into one space, for example "a \t b" into "a
            ' b". A leading run stays as a single space for the caller to trim.
            If String.IsNullOrEmpty(value) Then Return String.Empty
            Dim builder As New StringBuilder(value.Length)
            Dim lastWasSpace As Boolean
            For Each ch In value
                If Char.IsWhiteSpace(ch) Then
                    If Not lastWasSpace Then builder.Append(" "c)
                    lastWasSpace = True
                    Continue For
                End If
                builder.Append(ch)
                lastWasSpace = False
            Next
            Return builder.ToString()
        End Function
    End Class
End Namespace
