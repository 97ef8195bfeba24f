' Computes where a tooltip panel and its text sit in pixel space from shared tooltip state, a
' rendering context and the owner's bounds. GetPanelRectPx drives the work: it picks a viewport,
' wraps the text with BuildWrappedLines, measures the lines, sizes the panel within plan limits,
' chooses a side with ResolveStablePlacement, offsets the panel from the anchor and clamps it into
' the viewport. The chosen side, wrap width and final rect are written back into
' DRAVOLIOTooltipState, and the next call reads LastPlacement again to avoid flipping sides.
' GetTextRectPx builds on GetPanelRectPx, so calling it also refreshes that cached state.
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Controls
    ''' <summary>
    ''' Pure layout/measure helper for DRAVOLIOTooltip.
    ''' 
    ''' Owns:
    ''' - resolved rect math
    ''' - anchor-aware placement
    ''' - vertical-first strong anchor-aware flip
    ''' - room-aware placement
    ''' - safe viewport fallback
    ''' 
    ''' Anchor modes are:
    ''' - client-anchor tooltip: rect resolved relative to current client bounds
    ''' - screen-anchor tooltip: rect resolved relative to active surface's screen rect
    ''' 
    ''' Does NOT own:
    ''' - timers
    ''' - pending show/hide timeline
    ''' - animation or redraw requests
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipLayoutEngine

        '──────────────────────────────────────────────────────────────────────────
        ' ANCHOR
        '──────────────────────────────────────────────────────────────────────────
        Friend Function GetAnchorPx(ctx As JalriRexContext,
                                    s As DRAVOLIOTooltipState) As SKPoint
            ' A missing context or state yields SKPoint.Empty instead of an exception.
            If ctx Is Nothing OrElse s Is Nothing Then Return SKPoint.Empty

            ' SmoothAnchorClientPx may hold screen or client coords depending on mode.
            ' Placement and clamping are mode-aware; the raw value is not overloaded at this level.
            Return s.SmoothAnchorClientPx
        End Function

        '──────────────────────────────────────────────────────────────────────────
        ' ARROW SIZE
        '──────────────────────────────────────────────────────────────────────────
        Friend Function GetArrowSizePx(ctx As JalriRexContext) As Single
            ' Without a context no layout plan can be built, so a fixed 7 px arrow size is
            ' returned.
            If ctx Is Nothing Then Return 7.0F

            ' The arrow size comes from a plan built with an empty viewport and the default size,
            ' not from the current viewport.
            Return DRAVOLIOTooltipLayoutPlan.Create(ctx,
                                               SKRect.Empty,
                                               DRAVOLIOSize.Default).ArrowSizePx
        End Function

        '──────────────────────────────────────────────────────────────────────────
        ' PANEL RECT
        '──────────────────────────────────────────────────────────────────────────
        Friend Function GetPanelRectPx(ctx As JalriRexContext,
                                       s As DRAVOLIOTooltipState,
                                       ownerPixelBounds As SKRect) As SKRect
            ' Any missing input or blank text gives an empty rect, and GetTextRectPx relies on
            ' that empty result to skip its own work.
            If ctx Is Nothing OrElse s Is Nothing OrElse ctx.Typography Is Nothing Then
                Return SKRect.Empty
            End If

            Dim txt = s.GetRenderedTooltipText()
            If String.IsNullOrWhiteSpace(txt) Then Return SKRect.Empty

            ' The stored viewport is preferred over ownerPixelBounds when it is valid; see
            ' ResolveViewportPx.
            Dim viewportRect = ResolveViewportPx(s, ownerPixelBounds)
            Dim plan = DRAVOLIOTooltipLayoutPlan.Create(ctx, viewportRect, DRAVOLIOSize.Default)
            Dim dpi = plan.MetricDpi

            ' A viewport of 1 px or less in either direction leaves no room to place a panel, so
            ' layout stops.
            If viewportRect.Width <= 1.0F OrElse viewportRect.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Dim textPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, SKColors.White)
            If textPaint Is Nothing Then
                Return SKRect.Empty
            End If

            Dim padX As Single = plan.PaddingXPx
            Dim padY As Single = plan.PaddingYPx
            Dim screenGapPx As Single = plan.ScreenGapPx
            Dim minWidth As Single = plan.MinWidthPx
            Dim maxWidth As Single = plan.MaxWidthPx

            ' Widest panel the viewport allows after a gap on both sides, never below the plan
            ' minimum. Example: a 400 px viewport with an 8 px gap gives 384.
            Dim maxPanelWidthForScreen =
                Math.Max(minWidth, viewportRect.Width - screenGapPx * 2.0F)
            ' Text width is the smaller of the plan limit and the viewport limit minus both
            ' paddings, raised to MinTextWidthPx. Example: MaxWidthPx 320, padding 10 and 384 from
            ' above give min(300, 364) = 300.
            Dim maxTextWidthPx =
                Math.Max(plan.MinTextWidthPx,
                         Math.Min(maxWidth - padX * 2.0F,
                                  maxPanelWidthForScreen - padX * 2.0F))

            Dim lines = BuildWrappedLines(ctx,
                                          dpi,
                                          txt,
                                          maxTextWidthPx,
                                          plan.MaxLines)
            If lines.Count = 0 Then
                Return SKRect.Empty
            End If

            ' Stored only once wrapping produced at least one line, so state keeps the last wrap
            ' width that led to a panel.
            s.LastTextMaxWidthPx = maxTextWidthPx

            ' The panel is as wide as the widest wrapped line, measured with the same paint the
            ' wrapper used, not as wide as the wrap limit.
            Dim maxTextWidth As Single = 0.0F
            Dim measureSession = TextRendering.DRAVOLIOTextWidthMeasureSession.ForPaint(textPaint)
            For Each lineText In lines
                Dim lineWidth = measureSession.Measure(lineText)
                If lineWidth > maxTextWidth Then
                    maxTextWidth = lineWidth
                End If
            Next

            ' Height uses the same spaced line height that GetLineHeightPx reports, multiplied by
            ' the line count.
            Dim lineHeight = ResolveLineHeightPx(textPaint)
            Dim totalTextHeight = lineHeight * lines.Count

            Dim panelW = maxTextWidth + padX * 2.0F
            Dim panelH = totalTextHeight + padY * 2.0F

            ' The clamps run in order (plan minimum, plan maximum, then the viewport limit), so
            ' the viewport limit has the last word on width. Height is not clamped here;
            ' BoundPanelToViewport shrinks it if the viewport is too short.
            panelW = Math.Max(minWidth, panelW)
            panelW = Math.Min(maxWidth, panelW)
            panelW = Math.Min(panelW, maxPanelWidthForScreen)

            ' Gap between anchor and panel edge, scaled by dpi: at dpi 1.5 it is 21 px. It goes to
            ' placement as the anchor gap, with the screen gap as the edge gap.
            Dim arrowSize As Single = 14 * dpi
            Dim anchor = GetAnchorPx(ctx, s)

            ' The side must be decided before the position, because each side puts the panel at a
            ' different offset from the anchor.
            Dim placement = ResolveStablePlacement(s,
                                                   viewportRect,
                                                   anchor,
                                                   panelW,
                                                   panelH,
                                                   arrowSize,
                                                   screenGapPx,
                                                   dpi)

            Dim left As Single
            Dim top As Single

            ' Top and Bottom centre the panel horizontally on the anchor, Right and Left centre it
            ' vertically, and every side keeps arrowSize between anchor and panel. Example for
            ' Top: anchor (200, 150), panel 120 by 40, arrow 14 give left 140, top 96.
            Select Case placement
                Case DRAVOLIOTooltip.TooltipPlacement.Top
                    left = anchor.X - panelW * 0.5F
                    top = anchor.Y - arrowSize - panelH

                Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                    left = anchor.X - panelW * 0.5F
                    top = anchor.Y + arrowSize

                Case DRAVOLIOTooltip.TooltipPlacement.Right
                    left = anchor.X + arrowSize
                    top = anchor.Y - panelH * 0.5F

                ' Left and any other placement value put the panel to the left of the anchor.
                Case Else
                    left = anchor.X - arrowSize - panelW
                    top = anchor.Y - panelH * 0.5F
            End Select

            Dim resolvedLeft = left
            Dim resolvedTop = top

            ' Clamping can slide the panel sideways, so near a viewport edge it may no longer be
            ' centred on the anchor.
            Dim finalRect =
                BoundPanelToViewport(resolvedLeft,
                                     resolvedTop,
                                     panelW,
                                     panelH,
                                     viewportRect,
                                     screenGapPx)


            ' The saved placement feeds the hysteresis in ResolveStablePlacement on the next call;
            ' the snapped rect is both cached and returned so the two always match.
            s.LastPlacement = placement
            s.LastPanelRectPx = PixelSnap.SnapRectHalf(finalRect)
            Return s.LastPanelRectPx
        End Function

        '──────────────────────────────────────────────────────────────────────────
        ' TEXT RECT
        '──────────────────────────────────────────────────────────────────────────
        Friend Function GetTextRectPx(ctx As JalriRexContext,
                                      s As DRAVOLIOTooltipState,
                                      ownerPixelBounds As SKRect) As SKRect
            If ctx Is Nothing Then Return SKRect.Empty

            ' Panel layout runs first and also updates the cached placement and panel rect in
            ' state.
            Dim panel = GetPanelRectPx(ctx, s, ownerPixelBounds)
            If panel.IsEmpty Then Return SKRect.Empty

            Dim viewportRect = ResolveViewportPx(s, ownerPixelBounds)
            ' A plan from the same viewport yields the padding that sized the panel, so the text
            ' rect is the panel inset by exactly that padding.
            Dim plan = DRAVOLIOTooltipLayoutPlan.Create(ctx,
                                                   viewportRect,
                                                   DRAVOLIOSize.Default)

            Return PixelSnap.SnapRectHalf(
                New SKRect(panel.Left + plan.PaddingXPx,
                           panel.Top + plan.PaddingYPx,
                           panel.Right - plan.PaddingXPx,
                           panel.Bottom - plan.PaddingYPx))
        End Function

        '──────────────────────────────────────────────────────────────────────────
        ' WRAP TEXT
        '──────────────────────────────────────────────────────────────────────────
        Friend Function BuildWrappedLines(ctx As JalriRexContext,
                                          dpi As Single,
                                          text As String,
                                          Optional maxTextWidthPx As Single = 0.0F,
                                          Optional maxLines As Integer = 0) As List(Of String)
            ' Returns an empty list when typography, its paint or non-blank text is missing, so
            ' callers must handle zero lines.
            Dim resultLines As New List(Of String)()

            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
                Return resultLines
            End If

            If String.IsNullOrWhiteSpace(text) Then
                Return resultLines
            End If

            dpi = PixelSnap.SafeDpi(dpi)

            Dim textPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, SKColors.White)
            If textPaint Is Nothing Then
                Return resultLines
            End If

            ' A tiny, NaN or infinite width falls back to a default; for a positive dpi this is
            ' 300 * dpi, for example 600 px at dpi 2.
            If maxTextWidthPx <= 1.0F OrElse
               Single.IsNaN(maxTextWidthPx) OrElse
               Single.IsInfinity(maxTextWidthPx) Then
                maxTextWidthPx = Math.Max(32.0F * dpi, 300.0F * dpi)
            End If

            ' Zero or negative maxLines means the default limit of 8 lines.
            Dim lineLimit As Integer =
                If(maxLines > 0, maxLines, 8)

            ' One rerender-scoped cache for responsive tooltip wrapping.
            Dim measureSession = TextRendering.DRAVOLIOTextWidthMeasureSession.ForPaint(textPaint)

            ' CRLF and lone CR become LF first, so every kind of explicit line break splits the
            ' text the same way.
            Dim explicitLines =
                text.Replace(vbCrLf, vbLf).
                     Replace(vbCr, vbLf).
                     Split({vbLf}, StringSplitOptions.None)

            For rawIndex = 0 To explicitLines.Length - 1
                Dim rawLine = explicitLines(rawIndex)
                ' Each loop stops once the limit is reached; any text left out is detected later
                ' by HasMoreTextThanLines.
                If resultLines.Count >= lineLimit Then Exit For

                Dim normalizedLine = If(rawLine Is Nothing, String.Empty, rawLine).Trim()

                ' A blank or whitespace-only source line adds one empty line, but consecutive
                ' blank lines collapse into one.
                If normalizedLine.Length = 0 Then
                    If resultLines.Count = 0 OrElse
                       resultLines(resultLines.Count - 1) <> String.Empty Then
                        resultLines.Add(String.Empty)
                    End If
                    Continue For
                End If

                ' Spaces and tabs separate words and runs of them collapse, so rebuilt lines use
                ' single spaces.
                Dim words = normalizedLine.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 Then
                    resultLines.Add(normalizedLine)
                    Continue For
                End If

                Dim currentLine As String = String.Empty

                For Each word In words
                    If resultLines.Count >= lineLimit Then Exit For

                    ' Greedy fill: the next word joins the current line with one space if the
                    ' joined text still fits. Example: with a 100 px limit, if "alpha beta"
                    ' measures 90 and "alpha beta gamma" 140, "alpha beta" is emitted and "gamma"
                    ' starts the next line.
                    Dim candidate = If(currentLine.Length = 0, word, currentLine & " " & word)

                    If measureSession.Measure(candidate) <= maxTextWidthPx Then
                        currentLine = candidate
                    Else
                        ' The line so far is emitted before handling the word that did not fit,
                        ' and the limit is rechecked because that emission may have filled it.
                        If currentLine.Length > 0 Then
                            resultLines.Add(currentLine)
                            currentLine = String.Empty
                            If resultLines.Count >= lineLimit Then Exit For
                        End If

                        ' A word that fits on its own starts the new line; a longer word is split
                        ' by characters.
                        If measureSession.Measure(word) <= maxTextWidthPx Then
                            currentLine = word
                        Else
                            Dim brokenWord = BreakLongWord(word,
                                                           measureSession,
                                                           maxTextWidthPx)
                            ' All pieces but the last become full lines; the last stays open so
                            ' following words can join it.
                            For i = 0 To brokenWord.Count - 1
                                If resultLines.Count >= lineLimit Then Exit For
                                If i < brokenWord.Count - 1 Then
                                    resultLines.Add(brokenWord(i))
                                Else
                                    currentLine = brokenWord(i)
                                End If
                            Next
                        End If
                    End If
                Next

                ' Flushes the partly filled line of this source line unless the limit is already
                ' full.
                If resultLines.Count < lineLimit AndAlso currentLine.Length > 0 Then
                    resultLines.Add(currentLine)
                End If
            Next

            ' Keeps the raw text as one unwrapped line so non-blank input never yields an empty
            ' list.
            If resultLines.Count = 0 Then
                resultLines.Add(text)
            End If

            ' When source characters are missing from the lines, the last line is shortened to end
            ' in an ellipsis within the same width.
            If HasMoreTextThanLines(text, resultLines) AndAlso resultLines.Count > 0 Then
                resultLines(resultLines.Count - 1) =
                    FitEllipsis(resultLines(resultLines.Count - 1), measureSession, maxTextWidthPx)
            End If

            Return resultLines
        End Function


        '──────────────────────────────────────────────────────────────────────────
        ' LINE HEIGHT
        '──────────────────────────────────────────────────────────────────────────
        Friend Function GetLineHeightPx(ctx As JalriRexContext) As Single
            ' Returns a fixed 14 px when typography or its paint is missing; otherwise uses the
            ' same calculation as panel layout so both agree.
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return 14.0F

            Dim p = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, SKColors.White)
            If p Is Nothing Then Return 14.0F

            Return ResolveLineHeightPx(p)
        End Function

        Private Shared Function ResolveViewportPx(s As DRAVOLIOTooltipState,
                                                  ownerPixelBounds As SKRect) As SKRect
            ' The stored viewport is used only when flagged and larger than 1 px in both
            ' directions; otherwise the owner's bounds are the viewport.
            If s IsNot Nothing AndAlso
               s.HasViewportBoundsPx AndAlso
               Not s.ViewportBoundsPx.IsEmpty AndAlso
               s.ViewportBoundsPx.Width > 1.0F AndAlso
               s.ViewportBoundsPx.Height > 1.0F Then
                Return s.ViewportBoundsPx
            End If

            Return ownerPixelBounds

        End Function

        Private Shared Function BoundPanelToViewport(left As Single,
                                                     top As Single,
                                                     widthPx As Single,
                                                     heightPx As Single,
                                                     viewportPx As SKRect,
                                                     edgeGapPx As Single) As SKRect
            ' Limits are the viewport inset by the edge gap on every side.
            Dim leftLimit As Single = viewportPx.Left + edgeGapPx
            Dim topLimit As Single = viewportPx.Top + edgeGapPx
            Dim rightLimit As Single = viewportPx.Right - edgeGapPx
            Dim bottomLimit As Single = viewportPx.Bottom - edgeGapPx

            ' A panel larger than the inset area is shrunk to fit it, but never below 1 px.
            If widthPx > rightLimit - leftLimit Then
                widthPx = Math.Max(1.0F, rightLimit - leftLimit)
            End If
            If heightPx > bottomLimit - topLimit Then
                heightPx = Math.Max(1.0F, bottomLimit - topLimit)
            End If

            If left < leftLimit Then left = leftLimit
            If top < topLimit Then top = topLimit

            ' Pull back from the far edges. Example: limits 8 to 292 and a 200 px panel at left
            ' 150 end at left 92.
            If left + widthPx > rightLimit Then
                left = rightLimit - widthPx
            End If
            If top + heightPx > bottomLimit Then
                top = bottomLimit - heightPx
            End If

            ' Repeating the near-edge checks makes the left and top limits win if a far-edge pull
            ' overshot them.
            If left < leftLimit Then left = leftLimit
            If top < topLimit Then top = topLimit

            Return New SKRect(left,
                              top,
                              left + widthPx,
                              top + heightPx)
        End Function

        Private Shared Function ResolveStablePlacement(s As DRAVOLIOTooltipState,
                                                       viewportPx As SKRect,
                                                       anchorPx As SKPoint,
            widthPx As Single,
            heightPx As Single,
            gapPx As Single,
            edgeGapPx As Single,
            dpi As Single) As DRAVOLIOTooltip.TooltipPlacement
            ' Free space from the anchor to each viewport edge; it goes negative when the anchor
            ' lies outside the viewport.
            Dim spaceTop As Single = anchorPx.Y - viewportPx.Top
            Dim spaceBottom As Single = viewportPx.Bottom - anchorPx.Y
            Dim spaceRight As Single = viewportPx.Right - anchorPx.X
            Dim spaceLeft As Single = anchorPx.X - viewportPx.Left

            ' Extra allowance given only to the current side, so an open tooltip does not flip
            ' back and forth when space is close to the limit. Example at dpi 1: a 60 px panel
            ' with gaps 14 and 8 needs 82 px; with 70 px above, 70 + 18 = 88 keeps Top.
            Dim flipHysteresis As Single = 18.0F * dpi
            Dim neededVertical = heightPx + gapPx + edgeGapPx
            Dim neededHorizontal = widthPx + gapPx + edgeGapPx

            Dim keepCurrent = False

            Select Case s.LastPlacement
                Case DRAVOLIOTooltip.TooltipPlacement.Top
                    keepCurrent = (spaceTop + flipHysteresis) >= neededVertical
                Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                    keepCurrent = (spaceBottom + flipHysteresis) >= neededVertical
                Case DRAVOLIOTooltip.TooltipPlacement.Right
                    keepCurrent = (spaceRight + flipHysteresis) >= neededHorizontal
                Case DRAVOLIOTooltip.TooltipPlacement.Left
                    keepCurrent = (spaceLeft + flipHysteresis) >= neededHorizontal
            End Select

            ' Hysteresis applies only while the tooltip is open; a tooltip that is not yet open
            ' goes through the strict checks below.
            If s.IsOpen AndAlso keepCurrent Then
                Return s.LastPlacement
            End If

            Dim topFits = spaceTop >= neededVertical
            Dim bottomFits = spaceBottom >= neededVertical
            Dim rightFits = spaceRight >= neededHorizontal
            Dim leftFits = spaceLeft >= neededHorizontal

            ' Sides are tried in this order: last side, its opposite, then Top, Bottom, Right,
            ' Left. The first side that fits strictly wins, so vertical sides come before
            ' horizontal ones once the last side and its opposite fail.
            Dim preferred As DRAVOLIOTooltip.TooltipPlacement() = {
                s.LastPlacement,
                OppositeOf(s.LastPlacement),
                DRAVOLIOTooltip.TooltipPlacement.Top,
                DRAVOLIOTooltip.TooltipPlacement.Bottom,
                DRAVOLIOTooltip.TooltipPlacement.Right,
                DRAVOLIOTooltip.TooltipPlacement.Left
            }

            For Each candidate In preferred
                Select Case candidate
                    Case DRAVOLIOTooltip.TooltipPlacement.Top
                        If topFits Then Return DRAVOLIOTooltip.TooltipPlacement.Top
                    Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                        If bottomFits Then Return DRAVOLIOTooltip.TooltipPlacement.Bottom
                    Case DRAVOLIOTooltip.TooltipPlacement.Right
                        If rightFits Then Return DRAVOLIOTooltip.TooltipPlacement.Right
                    Case DRAVOLIOTooltip.TooltipPlacement.Left
                        If leftFits Then Return DRAVOLIOTooltip.TooltipPlacement.Left
                End Select
            Next

            ' When no side fits, the side with the smallest shortfall wins; ties go to the side
            ' checked earlier (Top, Bottom, Right, Left), since only a strictly larger value
            ' replaces the best.
            Dim bestPlacement = DRAVOLIOTooltip.TooltipPlacement.Bottom
            Dim bestOverflow = Single.MinValue

            Dim overflowTop = spaceTop - neededVertical
            If overflowTop > bestOverflow Then
                bestOverflow = overflowTop
                bestPlacement = DRAVOLIOTooltip.TooltipPlacement.Top
            End If

            Dim overflowBottom = spaceBottom - neededVertical
            If overflowBottom > bestOverflow Then
                bestOverflow = overflowBottom
                bestPlacement = DRAVOLIOTooltip.TooltipPlacement.Bottom
            End If

            Dim overflowRight = spaceRight - neededHorizontal
            If overflowRight > bestOverflow Then
                bestOverflow = overflowRight
                bestPlacement = DRAVOLIOTooltip.TooltipPlacement.Right
            End If

            Dim overflowLeft = spaceLeft - neededHorizontal
            If overflowLeft > bestOverflow Then
                bestOverflow = overflowLeft
                bestPlacement = DRAVOLIOTooltip.TooltipPlacement.Left
            End If

            Return bestPlacement
        End Function

        ''' <summary>
        ''' Left and any other value map to Right.
        ''' </summary>
        Private Shared Function OppositeOf(p As DRAVOLIOTooltip.TooltipPlacement) As DRAVOLIOTooltip.TooltipPlacement
            Select Case p
                Case DRAVOLIOTooltip.TooltipPlacement.Top : Return DRAVOLIOTooltip.TooltipPlacement.Bottom
                Case DRAVOLIOTooltip.TooltipPlacement.Bottom : Return DRAVOLIOTooltip.TooltipPlacement.Top
                Case DRAVOLIOTooltip.TooltipPlacement.Right : Return DRAVOLIOTooltip.TooltipPlacement.Left
                Case Else : Return DRAVOLIOTooltip.TooltipPlacement.Right
            End Select
        End Function

        ''' <summary>
        ''' Splits a word into pieces no wider than maxWidth, adding one Char at a time.
        ''' </summary>
        Private Shared Function BreakLongWord(word As String,
                                              measureSession As TextRendering.DRAVOLIOTextWidthMeasureSession,
                                              maxWidth As Single) As List(Of String)
            Dim result As New List(Of String)()
            If String.IsNullOrEmpty(word) Then Return result

            Dim current = String.Empty
            For i = 0 To word.Length - 1
                Dim candidate = current & word(i).ToString()
                ' The empty-current clause forces at least one character into each piece, so a
                ' character wider than the limit still forms its own piece and the loop always
                ' advances. Example: "abcdef" with room for three characters gives "abc" and
                ' "def".
                If measureSession.Measure(candidate) <= maxWidth OrElse current.Length = 0 Then
                    current = candidate
                Else
                    result.Add(current)
                    current = word(i).ToString()
                End If
            Next

            If current.Length > 0 Then
                result.Add(current)
            End If

            Return result
        End Function

        Private Shared Function FitEllipsis(value As String,
                                            measureSession As TextRendering.DRAVOLIOTextWidthMeasureSession,
                                            maxWidth As Single) As String
            ' Trailing whitespace is dropped first so the ellipsis never follows a space.
            Dim trimmed = If(value, String.Empty).TrimEnd()

            If trimmed.Length = 0 Then
                Return "…"
            End If

            If measureSession.Measure(trimmed & "…") <= maxWidth Then
                Return trimmed & "…"
            End If

            ' Characters are removed from the end one step at a time, with the cut length passed
            ' through DRAVOLIOTextCore.KeepSurrogatePairWhole, until text plus ellipsis fits; if
            ' nothing fits, a lone ellipsis is returned.
            Do While trimmed.Length > 0
                trimmed = trimmed.Substring(0, DRAVOLIOTextCore.KeepSurrogatePairWhole(trimmed, trimmed.Length - 1)).TrimEnd()
                If measureSession.Measure(trimmed & "…") <= maxWidth Then
                    Return trimmed & "…"
                End If
            Loop

            Return "…"
        End Function

        Private Shared Function HasMoreTextThanLines(sourceText As String,
                                                     lines As List(Of String)) As Boolean
            If String.IsNullOrWhiteSpace(sourceText) Then Return False
            If lines Is Nothing OrElse lines.Count = 0 Then Return True

            ' Both sides are flattened to single-line text before counting.
            Dim wrappedText = String.Join(" ", lines).Trim()
            Dim normalizedSource = sourceText.Replace(vbCrLf, " ").
                                              Replace(vbCr, " ").
                                              Replace(vbLf, " ").
                                              Trim()

            ' This compares counts of non-whitespace characters only, because wrapping collapses
            ' runs of spaces, tabs and blank lines.
            Return CountNonWhitespace(normalizedSource) > CountNonWhitespace(wrappedText)
        End Function

        Private Shared Function CountNonWhitespace(value As String) As Integer
            Dim count = 0
            For Each c In value
                If Not Char.IsWhiteSpace(c) Then count += 1
            Next
            Return count
        End Function

        Private Shared Function ResolveLineHeightPx(p As SKPaint) As Single
            Dim metrics = p.FontMetrics
            ' Skia reports Ascent as negative, so absolute values are summed. Example: ascent -11,
            ' descent 3, leading 0 give 14 px, then 17.5 px after the 1.25 spacing factor.
            Dim naturalLineHeight = Math.Abs(metrics.Ascent) + Math.Abs(metrics.Descent) + Math.Abs(metrics.Leading)
            If naturalLineHeight <= 0.0F Then
                ' Fallback when the font reports no usable metrics: 1.2 times the text size.
                naturalLineHeight = p.TextSize * 1.2F
            End If

            Return naturalLineHeight * 1.25F
        End Function

    End Class
End Namespace
