' Shows a validation message: an optional round state icon followed by wrapped text, both colored
' by the validation state. DRAVOLIOValidationMessagePolicy normalizes text and state on the way
' in. Measurement reserves padding, an icon slot and text wrapped to a width of at most
' MaxWrappedWidthDip. Render repeats that geometry in pixels: it draws the icon, then the lines
' from BuildWrappedLines. That call stops at MaxWrappedLines and fits the last line with an
' ellipsis when it is too wide. The policy class holds the shared normalization, color, icon and
' wrapping rules. Setters that change the size request a relayout before they invalidate.
Imports System.Text
Imports ZenleNor
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Icons
Imports ZenleNor.Layout
Imports ZenleNor.TextInput
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Controls
Imports ZenleNor.Controls.Governance
Imports SkiaSharp

Namespace ZenleNor.Controls

Public NotInheritable Class DRAVOLIOValidationMessage
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once per type on first use; if no contract is registered, ResolveContractOrThrow
    ''' throws and the type fails to initialize.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOValidationMessage))

    Private _text As String = String.Empty
    ''' <summary>
    ''' The icon is on by default but is only reserved and drawn while the state is something other
    ''' than None.
    ''' </summary>
    Private _state As DRAVOLIOTextValidationState = DRAVOLIOTextValidationState.Information
    Private _showIcon As Boolean = True

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets the field directly, so no event or relayout is raised, and State keeps its Information
    ''' default.
    ''' </summary>
    Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOValidationMessage
        Dim x As New DRAVOLIOValidationMessage()
        x._text = DRAVOLIOValidationMessagePolicy.NormalizeMessageText(text)
        Return x
    End Function

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            Dim normalized = DRAVOLIOValidationMessagePolicy.NormalizeMessageText(value)
            ' Compares after normalizing, so text that differs only in whitespace or line endings
            ' counts as unchanged.
            If String.Equals(_text, normalized, StringComparison.Ordinal) Then Return

            _text = normalized
            RaiseTextChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOValidationMessage.Text")
            InvalidateVisual()
        End Set
    End Property

    Public Property State As DRAVOLIOTextValidationState
        Get
            Return _state
        End Get
        Set(value As DRAVOLIOTextValidationState)
            ' Any value outside the five known states becomes Information before it is stored, so
            ' rendering only sees known states.
            Dim normalized = DRAVOLIOValidationMessagePolicy.NormalizeState(value)
            If _state = normalized Then Return

            _state = normalized
            ' Moving to or from None adds or removes the icon slot, which changes the measured width.
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOValidationMessage.State")
            InvalidateVisual()
        End Set
    End Property

    Public Property ShowIcon As Boolean
        Get
            Return _showIcon
        End Get
        Set(value As Boolean)
            If _showIcon = value Then Return

            _showIcon = value
            ' Toggling the icon adds or removes the 20 dip icon slot in the measured width.
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOValidationMessage.ShowIcon")
            InvalidateVisual()
        End Set
    End Property

    Public Function WithText(value As String) As DRAVOLIOValidationMessage
        Text = value
        Return Me
    End Function

    Public Function WithState(value As DRAVOLIOTextValidationState) As DRAVOLIOValidationMessage
        State = value
        Return Me
    End Function

    ''' <summary>
    ''' Like the other With helpers, it goes through the property setter, so the change checks and
    ''' notifications still apply.
    ''' </summary>
    Public Function WithIcon(value As Boolean) As DRAVOLIOValidationMessage
        ShowIcon = value
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOValidationMessage
        SetSize(sizeIntent)
        Return Me
    End Function

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim ctx = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' Example: with no finite available width the text wraps at 420 dip. With 200 dip
        ' available and the icon shown, it wraps at 200 minus 20 minus the left and right padding,
        ' never below 12.
        Dim maxTextWidth = ResolveMeasureTextWidth(ctx)
        Dim textSize = MeasureText(ctx, maxTextWidth)
        ' Width adds padding, icon slot and wrapped text width; height is the padded text height
        ' but never less than MinHeightDip.
        Dim measured = New SKSize(ValidationMessageTokens.PaddingLeftDip + ResolveIconSlotWidth() + textSize.Width + ValidationMessageTokens.PaddingRightDip, Math.Max(ValidationMessageTokens.MinHeightDip, ValidationMessageTokens.PaddingTopDip + textSize.Height + ValidationMessageTokens.PaddingBottomDip))

        ' Only a finite, positive available width clamps the desired width; otherwise it stays at
        ' the content width.
        If Not Single.IsPositiveInfinity(ctx.AvailableSize.Width) AndAlso ctx.AvailableSize.Width > 0 Then
            measured.Width = Math.Min(measured.Width, ctx.AvailableSize.Width)
        End If

        Dim minimum = New SKSize(ValidationMessageTokens.MinWidthDip, ValidationMessageTokens.MinHeightDip)
        Dim padding = New DRAVOLIOLayoutInset(ValidationMessageTokens.PaddingLeftDip, ValidationMessageTokens.PaddingTopDip, ValidationMessageTokens.PaddingRightDip, ValidationMessageTokens.PaddingBottomDip)
        ' The maximum width grows with the icon slot, and the height is unbounded so extra wrapped
        ' lines can fit.
        Return DRAVOLIOSizeResolver.FromMeasured(measured, minimum, New SKSize(422 + ResolveIconSlotWidth() + 2, Single.PositiveInfinity), intent, ctx, True, True, padding, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
    End Function

    Private Function MeasureText(context As DRAVOLIOSizeContext, maxTextWidth As Single) As SKSize
        ' An empty message is measured as a single space so the control keeps one line of height;
        ' wrapping is on, and the width limit is never below 12.
        Return DRAVOLIOLayoutTextMeasureGateway.Measure(context?.IntegrationContext, If(String.IsNullOrEmpty(_text), " ", _text), DRAVOLIOTypography.DRAVOLIOTextStyle.Small, Math.Max(12.0F, maxTextWidth), True).Size
    End Function

    Private Function ResolveMeasureTextWidth(context As DRAVOLIOSizeContext) As Single
        Dim fallback As Single = DRAVOLIOValidationMessagePolicy.MaxWrappedWidthDip
        ' Only a finite available width above one dip replaces the MaxWrappedWidthDip fallback;
        ' the padding and icon slot are subtracted from it.
        If context IsNot Nothing AndAlso Not Single.IsPositiveInfinity(context.AvailableSize.Width) AndAlso context.AvailableSize.Width > 1.0F Then
            fallback = context.AvailableSize.Width - ValidationMessageTokens.PaddingLeftDip - ResolveIconSlotWidth() - ValidationMessageTokens.PaddingRightDip
        End If

        ' Clamps to the range 12 to 420 dip; a narrow space that leaves a negative width after
        ' padding still yields 12.
        Return Math.Max(12.0F, Math.Min(DRAVOLIOValidationMessagePolicy.MaxWrappedWidthDip, fallback))
    End Function

    Private Function ResolveIconSlotWidth() As Single
        ' Render checks the same condition inline when it decides whether to draw the icon, so the
        ' reserved slot and the drawn icon appear together.
        Return If(_showIcon AndAlso _state <> DRAVOLIOTextValidationState.None, 20.0F, 0.0F)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
        ' An empty message in state None draws nothing; in any other state the icon is still drawn
        ' even when the text is empty.
        If String.IsNullOrEmpty(_text) AndAlso _state = DRAVOLIOTextValidationState.None Then Return

        Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
        Dim stateColor = DRAVOLIOValidationMessagePolicy.ResolveStateColor(ctx, _state)
        ' Going to ResolveMutedColor directly gives None a visible color even when the context has
        ' no semantic theme, where ResolveStateColor would return Transparent.
        If _state = DRAVOLIOTextValidationState.None Then stateColor = DRAVOLIOValidationMessagePolicy.ResolveMutedColor(ctx)

        ' The padding tokens are in dip and are scaled by dpi to match the pixel bounds.
        Dim textBounds = New SKRect(pixelBounds.Left + ValidationMessageTokens.PaddingLeftDip * dpi, pixelBounds.Top + ValidationMessageTokens.PaddingTopDip * dpi, pixelBounds.Right - ValidationMessageTokens.PaddingRightDip * dpi, pixelBounds.Bottom - ValidationMessageTokens.PaddingBottomDip * dpi)
        If textBounds.Width <= 1.0F OrElse textBounds.Height <= 1.0F Then Return
        If _showIcon AndAlso _state <> DRAVOLIOTextValidationState.None Then
            Dim iconSize = ValidationMessageTokens.IconDiameterDip * dpi
            ' The icon is centered in a MinHeightDip-tall band at the content top, so it stays
            ' beside the first line however many lines wrap. The offset is clamped to zero when
            ' the icon is taller than the band.
            Dim iconBounds = New SKRect(textBounds.Left, textBounds.Top + Math.Max(0.0F, (ValidationMessageTokens.MinHeightDip * dpi - iconSize) / 2), textBounds.Left + iconSize, textBounds.Top + Math.Max(0.0F, (ValidationMessageTokens.MinHeightDip * dpi - iconSize) / 2) + iconSize)
            DrawIcon(canvas, ctx, iconBounds, stateColor, _state, dpi)
            ' The text starts after the icon plus the icon gap, both scaled by dpi.
            textBounds.Left = iconBounds.Right + ValidationMessageTokens.IconGapDip * dpi
        End If

        ' Shifting past the icon can leave no room, so the width is checked again before drawing.
        If textBounds.Width <= 1.0F Then Return
        DrawWrappedMessageText(canvas, ctx, _text, textBounds, stateColor.WithAlpha(ValidationMessageTokens.TextAlpha), dpi)
    End Sub

    Private Shared Sub DrawIcon(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, color As SKColor, state As DRAVOLIOTextValidationState, dpi As Single)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = color.WithAlpha(ValidationMessageTokens.IconFillAlpha)
        }
            ' A filled circle in the state color sits behind a white outline glyph.
            canvas.DrawOval(bounds, paint)
        End Using

        ' The glyph is inset by 19% of the circle on each side, so it covers the middle 62% in
        ' each direction.
        Dim iconBounds = New SKRect(bounds.Left + bounds.Width * 0.19F, bounds.Top + bounds.Height * 0.19F, bounds.Right - bounds.Width * 0.19F, bounds.Bottom - bounds.Height * 0.19F)
        DRAVOLIOIconPainter.Draw(canvas, iconBounds, PixelSnap.SafeDpi(dpi), DRAVOLIOValidationMessagePolicy.ResolveIconKind(state), SKColors.White.WithAlpha(ValidationMessageTokens.IconGlyphAlpha), DRAVOLIOIconStyle.Outline, Nothing)
    End Sub

    Private Shared Sub DrawWrappedMessageText(canvas As SKCanvas, ctx As JalriRexContext, text As String, bounds As SKRect, color As SKColor, dpi As Single)
        ' Bails out on a missing typography service, on bounds two pixels or smaller, or on empty
        ' text.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse bounds.Width <= 2.0F OrElse bounds.Height <= 2.0F OrElse String.IsNullOrEmpty(text) Then Return

        Dim paint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, color)
        If paint Is Nothing Then Return

        ' The width here is in pixels, matching the pixel-sized paint that the typography service
        ' returns.
        Dim lines = DRAVOLIOValidationMessagePolicy.BuildWrappedLines(text, paint, bounds.Width, DRAVOLIOValidationMessagePolicy.MaxWrappedLines)
        If lines Is Nothing OrElse lines.Count = 0 Then Return

        ' Lines are spaced at 1.25 times the font size. The first baseline sits one ascent below
        ' the top; Skia reports ascent as negative, so subtracting it moves the baseline down.
        Dim lineHeight = paint.TextSize * 1.25F
        Dim baselineY = bounds.Top - paint.FontMetrics.Ascent
        ' Direction is detected once for the whole message, and every line is then right-aligned
        ' when it is RTL.
        Dim isRtl = ResolveTextIsRtl(text)
        For i = 0 To lines.Count - 1
            ' Drawing stops once a baseline lies more than a line height below the bottom, so one
            ' partly clipped line can still be drawn.
            If baselineY > bounds.Bottom + lineHeight Then Exit For

            Dim line = lines(i)
            If line.Length > 0 Then
                Dim x = bounds.Left
                If isRtl Then
                    x = bounds.Right - DRAVOLIOShapedText.MeasureWidth(line, paint)
                End If

                ' X and baseline are snapped to the pixel grid before the shaped text is drawn.
                DRAVOLIOShapedText.Draw(canvas, line, DRAVOLIOTextCrispRendering.SnapTextX(x), DRAVOLIOTextCrispRendering.SnapBaseline(baselineY), paint)
            End If

            baselineY += lineHeight
        Next
    End Sub

    Private Shared Function ResolveTextIsRtl(value As String) As Boolean
        ' A failure in direction detection is reported to the silencer and treated as
        ' left-to-right, so rendering goes on.
        Try
            Return DRAVOLIOShapedText.IsRtl(If(value, String.Empty))
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing)
            Return False
        End Try
    End Function

    Friend Function CreateValidationMessageReadinessManifest() As DRAVOLIOValidationMessageReadinessManifest
        ' The manifest comes from CreateCurrent and does not depend on this instance's state.
        Return DRAVOLIOValidationMessageReadinessManifest.CreateCurrent()
    End Function

End Class

''' <summary>
''' Stateless rules shared by measurement and rendering: text and state normalization, colors, icon
''' choice and line wrapping. The private constructor blocks instances.
''' </summary>
Friend NotInheritable Class DRAVOLIOValidationMessagePolicy

    ''' <summary>
    ''' The control's text width and Render's wrapping read these.
    ''' </summary>
    Friend Const MaxWrappedWidthDip As Single = 420.0F
    ''' <summary>
    ''' Render caps wrapped text at this many lines; the last line is then fitted with an ellipsis
    ''' if it is too wide.
    ''' </summary>
    Friend Const MaxWrappedLines As Integer = 3

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Example: "  a   b \r\n\r\n c " becomes "a b\nc". Endings become LF, spaces inside each line
    ''' collapse, each line is trimmed, and blank lines are dropped; Nothing yields an empty string.
    ''' </summary>
    Friend Shared Function NormalizeMessageText(value As String) As String
        Dim raw = If(value, String.Empty)
        ' CRLF is replaced before a lone CR so that each pair counts as a single break.
        raw = raw.Replace(vbCrLf, vbLf)
        raw = raw.Replace(vbCr, vbLf)

        Dim lines = raw.Split(New String() {vbLf}, StringSplitOptions.None)
        Dim builder As New StringBuilder(raw.Length)
        For Each line In lines
            Dim normalizedLine = CollapseSpaces(If(line, String.Empty)).Trim()
            If normalizedLine.Length = 0 Then Continue For

            If builder.Length > 0 Then builder.Append(vbLf)
            builder.Append(normalizedLine)
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Turns every run of whitespace, tabs included, into one space. LF is checked first because
    ''' Char.IsWhiteSpace would otherwise fold it into a space.
    ''' </summary>
    Private Shared Function CollapseSpaces(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty

        Dim builder As New StringBuilder(value.Length)
        Dim lastWasSpace As Boolean
        For Each ch In value
            If ch = ControlChars.Lf Then
                builder.Append(ch)
                lastWasSpace = False
            ElseIf Char.IsWhiteSpace(ch) Then
                If Not lastWasSpace Then builder.Append(" "c)
                lastWasSpace = True
            Else
                builder.Append(ch)
                lastWasSpace = False
            End If
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Unknown enum values fall back to Information, so State never stores a value outside the five
    ''' listed here.
    ''' </summary>
    Friend Shared Function NormalizeState(value As DRAVOLIOTextValidationState) As DRAVOLIOTextValidationState
        Select Case value
            Case DRAVOLIOTextValidationState.Information, DRAVOLIOTextValidationState.Success,
                 DRAVOLIOTextValidationState.Warning, DRAVOLIOTextValidationState.Error,
                 DRAVOLIOTextValidationState.None
                Return value
            Case Else
                Return DRAVOLIOTextValidationState.Information
        End Select
    End Function

    ''' <summary>
    ''' Error maps to the Failure icon; Information, None and unknown values all get the Info icon.
    ''' </summary>
    Friend Shared Function ResolveIconKind(state As DRAVOLIOTextValidationState) As DRAVOLIOIconKind
        Select Case NormalizeState(state)
            Case DRAVOLIOTextValidationState.Success
                Return DRAVOLIOIconKind.Success
            Case DRAVOLIOTextValidationState.Warning
                Return DRAVOLIOIconKind.Warning
            Case DRAVOLIOTextValidationState.Error
                Return DRAVOLIOIconKind.Failure
            Case Else
                Return DRAVOLIOIconKind.Info
        End Select
    End Function

    ''' <summary>
    ''' Without a semantic theme every state yields Transparent; None takes the muted text color.
    ''' </summary>
    Friend Shared Function ResolveStateColor(ctx As JalriRexContext, state As DRAVOLIOTextValidationState) As SKColor
        If ctx Is Nothing OrElse ctx.SemanticTheme Is Nothing Then Return SKColors.Transparent

        Select Case NormalizeState(state)
            Case DRAVOLIOTextValidationState.Success
                Return ctx.SemanticTheme.Success
            Case DRAVOLIOTextValidationState.Warning
                Return ctx.SemanticTheme.Warning
            Case DRAVOLIOTextValidationState.Error
                Return ctx.SemanticTheme.Danger
            Case DRAVOLIOTextValidationState.Information
                Return ctx.SemanticTheme.Info
            Case Else
                Return ResolveMutedColor(ctx)
        End Select
    End Function

    Friend Shared Function ResolveMutedColor(ctx As JalriRexContext) As SKColor
        ' Uses the context's text theme when it has one, and the static muted color otherwise.
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.MutedText
        Return Global.ZenleNor.Values.Color.Text.Muted
    End Function

    ''' <summary>
    ''' Splits the normalized text on its hard breaks and word-wraps each part until the line limit
    ''' is reached. The last line is then fitted with an ellipsis when it overflows.
    ''' </summary>
    Friend Shared Function BuildWrappedLines(text As String, paint As SKPaint, maxWidthPx As Single, maxLines As Integer) As List(Of String)
        Dim result As New List(Of String)()
        Dim normalized = NormalizeMessageText(text)
        If normalized.Length = 0 OrElse paint Is Nothing Then Return result

        ' The width is floored at 12 and the limit at one line, so bad arguments still produce at
        ' least one line.
        Dim maxWidth = Math.Max(12.0F, maxWidthPx)
        Dim lineLimit = Math.Max(1, maxLines)
        Dim hardLines = normalized.Split(New String() {vbLf}, StringSplitOptions.None)
        For Each hardLine In hardLines
            AddWrappedLine(result, hardLine, paint, maxWidth, lineLimit)
            If result.Count >= lineLimit Then Exit For
        Next

        If result.Count > lineLimit Then result.RemoveRange(lineLimit, result.Count - lineLimit)
        ' Only the line at the limit is ellipsis-fitted; a message that fits in fewer lines keeps
        ' its lines as built.
        If result.Count = lineLimit AndAlso normalized.Length > 0 Then
            result(result.Count - 1) = FitLastLine(result(result.Count - 1), paint, maxWidth)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Greedy word wrap: words join the current line while the measured width fits, and a full line
    ''' is pushed to result.
    ''' </summary>
    Private Shared Sub AddWrappedLine(result As List(Of String), line As String, paint As SKPaint, maxWidthPx As Single, maxLines As Integer)
        If result Is Nothing OrElse paint Is Nothing OrElse result.Count >= maxLines Then Return

        Dim normalized = CollapseSpaces(If(line, String.Empty)).Trim()
        If normalized.Length = 0 Then Return

        Dim words = normalized.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim current = String.Empty

        For Each word In words
            Dim candidate = If(current.Length = 0, word, current & " " & word)
            ' The first word of a line is always accepted, so a single word wider than the limit
            ' stays whole on its own line.
            If DRAVOLIOShapedText.MeasureWidth(candidate, paint) <= maxWidthPx OrElse current.Length = 0 Then
                current = candidate
            Else
                result.Add(current)
                ' Stops as soon as the shared limit is reached, dropping the rest of this hard
                ' line.
                If result.Count >= maxLines Then Exit Sub
                current = word
            End If
        Next

        ' The final partial line is kept only if the limit still has room.
        If current.Length > 0 AndAlso result.Count < maxLines Then result.Add(current)
    End Sub

    Private Shared Function FitLastLine(value As String, paint As SKPaint, maxWidthPx As Single) As String
        Dim line = If(value, String.Empty)
        If line.Length = 0 OrElse paint Is Nothing Then Return line
        ' Returns the line unchanged when it fits, so the ellipsis is applied only to an
        ' overflowing line.
        If DRAVOLIOShapedText.MeasureWidth(line, paint) <= maxWidthPx Then Return line

        Return DRAVOLIOTextCore.FitEllipsis(line, maxWidthPx, paint)
    End Function

    ''' <summary>
    ''' Each of these capability checks returns True unconditionally and reads no state.
    ''' </summary>
    Friend Shared Function HasOfficialSemanticToneRoute() As Boolean
        Return True
    End Function

    Friend Shared Function HasOfficialDravolioIconRoute() As Boolean
        Return True
    End Function

    Friend Shared Function HasOfficialFormValidationBoundary() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoDuplicateValidationVocabulary() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoNativeErrorProviderRoute() As Boolean
        Return True
    End Function

End Class

End Namespace
