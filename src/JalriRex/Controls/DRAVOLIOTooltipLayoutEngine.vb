Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.Controls

    ''' <summary>
    ''' Lớp tính hình học tooltip trong pixel-space.
    ''' Không vẽ tooltip lên canvas.
    ''' Được hỗ trợ bới AI
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipLayoutEngine

        ''' <summary>
        ''' Lấy anchor hiện tại của tooltip trong pixel-space theo giá trị đã smooth.
        ''' Anchor này là điểm tham chiếu duy nhất mà panel/arrow layout dùng chung.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Friend Function GetAnchorPx(ctx As ThemeContext, s As DRAVOLIOTooltipState) As SKPoint
            ' Layout anchors to the smoothed anchor, not to the raw pointer, so the panel and
            ' arrow move together.
            If ctx Is Nothing OrElse s Is Nothing Then
                Return SKPoint.Empty
            End If

            Return s.SmoothAnchorClientPx
        End Function

        ''' <summary>
        ''' Tính kích thước mũi tên theo đơn vị pixel sau khi đã snap theo DPI.
        ''' Được giữ kích thước tối thiểu để mũi tên luôn còn đủ rõ trên màn hình nhỏ.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Friend Function GetArrowSizePx(ctx As ThemeContext) As Single
            ' Without a context this returns an unscaled 7 px.
            If ctx Is Nothing Then
                Return 7.0F
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' With a scale of 1.5 the size is 7 × 1.5 = 10.5 before SafeRadius. Small scales are
            ' floored at 5, for example 7 × 0.5 = 3.5 becomes 5.
            Return PixelSnap.SafeRadius(Math.Max(5.0F, 7.0F * dpi))
        End Function

        ''' <summary>
        ''' Tính panel rect của tooltip trong pixel theo text hiện tại và viewport thật của owner.
        ''' Hàm này wrap text, đo chiều cao cần thiết, chọn placement tốt nhất dựa trên dung lượng
        ''' còn lại trong control/viewport, không cho panel tràn khỏi vùng scroll/control hiện tại,
        ''' và cuối cùng clamp kết quả theo viewportBoundsPx thay vì chỉ dựa từng sibling rect.
        ''' Kết quả placement và panel rect được ghi lại vào LastPlacement và LastPanelRectPx của state.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Friend Function GetPanelRectPx(
            ctx As ThemeContext,
            s As DRAVOLIOTooltipState,
            ownerPixelBounds As SKRect) As SKRect

            If ctx Is Nothing OrElse s Is Nothing Then
                Return SKRect.Empty
            End If

            ' Blank rendered text yields SKRect.Empty. Callers test IsEmpty to skip drawing.
            Dim text As String = s.GetRenderedTooltipText()
            If String.IsNullOrWhiteSpace(text) Then
                Return SKRect.Empty
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim viewportBoundsPx As SKRect = ResolveViewportPx(s, ownerPixelBounds)
            ' A viewport of 1 px or less in either dimension produces no panel.
            If viewportBoundsPx.Width <= 1.0F OrElse viewportBoundsPx.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Dim wrappedLines As List(Of String) = BuildWrappedLines(ctx, dpi, text)
            If wrappedLines.Count = 0 Then
                Return SKRect.Empty
            End If

            Dim textPaint = ctx.Typography.GetPaint(
                Typography.TextStyle.Small,
                SKColors.White
            )

            If textPaint Is Nothing Then
                Return SKRect.Empty
            End If

            ' The panel width follows the widest wrapped line, not the unwrapped text.
            Dim maxLineWidth As Single = 0.0F
            For Each line As String In wrappedLines
                Dim lineWidth As Single = textPaint.MeasureText(line)
                If lineWidth > maxLineWidth Then
                    maxLineWidth = lineWidth
                End If
            Next

            Dim paddingX As Single = 10.0F * dpi
            Dim paddingY As Single = 6.0F * dpi
            Dim lineHeight As Single = ResolveLineHeightPx(textPaint)
            ' At scale 1, with an 18 px line height and 3 lines, content is 54 and the panel is 54
            ' + 2 × 6 = 66 tall. A widest line of 200 gives a width of 200 + 2 × 10 = 220.
            Dim contentHeight As Single = lineHeight * wrappedLines.Count
            Dim panelWidth As Single = maxLineWidth + (paddingX * 2.0F)
            Dim panelHeight As Single = contentHeight + (paddingY * 2.0F)

            Dim minWidth As Single = 46.0F * dpi
            Dim maxWidth As Single = 320.0F * dpi
            ' The width is clamped to 46–320 px times the scale. The height has no cap.
            panelWidth = Math.Max(minWidth, panelWidth)
            panelWidth = Math.Min(maxWidth, panelWidth)

            ' gapPx separates the panel from the anchor. edgeGapPx is the margin kept inside the
            ' viewport edges.
            Dim gapPx As Single = 14.0F * dpi
            Dim edgeGapPx As Single = 8.0F * dpi
            Dim anchorPx As SKPoint = GetAnchorPx(ctx, s)

            Dim p As DRAVOLIOTooltip.TooltipPlacement = ResolveStablePlacement(
                s,
                viewportBoundsPx,
                anchorPx,
                panelWidth,
                panelHeight,
                gapPx,
                edgeGapPx,
                dpi
            )

            Dim left As Single
            Dim top As Single

            ' Top and Bottom center the panel horizontally on the anchor. Right and Left center it
            ' vertically. Case Else handles Left.
            Select Case p
                Case DRAVOLIOTooltip.TooltipPlacement.Top
                    left = anchorPx.X - (panelWidth * 0.5F)
                    top = anchorPx.Y - gapPx - panelHeight

                Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                    left = anchorPx.X - (panelWidth * 0.5F)
                    top = anchorPx.Y + gapPx

                Case DRAVOLIOTooltip.TooltipPlacement.Right
                    left = anchorPx.X + gapPx
                    top = anchorPx.Y - (panelHeight * 0.5F)

                Case Else
                    left = anchorPx.X - gapPx - panelWidth
                    top = anchorPx.Y - (panelHeight * 0.5F)
            End Select

            ' Left and top are clamped before right and bottom. When the panel is larger than the
            ' viewport minus its margins, the right and bottom clamp wins.
            If left < viewportBoundsPx.Left + edgeGapPx Then
                left = viewportBoundsPx.Left + edgeGapPx
            End If

            If top < viewportBoundsPx.Top + edgeGapPx Then
                top = viewportBoundsPx.Top + edgeGapPx
            End If

            If left + panelWidth > viewportBoundsPx.Right - edgeGapPx Then
                left = viewportBoundsPx.Right - edgeGapPx - panelWidth
            End If

            If top + panelHeight > viewportBoundsPx.Bottom - edgeGapPx Then
                top = viewportBoundsPx.Bottom - edgeGapPx - panelHeight
            End If

            ' LastPlacement is written here and read by ResolveStablePlacement on the next call,
            ' so repeated calls are not independent of each other.
            s.LastPlacement = p
            s.LastPanelRectPx = PixelSnap.SnapRectHalf(
                New SKRect(
                    left,
                    top,
                    left + panelWidth,
                    top + panelHeight
                )
            )

            Return s.LastPanelRectPx
        End Function

        ''' <summary>
        ''' Tính vùng chữ bên trong panel tooltip sau khi đã trừ padding ngang và dọc.
        ''' Vùng này là cái mà draw path của text sẽ dùng để tránh phải tự tính lại logic padding.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Friend Function GetTextRectPx(
            ctx As ThemeContext,
            s As DRAVOLIOTooltipState,
            ownerPixelBounds As SKRect) As SKRect

            If ctx Is Nothing Then
                Return SKRect.Empty
            End If

            ' This recomputes the panel, and with it the state's LastPlacement and
            ' LastPanelRectPx, instead of reading the stored rect.
            Dim panelRect As SKRect = GetPanelRectPx(ctx, s, ownerPixelBounds)
            If panelRect.IsEmpty Then
                Return SKRect.Empty
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            ' These insets must match paddingX and paddingY in GetPanelRectPx, or the text will
            ' not line up with the measured panel.
            Return PixelSnap.SnapRectHalf(New SKRect(
                panelRect.Left + 10.0F * dpi,
                panelRect.Top + 6.0F * dpi,
                panelRect.Right - 10.0F * dpi,
                panelRect.Bottom - 6.0F * dpi
            ))
        End Function

        ''' <summary>
        ''' Wrap text tooltip theo chiều rộng tối đa nội bộ để tính được số dòng và tổng chiều cao panel.
        ''' Hàm vẫn tôn trọng xuống dòng chủ động từ chuỗi text, đồng thời có thể bẻ theo từ nếu một từ quá dài.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Friend Function BuildWrappedLines(
            ctx As ThemeContext,
            dpi As Single,
            text As String) As List(Of String)

            ' On missing typography or blank text this returns an empty list, not Nothing.
            Dim lines As New List(Of String)()

            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
                Return lines
            End If

            If String.IsNullOrWhiteSpace(text) Then
                Return lines
            End If

            dpi = PixelSnap.SafeDpi(dpi)

            Dim textPaint = ctx.Typography.GetPaint(
                Typography.TextStyle.Small,
                SKColors.White
            )

            If textPaint Is Nothing Then
                Return lines
            End If

            ' The wrap limit of 260 × scale is narrower than the 320 × scale panel cap, which
            ' leaves room for padding.
            Dim maxLineWidth As Single = 260.0F * dpi
            If maxLineWidth <= 1.0F Then
                maxLineWidth = 180.0F * dpi
            End If

            ' CRLF is replaced before a lone CR, so a CRLF becomes one line break, not two.
            Dim normalized As String = text.
                Replace(vbCrLf, vbLf).
                Replace(vbCr, vbLf)

            Dim hardLines As String() = normalized.Split(New String() {vbLf}, StringSplitOptions.None)
            For Each rawHardLine As String In hardLines
                Dim hardLine As String = If(rawHardLine, String.Empty).Trim()

                ' Runs of blank lines collapse into one empty line. For example, "a\n\n\nb" wraps
                ' to "a", "", "b".
                If hardLine.Length = 0 Then
                    If lines.Count = 0 OrElse lines(lines.Count - 1) <> String.Empty Then
                        lines.Add(String.Empty)
                    End If
                    Continue For
                End If

                ' Words split only on spaces. Tabs stay inside a word.
                Dim words As String() = hardLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 Then
                    lines.Add(hardLine)
                    Continue For
                End If

                Dim currentLine As String = String.Empty

                For Each word As String In words
                    ' Wrapping is greedy: a word joins the current line while the joined text
                    ' fits.
                    Dim candidate As String = If(currentLine.Length = 0, word, currentLine & " " & word)
                    Dim candidateWidth As Single = textPaint.MeasureText(candidate)

                    If candidateWidth <= maxLineWidth Then
                        currentLine = candidate
                        Continue For
                    End If

                    If currentLine.Length > 0 Then
                        lines.Add(currentLine)
                        currentLine = String.Empty
                    End If

                    ' A word that fits on its own starts a new line. A longer word is broken by
                    ' characters, and its last fragment stays open so the following words can join
                    ' it.
                    If textPaint.MeasureText(word) <= maxLineWidth Then
                        currentLine = word
                        Continue For
                    End If

                    Dim brokenParts As List(Of String) = BreakLongWord(word, textPaint, maxLineWidth)
                    For i As Integer = 0 To brokenParts.Count - 1
                        If i < brokenParts.Count - 1 Then
                            lines.Add(brokenParts(i))
                        Else
                            currentLine = brokenParts(i)
                        End If
                    Next
                Next

                If currentLine.Length > 0 Then
                    lines.Add(currentLine)
                End If
            Next

            If lines.Count = 0 Then
                lines.Add(text)
            End If

            Return lines
        End Function

        ''' <summary>
        ''' Lấy line height theo font thật của tooltip để phần đo chiều cao panel không bị lệch khi đổi typography.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Friend Function GetLineHeightPx(ctx As ThemeContext) As Single
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
                ' Without typography this returns an unscaled 14 px.
                Return 14.0F
            End If

            Dim textPaint = ctx.Typography.GetPaint(
                Typography.TextStyle.Small,
                SKColors.White
            )

            If textPaint Is Nothing Then
                Return 14.0F
            End If

            Return ResolveLineHeightPx(textPaint)
        End Function

        ''' <summary>
        ''' Resolve viewport pixel bounds an toàn từ state.
        ''' Nếu state chưa có viewport hợp lệ thì quay về ownerPixelBounds.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Shared Function ResolveViewportPx(
            s As DRAVOLIOTooltipState,
            ownerPixelBounds As SKRect) As SKRect

            ' The state's viewport is preferred only when it is larger than 1 px in both
            ' dimensions.
            If s IsNot Nothing AndAlso
               s.HasViewportBoundsPx AndAlso
               Not s.ViewportBoundsPx.IsEmpty AndAlso
               s.ViewportBoundsPx.Width > 1.0F AndAlso
               s.ViewportBoundsPx.Height > 1.0F Then

                Return s.ViewportBoundsPx
            End If

            ' Owner bounds are returned unchecked. GetPanelRectPx checks their size afterwards.
            Return ownerPixelBounds
        End Function

        ''' <summary>
        ''' Chọn placement ổn định.
        ''' Nếu tooltip đã mở và placement hiện tại vẫn còn đủ chỗ thì giữ nguyên.
        ''' Nếu thiếu chỗ hoặc mới mở thì chấm điểm lại toàn bộ hướng.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Shared Function ResolveStablePlacement(
            s As DRAVOLIOTooltipState,
            viewportPx As SKRect,
            anchorPx As SKPoint,
            widthPx As Single,
            heightPx As Single,
            gapPx As Single,
            edgeGapPx As Single,
            dpi As Single) As DRAVOLIOTooltip.TooltipPlacement

            Dim topSpace As Single = anchorPx.Y - viewportPx.Top
            Dim bottomSpace As Single = viewportPx.Bottom - anchorPx.Y
            Dim rightSpace As Single = viewportPx.Right - anchorPx.X
            Dim leftSpace As Single = anchorPx.X - viewportPx.Left

            ' While the tooltip is open, safeEdge lets the current side stay even when it is short
            ' by up to 18 px × scale. This stops the panel flipping sides as the pointer moves
            ' near an edge.
            Dim safeEdge As Single = 18.0F * dpi
            ' At scale 1, a 66 px panel needs 66 + 14 + 8 = 88. An open Top placement is kept
            ' while topSpace ≥ 70, but a fresh choice of Top needs topSpace ≥ 88.
            Dim needHeight As Single = heightPx + gapPx + edgeGapPx
            Dim needWidth As Single = widthPx + gapPx + edgeGapPx

            Dim currentFits As Boolean = False

            Select Case s.LastPlacement
                Case DRAVOLIOTooltip.TooltipPlacement.Top
                    currentFits = topSpace + safeEdge >= needHeight
                Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                    currentFits = bottomSpace + safeEdge >= needHeight
                Case DRAVOLIOTooltip.TooltipPlacement.Right
                    currentFits = rightSpace + safeEdge >= needWidth
                Case DRAVOLIOTooltip.TooltipPlacement.Left
                    currentFits = leftSpace + safeEdge >= needWidth
            End Select

            If s.IsOpen AndAlso currentFits Then
                Return s.LastPlacement
            End If

            Dim topFits As Boolean = topSpace >= needHeight
            Dim bottomFits As Boolean = bottomSpace >= needHeight
            Dim rightFits As Boolean = rightSpace >= needWidth
            Dim leftFits As Boolean = leftSpace >= needWidth

            ' The order is the last side, then its opposite, then Top, Bottom, Right, Left.
            ' Repeats are harmless because the first side that fits is returned.
            Dim orderedPlacements As DRAVOLIOTooltip.TooltipPlacement() = New DRAVOLIOTooltip.TooltipPlacement() {
                s.LastPlacement,
                OppositeOf(s.LastPlacement),
                DRAVOLIOTooltip.TooltipPlacement.Top,
                DRAVOLIOTooltip.TooltipPlacement.Bottom,
                DRAVOLIOTooltip.TooltipPlacement.Right,
                DRAVOLIOTooltip.TooltipPlacement.Left
            }

            For Each candidate As DRAVOLIOTooltip.TooltipPlacement In orderedPlacements
                Select Case candidate
                    Case DRAVOLIOTooltip.TooltipPlacement.Top
                        If topFits Then
                            Return DRAVOLIOTooltip.TooltipPlacement.Top
                        End If

                    Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                        If bottomFits Then
                            Return DRAVOLIOTooltip.TooltipPlacement.Bottom
                        End If

                    Case DRAVOLIOTooltip.TooltipPlacement.Right
                        If rightFits Then
                            Return DRAVOLIOTooltip.TooltipPlacement.Right
                        End If

                    Case DRAVOLIOTooltip.TooltipPlacement.Left
                        If leftFits Then
                            Return DRAVOLIOTooltip.TooltipPlacement.Left
                        End If
                End Select
            Next

            ' When no side fits, the side with the largest surplus wins. Ties keep the earlier
            ' side in Top, Bottom, Right, Left order, because the comparison is strict.
            Dim best As DRAVOLIOTooltip.TooltipPlacement = DRAVOLIOTooltip.TooltipPlacement.Bottom
            Dim bestScore As Single = Single.MinValue

            Dim topScore As Single = topSpace - needHeight
            If topScore > bestScore Then
                bestScore = topScore
                best = DRAVOLIOTooltip.TooltipPlacement.Top
            End If

            Dim bottomScore As Single = bottomSpace - needHeight
            If bottomScore > bestScore Then
                bestScore = bottomScore
                best = DRAVOLIOTooltip.TooltipPlacement.Bottom
            End If

            Dim rightScore As Single = rightSpace - needWidth
            If rightScore > bestScore Then
                bestScore = rightScore
                best = DRAVOLIOTooltip.TooltipPlacement.Right
            End If

            Dim leftScore As Single = leftSpace - needWidth
            If leftScore > bestScore Then
                bestScore = leftScore
                best = DRAVOLIOTooltip.TooltipPlacement.Left
            End If

            Return best
        End Function

        ''' <summary>
        ''' Trả placement đối diện để tránh swap quá gắt khi đang mở.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Shared Function OppositeOf(p As DRAVOLIOTooltip.TooltipPlacement) As DRAVOLIOTooltip.TooltipPlacement
            ' Case Else maps Left to Right.
            Select Case p
                Case DRAVOLIOTooltip.TooltipPlacement.Top
                    Return DRAVOLIOTooltip.TooltipPlacement.Bottom
                Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                    Return DRAVOLIOTooltip.TooltipPlacement.Top
                Case DRAVOLIOTooltip.TooltipPlacement.Right
                    Return DRAVOLIOTooltip.TooltipPlacement.Left
                Case Else
                    Return DRAVOLIOTooltip.TooltipPlacement.Right
            End Select
        End Function

        ''' <summary>
        ''' Bẻ một từ quá dài thành nhiều phần theo ký tự để không làm panel bị dài hơn chiều rộng tối đa.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Shared Function BreakLongWord(
            word As String,
            paint As SKPaint,
            maxWidth As Single) As List(Of String)

            Dim parts As New List(Of String)()
            If String.IsNullOrEmpty(word) Then
                Return parts
            End If

            Dim buffer As String = String.Empty
            For i As Integer = 0 To word.Length - 1
                Dim ch As String = word(i).ToString()
                Dim candidate As String = buffer & ch

                ' An empty buffer always accepts one character, so the loop makes progress even
                ' when a single character is wider than maxWidth. That part may then exceed the
                ' width.
                If paint.MeasureText(candidate) <= maxWidth OrElse buffer.Length = 0 Then
                    buffer = candidate
                Else
                    parts.Add(buffer)
                    buffer = ch
                End If
            Next

            If buffer.Length > 0 Then
                parts.Add(buffer)
            End If

            Return parts
        End Function

        ''' <summary>
        ''' Resolve line height từ font metrics của paint.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Shared Function ResolveLineHeightPx(p As SKPaint) As Single
            Dim m As SKFontMetrics = p.FontMetrics
            ' Skia reports Ascent as negative, hence Abs. For example, ascent −11, descent 3 and
            ' leading 0 give 14, which becomes 17.5 after the 1.25 factor.
            Dim h As Single = Math.Abs(m.Ascent) + Math.Abs(m.Descent) + Math.Abs(m.Leading)

            ' If the metrics report nothing, this falls back to 1.2 × TextSize.
            If h <= 0.0F Then
                h = p.TextSize * 1.2F
            End If

            Return h * 1.25F
        End Function

    End Class

End Namespace
