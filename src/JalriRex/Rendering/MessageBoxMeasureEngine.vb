' Measures a message box panel at a fixed width: it wraps the message and detail text, sizes the
' buttons, and works out how much content height is visible and how much must scroll. Measure
' resolves the metrics, the DPI and the text paints, then calls MeasureFixedSize up to three
' times. The first pass uses the fixed height. If content overflows and the maximum height allows
' it, the second pass uses a taller panel. If content still overflows, the last pass narrows the
' text to leave room for a scroll rail. MeasureFixedSize gets the usable content rectangle from
' the panel shell. It then subtracts the fixed blocks (company icon, checkbox and buttons) to find
' the viewport left for the text. All members are shared, and no state is kept between calls.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Components
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Values.Typography


Namespace JalriRex.Rendering
    Friend NotInheritable Class MessageBoxMeasureEngine

        ''' <summary>
        ''' The private constructor prevents instances, so the class is used only through its shared
        ''' functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns an empty MessageBoxMeasureResult when contract, ctx, ctx.Typography or any of
        ''' the three paints is Nothing. AssertConsumable runs before anything else is measured, and
        ''' a Nothing request is replaced by a default MessageBoxRequest.
        ''' </summary>
        Public Shared Function Measure(
            dpi As Single,
            request As MessageBoxRequest,
            ctx As ThemeContext,
            metrics As MessageBoxMetrics,
            contract As DRAVOLIOResolvedComponentContract) As MessageBoxMeasureResult

            Dim result As New MessageBoxMeasureResult

            If contract Is Nothing Then Return result
            contract.AssertConsumable()

            If request Is Nothing Then request = New MessageBoxRequest()
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return result

            ' Metrics come first from request.MetricsOverride, then from the metrics argument,
            ' then from the defaults (see ResolveMetrics).
            metrics = ResolveMetrics(request, metrics)

            dpi = PixelSnap.SafeDpi(dpi)

            ' Each size is at least 1 px. maxHeight is never below fixedHeight, so growing the
            ' panel cannot shrink it. For example, a fixed height of 200 at dpi 1.5 is 300 px, and
            ' a MaxPanelHeight of 150 still yields a maxHeight of 300.
            Dim fixedWidth As Single = Math.Max(1.0F, metrics.FixedPanelWidth * dpi)
            Dim fixedHeight As Single = Math.Max(1.0F, metrics.FixedPanelHeight * dpi)
            Dim maxHeight As Single = Math.Max(fixedHeight, metrics.MaxPanelHeight * dpi)

            Dim buttons As IReadOnlyList(Of Components.DRAVOLIOButtonSpec) = MessageBoxLayoutEngine.GetSafeButtons(request)

            ' These fallback colours apply when the theme or its PanelShell is missing. Colour
            ' only affects the paint, not the text metrics used here.
            Dim cTitle As SKColor = SKColors.Black
            Dim cDetail As SKColor = SKColors.Gray

            If ctx.Theme IsNot Nothing AndAlso ctx.Theme.PanelShell IsNot Nothing Then
                cTitle = ctx.Theme.PanelShell.Text.Title
                cDetail = ctx.Theme.PanelShell.Text.Detail
            End If

            Dim msgPaint As SKPaint = ctx.Typography.GetPaint(TextStyle.Body, cTitle)
            Dim detailPaint As SKPaint = ctx.Typography.GetPaint(TextStyle.Small, cDetail)
            Dim btnPaint As SKPaint = ctx.Typography.GetPaint(TextStyle.Button, cTitle)

            If msgPaint Is Nothing OrElse detailPaint Is Nothing OrElse btnPaint Is Nothing Then Return result

            ' The first pass uses the configured fixed size with the full readable width.
            Dim first As MessageBoxMeasureResult = MeasureFixedSize(
                fixedWidth,
                fixedHeight,
                dpi,
                request,
                buttons,
                msgPaint,
                detailPaint,
                btnPaint,
                metrics,
                reserveScrollRail:=False,
                contract:=contract)

            Dim measuredResult As MessageBoxMeasureResult = first

            ' The panel grows only when the first pass overflows and maxHeight exceeds the fixed
            ' height by more than half a pixel. The new height is the fixed height plus the
            ' overflow, capped at maxHeight. For example, fixed 300, overflow 80 and max 360 give
            ' 380, which is clamped to 360.
            If first.HasScrollableContent AndAlso maxHeight > fixedHeight + 0.5F Then

                Dim expandedHeight As Single = fixedHeight + first.MaxContentScrollOffsetY

                If expandedHeight < fixedHeight Then expandedHeight = fixedHeight
                If expandedHeight > maxHeight Then expandedHeight = maxHeight

                measuredResult = MeasureFixedSize(
                    fixedWidth,
                    expandedHeight,
                    dpi,
                    request,
                    buttons,
                    msgPaint,
                    detailPaint,
                    btnPaint,
                    metrics,
                    reserveScrollRail:=False,
                    contract:=contract)
            End If

            ' The final pass keeps the height already chosen but reserves a scroll rail, which
            ' narrows the text. This can wrap the text into more lines. No further pass follows,
            ' so this result is returned even if it still scrolls.
            If measuredResult.HasScrollableContent Then
                measuredResult = MeasureFixedSize(
                    fixedWidth,
                    measuredResult.PanelHeight,
                    dpi,
                    request,
                    buttons,
                    msgPaint,
                    detailPaint,
                    btnPaint,
                    metrics,
                    reserveScrollRail:=True,
                    contract:=contract)
            End If

            Return measuredResult
        End Function

        ''' <summary>
        ''' The request's own override takes precedence over the caller's metrics. New defaults are
        ''' created only when neither is supplied.
        ''' </summary>
        Private Shared Function ResolveMetrics(request As MessageBoxRequest, metrics As MessageBoxMetrics) As MessageBoxMetrics
            If request IsNot Nothing AndAlso request.MetricsOverride IsNot Nothing Then
                Return request.MetricsOverride
            End If

            If metrics IsNot Nothing Then
                Return metrics
            End If

            Return MessageBoxMetricsDefaults.Create()
        End Function

        ''' <summary>
        ''' Measures everything for one fixed panel size. PanelWidth and PanelHeight are always set,
        ''' but the result is otherwise left empty when the shell reports no content rectangle or
        ''' that rectangle is under 1 px wide.
        ''' </summary>
        Private Shared Function MeasureFixedSize(
            panelWidth As Single,
            panelHeight As Single,
            dpi As Single,
            request As MessageBoxRequest,
            buttons As IReadOnlyList(Of Components.DRAVOLIOButtonSpec),
            messagePaint As SKPaint,
            detailPaint As SKPaint,
            buttonPaint As SKPaint,
            metrics As MessageBoxMetrics,
            reserveScrollRail As Boolean,
            contract As DRAVOLIOResolvedComponentContract
            ) As MessageBoxMeasureResult

            Dim result As New MessageBoxMeasureResult

            result.PanelWidth = panelWidth
            result.PanelHeight = panelHeight

            ' The shell is measured on a panel rectangle at the origin with a fresh interaction
            ' state. It decides the header and the content area that the rest of this method
            ' fills.
            Dim shellSpec As DRAVOLIOPanelShellSpec = MessageBoxShellAdapter.CreateSpec(
                New SKRect(0.0F, 0.0F, panelWidth, panelHeight),
                request,
                New MessageBoxInteractionState())

            Dim shellResult As DRAVOLIOPanelShellResult = DRAVOLIOPanelShellRenderer.Measure(dpi, shellSpec, contract)

            If shellResult Is Nothing OrElse shellResult.ContentRectPx.IsEmpty Then
                Return result
            End If

            ' panelRectPx is the shell's content area, not the whole panel. Every width and height
            ' budget below is taken from it.
            Dim panelRectPx As SKRect = shellResult.ContentRectPx
            Dim contentWidth As Single = Math.Max(0.0F, panelRectPx.Width)

            If contentWidth < 1.0F Then Return result

            ' Metric values are in logical units and are multiplied by dpi to get pixels.
            Dim contentTopGap As Single = metrics.ContentTopGap * dpi
            Dim contentBottomGap As Single = metrics.ContentBottomGap * dpi
            Dim detailTopGap As Single = metrics.DetailTopGap * dpi

            Dim buttonRowGap As Single = metrics.ButtonsRowGap * dpi
            Dim buttonColumnGap As Single = metrics.ButtonsColumnGap * dpi
            Dim buttonHeight As Single = metrics.ButtonHeight * dpi

            ' These leading and gap constants are fixed in logical units and scaled by dpi like
            ' the metrics.
            Dim messageLineExtra As Single = 1.35F * dpi
            Dim detailLineExtra As Single = 1.28F * dpi
            Dim titleToMessageGap As Single = 2.0F * dpi

            ' Paso 21 (14E.2):
            ' Ícono opcional de empresa.
            ' La reserva sólo existe cuando la imagen realmente pide reservar espacio
            ' o cuando ya fue cargada físicamente para render.
            Dim companyIconSize As Single = 0.0F
            ' Space for the company icon is reserved only when the icon object reports
            ' RequiresLayoutReservation. Otherwise its size and block height stay zero.
            If request.CompanyIcon IsNot Nothing AndAlso
   request.CompanyIcon.RequiresLayoutReservation() Then

                ' The icon size scales with the panel pixel width between 360 and 620 logical px
                ' (scaled by dpi), moving from the preferred size towards the maximum size.
                companyIconSize = ResolveAdaptiveSize(
                    panelWidth,
                    metrics.CompanyIconMinSize * dpi,
                    metrics.CompanyIconPreferredSize * dpi,
                    metrics.CompanyIconMaxSize * dpi,
                    360.0F * dpi,
                    620.0F * dpi)
            End If

            ' The bottom gap is added only when an icon is present, so a missing icon takes no
            ' vertical space at all.
            Dim companyBlockHeight As Single = 0.0F
            If companyIconSize > 0.0F Then
                companyBlockHeight = companyIconSize + metrics.CompanyIconBottomGap * dpi
            End If

            ' Ancho máximo de lectura del contenido.
            Dim readableContentWidth As Single = Math.Min(contentWidth, metrics.ContentMaxReadableWidth * dpi)

            ' The scroll rail and track take 13 logical px from the text width. For example, at
            ' dpi 1 a readable width of 400 becomes 387.
            If reserveScrollRail Then

                Dim scrollRailWidth As Single = 10.0F * dpi
                Dim scrollTrackWidth As Single = 3.0F * dpi

                readableContentWidth -= scrollRailWidth + scrollTrackWidth
            End If

            ' The 24-logical-px floor keeps wrapping possible even when this exceeds the actual
            ' content width.
            If readableContentWidth < 24.0F * dpi Then
                readableContentWidth = 24.0F * dpi
            End If

            ' Text wraps to the readable width, not the full content width, and has no line limit.
            ' Empty or whitespace text gives zero lines and zero height.
            Dim messageLines As List(Of String) =
                WrapTextUnlimited(If(request.Message, String.Empty), messagePaint, readableContentWidth)

            Dim detailLines As List(Of String) =
                WrapTextUnlimited(If(request.Detail, String.Empty), detailPaint, readableContentWidth)

            Dim messageHeight As Single =
                MeasureParagraphHeight(messagePaint, messageLines, messageLineExtra)

            Dim detailHeight As Single =
                MeasureParagraphHeight(detailPaint, detailLines, detailLineExtra)

            Dim hasMessageContent As Boolean = (messageHeight > 0.0F OrElse detailHeight > 0.0F)

            ' The smaller single-line gap applies when there is no detail and at most one message
            ' line, which includes having no message at all.
            Dim effectiveButtonsTopGap As Single
            If detailLines.Count = 0 AndAlso messageLines.Count <= 1 Then
                effectiveButtonsTopGap = metrics.SingleLineButtonsTopGap * dpi
            Else
                effectiveButtonsTopGap = metrics.MultiLineButtonsTopGap * dpi
            End If

            Dim buttonWidths As List(Of Single) =
                MeasureButtonWidths(buttons, buttonPaint, metrics, dpi)

            ' Button rows are planned against the full content width, not the narrower readable
            ' width used for text.
            Dim buttonRows As List(Of List(Of Integer)) = MessageBoxButtonLayoutPlanner.ArrangeRowsByWidths(
            buttonWidths,
            contentWidth,
            buttonColumnGap)

            Dim buttonsBlockWidth As Single =
    MessageBoxButtonLayoutPlanner.ComputeMaxRowWidth(
        buttonWidths,
        buttonRows,
        buttonColumnGap)

            Dim buttonsBlockHeight As Single = 0.0F
            Dim buttonRowsCount As Integer = buttonRows.Count

            ' The block height is rows × button height plus the gaps between rows. For example, 2
            ' rows of 32 px with an 8 px gap give 72.
            If buttonRowsCount > 0 Then
                buttonsBlockHeight =
                buttonRowsCount * buttonHeight +
                Math.Max(0, buttonRowsCount - 1) * buttonRowGap
            End If

            ' The natural text height is the top gap, the message block (title gap, inset and
            ' lines), the detail gap (only when both paragraphs exist), the detail lines and a
            ' bottom gap. Example at dpi 1 with one 18 px message line, top gap 10, inset 4 and
            ' bottom gap 12: 10 + 2 + 4 + 18 + 3 = 37.
            Dim contentNaturalHeight As Single = 0.0F

            If hasMessageContent Then

                contentNaturalHeight += contentTopGap

                If messageHeight > 0.0F Then
                    contentNaturalHeight += titleToMessageGap
                    contentNaturalHeight += metrics.MessageTopInset * dpi
                    contentNaturalHeight += messageHeight
                End If

                If detailHeight > 0.0F Then
                    If messageHeight > 0.0F Then
                        contentNaturalHeight += detailTopGap
                    End If
                    contentNaturalHeight += detailHeight
                End If

                ' The full bottom gap is used only for detail text or a multi-line message. A
                ' single message line gets at most 3 logical px.
                If detailHeight > 0.0F OrElse messageLines.Count > 1 Then
                    contentNaturalHeight += contentBottomGap
                Else
                    contentNaturalHeight += Math.Min(contentBottomGap, 3.0F * dpi)
                End If

            End If

            Dim checkBoxBlockHeight As Single = 0.0F
            If request.ShowCheckBox Then
                checkBoxBlockHeight = metrics.CheckBoxTopGap * dpi + metrics.CheckBoxHeight * dpi
            End If

            ' The buttons' top and bottom gaps count only when there is at least one button row.
            Dim buttonsContentHeight As Single = 0.0F
            If buttonsBlockHeight > 0.0F Then
                buttonsContentHeight = effectiveButtonsTopGap + buttonsBlockHeight + metrics.ButtonsBottomGap * dpi
            End If

            ' Only the fixed blocks are summed here. The text block is excluded, because the
            ' viewport is whatever height of the shell content area those blocks leave over.
            Dim maxNaturalHeight As Single = companyBlockHeight + checkBoxBlockHeight + buttonsContentHeight
            Dim viewportHeight As Single = Math.Max(0.0F, panelRectPx.Height - maxNaturalHeight)

            ' The visible text height is the natural height, cut down to the available viewport.
            ' It stays zero when there is no message or detail text.
            Dim contentViewportHeight As Single = 0.0F
            If hasMessageContent Then
                contentViewportHeight = Math.Min(contentNaturalHeight, viewportHeight)

                Dim minVis As Single = Math.Min(contentNaturalHeight, metrics.ContentMinViewportHeight * dpi)
                If contentViewportHeight < minVis AndAlso viewportHeight >= minVis Then
                    contentViewportHeight = minVis
                End If
            End If

            ' Header, icon, close button and title sizes are copied from the shell's rectangles
            ' rather than computed here.
            result.HeaderHeight = shellResult.HeaderRectPx.Height
            result.CompanyIconSize = companyIconSize
            result.MessageIconSize = shellResult.HeaderIconRectPx.Width
            result.CloseButtonSize = shellResult.HeaderCloseRectPx.Width
            result.TitleHeight = shellResult.HeaderTitleRectPx.Height
            result.MessageHeight = messageHeight
            result.DetailHeight = detailHeight

            ' The title is never wrapped. It counts as one line when it has non-whitespace text
            ' and is stored as a single entry in TitleLines.
            result.TitleLineCount = If(Not String.IsNullOrWhiteSpace(request.Title), 1, 0)
            result.MessageLineCount = messageLines.Count
            result.DetailLineCount = detailLines.Count

            result.ContentWidthUsed = readableContentWidth
            result.ButtonsBlockWidth = buttonsBlockWidth
            result.ButtonsBlockHeight = buttonsBlockHeight
            result.ButtonRowsCount = buttonRowsCount
            result.EffectiveButtonsTopGap = effectiveButtonsTopGap

            result.ContentNaturalHeight = contentNaturalHeight
            result.ContentViewportHeight = contentViewportHeight
            ' The scroll range is the hidden part of the text block. For example, a natural height
            ' of 180 and a viewport of 120 give an offset of 60. Anything over 0.5 px counts as
            ' scrollable.
            result.MaxContentScrollOffsetY = Math.Max(0.0F, contentNaturalHeight - contentViewportHeight)
            result.HasScrollableContent = result.MaxContentScrollOffsetY > 0.5F

            result.ContentOverflowY = result.HasScrollableContent
            result.RequiresScroll = result.HasScrollableContent
            result.WasTitleTrimmed = False

            If Not String.IsNullOrWhiteSpace(request.Title) Then
                result.TitleLines.Add(request.Title)
            End If

            result.MessageLines.AddRange(messageLines)
            result.DetailLines.AddRange(detailLines)
            result.ButtonWidths.AddRange(buttonWidths)

            ' When the fixed blocks alone are taller than the content area, the result is flagged
            ' as clamped and requiring scroll, even if the text itself does not overflow.
            If maxNaturalHeight > panelRectPx.Height Then
                result.IsHeightClamped = True
                result.ContentOverflowY = True
                result.RequiresScroll = True
            End If

            result.CheckBoxBlockHeight = checkBoxBlockHeight
            Return result
        End Function

        ''' <summary>
        ''' Interpolates linearly from preferredSize at minPanelWidth to maxSize at maxPanelWidth,
        ''' then clamps the result to minSize and maxSize. For example, preferred 32, max 48, min 24
        ''' and width 490 on a 360 to 620 range give t = 0.5 and a size of 40. It returns 0 when
        ''' both the preferred and maximum sizes are zero or less.
        ''' </summary>
        Private Shared Function ResolveAdaptiveSize(
            panelWidth As Single,
            minSize As Single,
            preferredSize As Single,
            maxSize As Single,
            minPanelWidth As Single,
            maxPanelWidth As Single
        ) As Single

            If preferredSize <= 0.0F AndAlso maxSize <= 0.0F Then Return 0.0F
            ' With an empty or inverted width range, the preferred size is returned, raised to
            ' minSize but not capped by maxSize.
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
        ''' Each width is the text width plus padding on both sides, clamped to the button minimum
        ''' and maximum. For example, 50 px of text with 12 px padding gives 74, which is raised to
        ''' an 80 px minimum. A Nothing spec is measured as empty text, so the list keeps one width
        ''' per button, in order.
        ''' </summary>
        Private Shared Function MeasureButtonWidths(
            buttons As IReadOnlyList(Of Components.DRAVOLIOButtonSpec),
            buttonPaint As SKPaint,
            metrics As MessageBoxMetrics,
            dpi As Single
        ) As List(Of Single)

            Dim result As New List(Of Single)
            If buttons Is Nothing OrElse buttonPaint Is Nothing Then Return result

            Dim minWidth As Single = metrics.ButtonMinWidth * dpi
            Dim maxWidth As Single = metrics.ButtonMaxWidth * dpi
            Dim textPadding As Single = metrics.ButtonTextHorizontalPadding * dpi

            For Each buttonSpec As Components.DRAVOLIOButtonSpec In buttons
                Dim txt As String = If(buttonSpec Is Nothing, String.Empty, buttonSpec.Text)
                Dim w As Single = buttonPaint.MeasureText(If(txt, String.Empty)) + textPadding * 2.0F

                If w < minWidth Then w = minWidth
                If w > maxWidth Then w = maxWidth

                result.Add(w)
            Next

            Return result
        End Function

        ''' <summary>
        ''' The first line is the font's Descent minus Ascent (Ascent is negative in SkiaSharp), and
        ''' each further line adds that height plus the extra leading. For example, ascent -14 and
        ''' descent 4 give 18, and three lines with 1.35 leading give 18 + 2 × 19.35 = 56.7. Zero
        ''' lines give 0.
        ''' </summary>
        Private Shared Function MeasureParagraphHeight(
            paint As SKPaint,
            lines As List(Of String),
            extraLeading As Single
        ) As Single

            If paint Is Nothing OrElse lines Is Nothing OrElse lines.Count = 0 Then Return 0.0F

            Dim metrics As SKFontMetrics = paint.FontMetrics
            Dim baseHeight As Single = metrics.Descent - metrics.Ascent
            Dim lineStep As Single = baseHeight + extraLeading

            Return baseHeight + (lines.Count - 1) * lineStep
        End Function

        ''' <summary>
        ''' Returns no lines for a Nothing paint, whitespace-only text or a width of 1 px or less.
        ''' CRLF and CR are normalized to LF, and each LF-separated paragraph is wrapped greedily
        ''' word by word. Words are split on plain spaces only.
        ''' </summary>
        Private Shared Function WrapTextUnlimited(
            text As String,
            paint As SKPaint,
            maxWidth As Single
        ) As List(Of String)

            Dim result As New List(Of String)

            If paint Is Nothing Then
                Return result
            End If

            If String.IsNullOrWhiteSpace(text) Then
                Return result
            End If

            If maxWidth <= 1.0F Then
                Return result
            End If

            Dim normalized As String = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            Dim parts As String() = normalized.Split(ChrW(10))

            For Each part As String In parts

                Dim paragraph As String = If(part, String.Empty).Trim()

                ' A blank paragraph is kept as an empty line, so blank lines between paragraphs
                ' still count towards the line count and paragraph height.
                If paragraph.Length = 0 Then
                    result.Add(String.Empty)
                    Continue For
                End If

                Dim words As String() = paragraph.Split(
                New Char() {" "c},
                StringSplitOptions.RemoveEmptyEntries)

                Dim current As String = String.Empty

                For Each word As String In words

                    Dim candidate As String =
                    If(current.Length = 0, word, current & " " & word)

                    ' The word is appended to the current line while the measured line still fits
                    ' maxWidth.
                    If paint.MeasureText(candidate) <= maxWidth Then
                        current = candidate
                        Continue For
                    End If

                    ' The current line is flushed before the word that did not fit starts a new
                    ' one.
                    If current.Length > 0 Then
                        result.Add(current)
                        current = String.Empty
                    End If

                    If paint.MeasureText(word) <= maxWidth Then
                        current = word
                        Continue For
                    End If

                    ' A single word wider than maxWidth is split into character chunks. All chunks
                    ' except the last become finished lines.
                    Dim broken As List(Of String) =
                    BreakLongWord(word, paint, maxWidth)

                    For i As Integer = 0 To broken.Count - 2
                        result.Add(broken(i))
                    Next

                    ' The last chunk stays open as the current line, so the next words can
                    ' continue on it.
                    current = broken(broken.Count - 1)
                Next

                If current.Length > 0 Then
                    result.Add(current)
                End If

            Next

            Return result
        End Function

        ''' <summary>
        ''' Fills each chunk greedily character by character. The first character of a chunk is
        ''' always accepted even if it alone exceeds maxWidth, so every chunk is non-empty and the
        ''' loop always progresses. The returned list always has at least one element (an empty
        ''' input yields one empty string), which the caller relies on when it reads the last chunk.
        ''' </summary>
        Private Shared Function BreakLongWord(
            word As String,
            paint As SKPaint,
            maxWidth As Single
            ) As List(Of String)

            Dim result As New List(Of String)

            If String.IsNullOrEmpty(word) Then
                result.Add(String.Empty)
                Return result
            End If

            ' Partimos incluso tokens que no contengan espacios,
            ' por ejemplo rutas, códigos o identificadores largos.
            Dim current As String = String.Empty

            For Each ch As Char In word

                Dim candidate As String = current & CStr(ch)

                If current.Length = 0 OrElse paint.MeasureText(candidate) <= maxWidth Then
                    current = candidate
                    Continue For
                End If

                result.Add(current)
                current = ch.ToString()
            Next

            If current.Length > 0 Then
                result.Add(current)
            End If

            Return result
        End Function

    End Class

End Namespace
