' Computes the pixel size and text layout of a message box panel at a given DPI without drawing
' it. Measure resolves metrics, paints and the button list, then calls MeasureFixedSize up to
' three times. The first pass uses the fixed panel size. If text overflows and the maximum height
' allows, a second pass grows the panel by the overflow, clamped to the maximum. If scrolling
' still remains, a final pass at that height narrows the wrap width to leave room for a scroll
' rail. MeasureFixedSize takes the content rectangle from the panel shell, wraps the message and
' detail text, and stacks their heights. It reserves bottom space for the company icon, check box
' and buttons, and derives the viewport height and scroll offset from what is left.
Imports SkiaSharp
Imports ZenleNor.Components
Imports ZenleNor.General
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Rendering

Friend NotInheritable Class MessageBoxMeasureEngine

    Private Sub New()
        ' static only
    End Sub

    ''' <summary>
    ''' Returns a default, all-zero result when typography or any of the three paints is missing.
    ''' Callers must therefore treat zero sizes as "could not measure".
    ''' </summary>
    Friend Shared Function Measure(dpi As Single,
                                   request As MessageBoxRequest,
                                   ctx As Theming.JalriRexContext,
                                   metrics As Components.MessageBoxMetrics) As MessageBoxMeasureResult
        Dim result As New MessageBoxMeasureResult()

        ' A missing request becomes a default one, so later member access on it cannot fail.
        If request Is Nothing Then request = New MessageBoxRequest()

        If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return result

        metrics = ResolveMetrics(request, metrics)
        dpi = PixelSnap.SafeDpi(dpi)

        ' Metrics are in device-independent units and are multiplied by the snapped DPI. Width and
        ' height are kept at least one pixel, and the maximum height is never below the fixed
        ' height.
        Dim fixedPanelWidth As Single = Math.Max(1.0F, metrics.FixedPanelWidth * dpi)
        Dim fixedPanelHeight As Single = Math.Max(1.0F, metrics.FixedPanelHeight * dpi)
        Dim maxPanelHeight As Single = Math.Max(fixedPanelHeight, metrics.MaxPanelHeight * dpi)

        Dim safeButtons As IReadOnlyList(Of DRAVOLIOButtonSpec) = MessageBoxLayoutEngine.GetSafeButtons(request)

        ' These colours only apply when no surface profile resolves. They feed the paint lookup,
        ' not the measured sizes.
        Dim fallbackText As SKColor = SKColors.Black
        Dim fallbackSubText As SKColor = SKColors.Gray
        Dim surfaceProfile As DRAVOLIOSurfaceThemeProfile = DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)
        If surfaceProfile IsNot Nothing Then
            fallbackText = surfaceProfile.Chrome.TextTitle
            fallbackSubText = surfaceProfile.Chrome.TextDetail
        End If

        Dim messagePaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, fallbackText)
        Dim detailPaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, fallbackSubText)
        Dim buttonPaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Button, fallbackText)

        If messagePaint Is Nothing OrElse detailPaint Is Nothing OrElse buttonPaint Is Nothing Then
            Return result
        End If

        Dim fixedMeasure As MessageBoxMeasureResult = MeasureFixedSize(
            fixedPanelWidth,
            fixedPanelHeight,
            dpi,
            request,
            safeButtons,
            messagePaint,
            detailPaint,
            buttonPaint,
            metrics,
            reserveScrollRail:=False)

        Dim finalMeasure As MessageBoxMeasureResult = fixedMeasure
        ' The half-pixel tolerance skips the growth pass when the maximum height is effectively
        ' the fixed height. For example, a fixed height of 300 px with an overflow of 120 px and a
        ' maximum of 380 px requests 420 px, which is clamped to 380 px.
        If fixedMeasure.HasScrollableContent AndAlso maxPanelHeight > fixedPanelHeight + 0.5F Then
            Dim requestedHeight As Single = fixedPanelHeight + fixedMeasure.MaxContentScrollOffsetY
            If requestedHeight < fixedPanelHeight Then requestedHeight = fixedPanelHeight
            If requestedHeight > maxPanelHeight Then requestedHeight = maxPanelHeight

            finalMeasure = MeasureFixedSize(
                fixedPanelWidth,
                requestedHeight,
                dpi,
                request,
                safeButtons,
                messagePaint,
                detailPaint,
                buttonPaint,
                metrics,
                reserveScrollRail:=False)
        End If

        ' Reserving the rail narrows the wrap width, which can add lines, so this last pass may
        ' report a larger overflow than the pass before it. The height is not grown again
        ' afterwards.
        If finalMeasure.HasScrollableContent Then
            finalMeasure = MeasureFixedSize(
                fixedPanelWidth,
                finalMeasure.PanelHeight,
                dpi,
                request,
                safeButtons,
                messagePaint,
                detailPaint,
                buttonPaint,
                metrics,
                reserveScrollRail:=True)
        End If

        Return finalMeasure
    End Function

    ''' <summary>
    ''' Precedence is the request's own override, then the metrics passed in, then freshly created
    ''' defaults, so the result is never Nothing.
    ''' </summary>
    Private Shared Function ResolveMetrics(request As MessageBoxRequest,
                                           metrics As Components.MessageBoxMetrics) As Components.MessageBoxMetrics

        If request IsNot Nothing AndAlso request.MetricsOverride IsNot Nothing Then
            Return request.MetricsOverride
        End If

        If metrics IsNot Nothing Then
            Return metrics
        End If

        Return MessageBoxMetricsDefaults.Create()
    End Function

    ''' <summary>
    ''' Measures everything for one exact panel size. Both panel dimensions are recorded first, so
    ''' an early return still reports them.
    ''' </summary>
    Private Shared Function MeasureFixedSize(panelWidth As Single,
                                             panelHeight As Single,
                                             dpi As Single,
                                             request As MessageBoxRequest,
                                             buttons As IReadOnlyList(Of DRAVOLIOButtonSpec),
                                             messagePaint As SKPaint,
                                             detailPaint As SKPaint,
                                             buttonPaint As SKPaint,
                                             metrics As Components.MessageBoxMetrics,
                                             reserveScrollRail As Boolean) As MessageBoxMeasureResult

        Dim result As New MessageBoxMeasureResult()
        result.PanelWidth = panelWidth
        result.PanelHeight = panelHeight

        ' The panel is placed at the origin with a fresh interaction state, so the shell's content
        ' rectangle is measured in panel-local pixels.
        Dim shellSpec As DRAVOLIOPanelShellSpec = MessageBoxShellAdapter.CreateSpec(
            New SKRect(0, 0, panelWidth, panelHeight),
            request,
            New MessageBoxInteractionState())

        Dim shellResult As DRAVOLIOPanelShellResult = DRAVOLIOPanelShellRenderer.Measure(dpi, shellSpec)
        If shellResult Is Nothing OrElse shellResult.ContentRectPx.IsEmpty Then
            Return result
        End If

        Dim contentRect As SKRect = shellResult.ContentRectPx
        Dim contentWidth As Single = Math.Max(0.0F, contentRect.Width)
        If contentWidth < 1.0F Then
            Return result
        End If

        Dim contentTopGap As Single = metrics.ContentTopGap * dpi
        Dim contentBottomGap As Single = metrics.ContentBottomGap * dpi
        Dim detailTopGap As Single = metrics.DetailTopGap * dpi
        Dim buttonsRowGap As Single = metrics.ButtonsRowGap * dpi
        Dim buttonsColumnGap As Single = metrics.ButtonsColumnGap * dpi
        Dim buttonHeight As Single = metrics.ButtonHeight * dpi
        Dim messageExtraLeading As Single = MessageBoxTokens.MessageLeadingDip * dpi
        Dim detailExtraLeading As Single = MessageBoxTokens.DetailLeadingDip * dpi

        ' This gap is zero at every DPI, so it adds nothing to the stacked height below.
        Dim messageIconGap As Single = 0.0F * dpi

        Dim companyIconSize As Single = 0.0F
        ' Space is reserved for the company icon only when the icon asks for it. Otherwise its
        ' size and the outer height below both stay zero.
        If request.CompanyIcon IsNot Nothing AndAlso request.CompanyIcon.RequiresLayoutReservation() Then
            companyIconSize = ResolveAdaptiveSize(
                panelWidth,
                metrics.CompanyIconMinSize * dpi,
                metrics.CompanyIconPreferredSize * dpi,
                metrics.CompanyIconMaxSize * dpi,
                MessageBoxTokens.CompanyIconTextWidthMinDip * dpi,
                MessageBoxTokens.CompanyIconTextWidthMaxDip * dpi)
        End If

        ' The outer height adds the icon's bottom gap, and that total is charged against the
        ' bottom reservation.
        Dim companyIconOuterHeight As Single = 0.0F
        If companyIconSize > 0.0F Then
            companyIconOuterHeight = companyIconSize + metrics.CompanyIconBottomGap * dpi
        End If

        ' Formato textos: wrap sin límite, medido con su maxWidth.
        Dim effectiveMaxWidth As Single = Math.Min(contentWidth, metrics.ContentMaxReadableWidth * dpi)
        ' The rail takes 10 dip plus a 3 dip gap from the wrap width. At DPI 1.5 that is 15 + 4.5
        ' = 19.5 px.
        If reserveScrollRail Then
            Dim railWidth As Single = 10.0F * dpi
            Dim railGap As Single = 3.0F * dpi
            effectiveMaxWidth -= (railWidth + railGap)
        End If
        ' The floor can push the wrap width above the content width, so a very narrow panel can
        ' produce lines wider than its content area.
        If effectiveMaxWidth < MessageBoxTokens.MessageTextMinWidthDip * dpi Then effectiveMaxWidth = MessageBoxTokens.MessageTextMinWidthDip * dpi

        Dim messageLines As List(Of String) = WrapTextUnlimited(If(request.Message, String.Empty), messagePaint, effectiveMaxWidth)
        Dim detailLines As List(Of String) = WrapTextUnlimited(If(request.Detail, String.Empty), detailPaint, effectiveMaxWidth)

        Dim messageHeight As Single = MeasureParagraphHeight(messagePaint, messageLines, messageExtraLeading)
        Dim detailHeight As Single = MeasureParagraphHeight(detailPaint, detailLines, detailExtraLeading)

        Dim hasVisibleText As Boolean = (messageHeight > 0.0F OrElse detailHeight > 0.0F)

        Dim buttonsTopGap As Single
        ' A compact gap above the buttons is used only when there is no detail text and at most
        ' one message line.
        If detailLines.Count = 0 AndAlso messageLines.Count <= 1 Then
            buttonsTopGap = metrics.SingleLineButtonsTopGap * dpi
        Else
            buttonsTopGap = metrics.MultiLineButtonsTopGap * dpi
        End If

        Dim buttonWidths As List(Of Single) = MeasureButtonWidths(buttons, buttonPaint, metrics, dpi)
        ' Buttons are packed into rows against the full content width, not the text wrap width.
        ' The block width is the widest resulting row.
        Dim buttonRows As List(Of List(Of Integer)) = MessageBoxButtonLayoutPlanner.ArrangeRowsByWidths(buttonWidths, contentWidth, buttonsColumnGap)

        Dim buttonsBlockWidth As Single = MessageBoxButtonLayoutPlanner.ComputeMaxRowWidth(buttonWidths, buttonRows, buttonsColumnGap)

        Dim buttonsBlockHeight As Single = 0.0F
        Dim rowCount As Integer = buttonRows.Count
        If rowCount > 0 Then
            ' Rows are stacked with gaps only between them. Two rows of 32 px with an 8 px gap
            ' give 2·32 + 1·8 = 72 px.
            buttonsBlockHeight = rowCount * buttonHeight + Math.Max(0, rowCount - 1) * buttonsRowGap
        End If

        ' The natural height is the full unscrolled text block: top gap, message inset and message
        ' height, the detail gap only when both paragraphs exist, the detail height, then a bottom
        ' gap.
        Dim naturalContentHeight As Single = 0.0F
        If hasVisibleText Then
            naturalContentHeight += contentTopGap
            If messageHeight > 0.0F Then
                naturalContentHeight += messageIconGap
                naturalContentHeight += metrics.MessageTopInset * dpi
                naturalContentHeight += messageHeight
            End If

            If detailHeight > 0.0F Then
                If messageHeight > 0.0F Then naturalContentHeight += detailTopGap
                naturalContentHeight += detailHeight
            End If

            ' A lone single-line message gets a bottom gap capped by a token, keeping short boxes
            ' tight. Detail text or a multi-line message gets the full gap.
            If detailHeight > 0.0F OrElse messageLines.Count > 1 Then
                naturalContentHeight += contentBottomGap
            Else
                naturalContentHeight += Math.Min(contentBottomGap, MessageBoxTokens.ScrollBottomGapCapDip * dpi)
            End If
        End If

        Dim checkBoxBlockHeight As Single = 0.0F
        If request.ShowCheckBox Then
            checkBoxBlockHeight = metrics.CheckBoxTopGap * dpi + metrics.CheckBoxHeight * dpi
        End If

        Dim buttonsBlockSpace As Single = 0.0F
        If buttonsBlockHeight > 0.0F Then
            buttonsBlockSpace = buttonsTopGap + buttonsBlockHeight + metrics.ButtonsBottomGap * dpi
        End If

        ' Everything below the text is subtracted from the content height. What remains, never
        ' below zero, is the room for the scrolling text viewport.
        Dim bottomReserved As Single = companyIconOuterHeight + checkBoxBlockHeight + buttonsBlockSpace
        Dim availableViewportHeight As Single = Math.Max(0.0F, contentRect.Height - bottomReserved)

        Dim viewportHeight As Single = 0.0F
        If hasVisibleText Then
            ' The viewport shows the whole text when it fits; otherwise it is limited to the
            ' available room.
            viewportHeight = Math.Min(naturalContentHeight, availableViewportHeight)
            Dim preferredMinViewportHeight As Single = Math.Min(naturalContentHeight, metrics.ContentMinViewportHeight * dpi)
            If viewportHeight < preferredMinViewportHeight AndAlso availableViewportHeight >= preferredMinViewportHeight Then
                viewportHeight = preferredMinViewportHeight
            End If
        End If

        result.HeaderHeight = shellResult.HeaderRectPx.Height
        result.CompanyIconSize = companyIconSize
        result.MessageIconSize = shellResult.HeaderIconRectPx.Width
        result.CloseButtonSize = shellResult.HeaderCloseRectPx.Width
        result.TitleHeight = shellResult.HeaderTitleRectPx.Height
        result.MessageHeight = messageHeight
        result.DetailHeight = detailHeight
        ' The title is never wrapped or measured here: it counts as one line when it has visible
        ' characters and zero otherwise.
        result.TitleLineCount = If(Not String.IsNullOrWhiteSpace(request.Title), 1, 0)
        result.MessageLineCount = messageLines.Count
        result.DetailLineCount = detailLines.Count
        result.ContentWidthUsed = effectiveMaxWidth
        result.ButtonsBlockWidth = buttonsBlockWidth
        result.ButtonsBlockHeight = buttonsBlockHeight
        result.ButtonRowsCount = rowCount
        result.EffectiveButtonsTopGap = buttonsTopGap
        result.ContentNaturalHeight = naturalContentHeight
        result.ContentViewportHeight = viewportHeight
        ' The overflow is natural height minus viewport height, and anything up to half a pixel is
        ' not treated as scrollable. The scroll flag, overflow flag and requires-scroll flag start
        ' equal.
        result.MaxContentScrollOffsetY = Math.Max(0.0F, naturalContentHeight - viewportHeight)
        result.HasScrollableContent = (result.MaxContentScrollOffsetY > 0.5F)
        result.ContentOverflowY = result.HasScrollableContent
        result.RequiresScroll = result.HasScrollableContent
        result.WasTitleTrimmed = False

        If Not String.IsNullOrWhiteSpace(request.Title) Then
            result.TitleLines.Add(request.Title)
        End If
        result.MessageLines.AddRange(messageLines)
        result.DetailLines.AddRange(detailLines)
        result.ButtonWidths.AddRange(buttonWidths)

        ' When the bottom blocks alone exceed the content height, the height is flagged as clamped
        ' and scrolling is forced, even with no text at all.
        If bottomReserved > contentRect.Height Then
            result.IsHeightClamped = True
            result.ContentOverflowY = True
            result.RequiresScroll = True
        End If

        result.CheckBoxBlockHeight = checkBoxBlockHeight

        Return result
    End Function

    ''' <summary>
    ''' Interpolates between the preferred and maximum size by where the panel width falls between
    ''' two reference widths, then clamps the result into [minSize, maxSize]. For example, a panel
    ''' of 400 px with references 300 and 500 gives t = 0.5, so preferred 32 and maximum 48 resolve
    ''' to 40. Degenerate reference widths fall back to the larger of the minimum and preferred
    ''' sizes.
    ''' </summary>
    Private Shared Function ResolveAdaptiveSize(panelWidth As Single,
                                                minSize As Single,
                                                preferredSize As Single,
                                                maxSize As Single,
                                                minPanelWidth As Single,
                                                maxPanelWidth As Single) As Single
        If preferredSize <= 0.0F AndAlso maxSize <= 0.0F Then Return 0.0F
        If maxPanelWidth <= minPanelWidth Then Return Math.Max(minSize, preferredSize)

        Dim t As Single = (panelWidth - minPanelWidth) / (maxPanelWidth - minPanelWidth)
        If t < 0.0F Then t = 0.0F
        If t > 1.0F Then t = 1.0F

        Dim resolved As Single = preferredSize + (maxSize - preferredSize) * t
        If resolved < minSize Then resolved = minSize
        If resolved > maxSize Then resolved = maxSize
        Return resolved
    End Function

    ''' <summary>
    ''' Produces one width per entry, in order, so indices line up with the button list used by the
    ''' row planner. Each width is the label width plus padding on both sides, clamped to [min,
    ''' max]. A 50 px label with 12 px padding gives 74 px, raised to an 80 px minimum.
    ''' </summary>
    Private Shared Function MeasureButtonWidths(buttons As IReadOnlyList(Of DRAVOLIOButtonSpec),
                                                buttonPaint As SKPaint,
                                                metrics As Components.MessageBoxMetrics,
                                                dpi As Single) As List(Of Single)
        Dim widths As New List(Of Single)()
        If buttons Is Nothing Then Return widths
        If buttonPaint Is Nothing Then Return widths

        Dim minWidth As Single = metrics.ButtonMinWidth * dpi
        Dim maxWidth As Single = metrics.ButtonMaxWidth * dpi
        Dim horizontalPadding As Single = metrics.ButtonTextHorizontalPadding * dpi

        Dim measureSession As DRAVOLIOTextWidthMeasureSession = DRAVOLIOTextWidthMeasureSession.ForPaint(buttonPaint)
        For Each button As DRAVOLIOButtonSpec In buttons
            ' A Nothing button or label is measured as empty text, so it still takes a slot at the
            ' minimum width.
            Dim label As String = If(button IsNot Nothing, button.Text, String.Empty)
            Dim widthPx As Single = measureSession.Measure(If(label, String.Empty)) + horizontalPadding * 2.0F

            If widthPx < minWidth Then widthPx = minWidth
            If widthPx > maxWidth Then widthPx = maxWidth

            widths.Add(widthPx)
        Next

        Return widths
    End Function

    ''' <summary>
    ''' Only the gaps between lines get the extra leading, not the first line. With ascent -12,
    ''' descent 4 and leading 2, three lines measure 16 + 2·18 = 52 px.
    ''' </summary>
    Private Shared Function MeasureParagraphHeight(paint As SKPaint,
                                                   lines As List(Of String),
                                                   extraLeading As Single) As Single
        If paint Is Nothing OrElse lines Is Nothing OrElse lines.Count = 0 Then Return 0.0F

        Dim metricsFont As SKFontMetrics = paint.FontMetrics
        Dim baseLineHeight As Single = metricsFont.Descent - metricsFont.Ascent
        Dim lineHeight As Single = baseLineHeight + extraLeading
        Return baseLineHeight + (lines.Count - 1) * lineHeight
    End Function

    ''' <summary>
    ''' Word-wraps every line without any line cap. Width is enforced by
    ''' breaking words that exceed maxWidth on their own.
    ''' </summary>
    Private Shared Function WrapTextUnlimited(text As String,
                                              paint As SKPaint,
                                              maxWidth As Single) As List(Of String)
        ' Returns no lines for whitespace-only text or a width of one pixel or less. That makes
        ' the paragraph height zero, which in turn hides the text block in MeasureFixedSize.
        Dim result As New List(Of String)()

        If paint Is Nothing Then Return result
        If String.IsNullOrWhiteSpace(text) Then Return result
        If maxWidth <= 1.0F Then Return result

        Dim measureSession As DRAVOLIOTextWidthMeasureSession = DRAVOLIOTextWidthMeasureSession.ForPaint(paint)

        ' CRLF and lone CR are folded to LF so every platform's line breaks split the same way.
        Dim normalized As String = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Dim sourceLines() As String = normalized.Split(New Char() {ControlChars.Lf})

        For Each sourceLine As String In sourceLines
            Dim paragraph As String = If(sourceLine, String.Empty).Trim()
            ' A blank source line is kept as an empty entry, so it still adds one line of height.
            If paragraph.Length = 0 Then
                result.Add(String.Empty)
                Continue For
            End If

            ' Words are split only on spaces. Other whitespace stays inside a word and is measured
            ' with it.
            Dim words() As String = paragraph.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim current As String = String.Empty

            For Each word As String In words
                Dim candidate As String = If(current.Length = 0, word, current & " " & word)

                ' Greedy fill: words join the current line while the line fits. If "hello world"
                ' fits but "hello world again" does not, the output is "hello world" and the line
                ' continues with "again".
                If measureSession.Measure(candidate) <= maxWidth Then
                    current = candidate
                Else
                    If current.Length > 0 Then
                        result.Add(current)
                        current = String.Empty
                    End If

                    If measureSession.Measure(word) <= maxWidth Then
                        current = word
                    Else
                        ' An overlong word's fragments are emitted except the last, which becomes
                        ' the current line so the next word can join it.
                        Dim brokenParts As List(Of String) = BreakLongWord(word, measureSession, maxWidth)
                        For i As Integer = 0 To brokenParts.Count - 2
                            result.Add(brokenParts(i))
                        Next
                        current = brokenParts(brokenParts.Count - 1)
                    End If
                End If
            Next

            If current.Length > 0 Then
                result.Add(current)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds fragments greedily one character at a time and always returns at least one element,
    ''' which the caller relies on when it takes the last fragment. The first character of each
    ''' fragment is accepted even if wider than maxWidth, so every fragment is non-empty and the
    ''' loop always advances.
    ''' </summary>
    Private Shared Function BreakLongWord(word As String,
                                          measureSession As DRAVOLIOTextWidthMeasureSession,
                                          maxWidth As Single) As List(Of String)
        Dim result As New List(Of String)()
        If String.IsNullOrEmpty(word) Then
            result.Add(String.Empty)
            Return result
        End If

        Dim builder As String = String.Empty
        For Each ch As Char In word
            Dim candidate As String = builder & ch
            If builder.Length = 0 OrElse measureSession.Measure(candidate) <= maxWidth Then
                builder = candidate
            Else
                result.Add(builder)
                builder = ch.ToString()
            End If
        Next

        If builder.Length > 0 Then result.Add(builder)
        Return result
    End Function

End Class

End Namespace
