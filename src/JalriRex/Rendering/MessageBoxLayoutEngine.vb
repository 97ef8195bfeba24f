' Computes the pixel layout of a message box panel from an earlier measurement and returns a
' MessageBoxLayoutResult without drawing anything. Compute asks DRAVOLIOPanelShellRenderer.Measure
' for the header and the content slot. It then walks a vertical cursor down that slot: optional
' company icon, then message and detail text in a scroll viewport, then an optional check box row,
' then button rows wrapped by MessageBoxButtonLayoutPlanner. Space for the check box and buttons
' is reserved from the bottom first, so the text clip ends above them. GetSafeButtons supplies the
' button list, which must match the measured widths in count for any buttons to be placed.
Option Strict On

Imports SkiaSharp
Imports JalriRex.General
Imports JalriRex.Components
Imports JalriRex.Architecture

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Computes every rectangle (header, icons, texts, check box, buttons) of the
    ''' MessageBox and reports it without drawing anything.
    ''' </summary>
    Friend NotInheritable Class MessageBoxLayoutEngine

        ''' <summary>
        ''' Private constructor: the class exposes only shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every early exit returns a default MessageBoxLayoutResult, so callers always get a
        ''' non-null result.
        ''' </summary>
        Public Shared Function Compute(
            panelRectPx As SKRect,
            dpi As Single,
            request As JalriRex.Components.MessageBoxRequest,
            measure As MessageBoxMeasureResult,
            metrics As JalriRex.Components.MessageBoxMetrics,
            contract As DRAVOLIOResolvedComponentContract
        ) As MessageBoxLayoutResult
            Dim layoutResult As New MessageBoxLayoutResult()
            ' A null contract yields an empty default result instead of throwing.
            If contract Is Nothing Then Return layoutResult
            contract.AssertConsumable()

            If panelRectPx.IsEmpty OrElse panelRectPx.Width <= 0.0F OrElse panelRectPx.Height <= 0.0F Then
                Return layoutResult
            End If

            ' A null request is replaced by a default one, but a null measure ends the layout,
            ' since every size below comes from it.
            If request Is Nothing Then request = New JalriRex.Components.MessageBoxRequest()
            If measure Is Nothing Then Return layoutResult
            ' Metrics come from the request's override first, then from the passed value, and
            ' finally from MessageBoxMetricsDefaults.
            If request.MetricsOverride IsNot Nothing Then metrics = request.MetricsOverride
            If metrics Is Nothing Then metrics = JalriRex.Components.MessageBoxMetricsDefaults.Create()

            ' PixelSnap.SafeDpi is applied before any metric is scaled, so every gap and height
            ' below uses the same dpi.
            dpi = PixelSnap.SafeDpi(dpi)

            panelRectPx = PixelSnap.SnapRectHalf(panelRectPx)

            ' A new MessageBoxInteractionState is passed, so no live hover or scroll value reaches
            ' this measurement.
            Dim shellSpec = MessageBoxShellAdapter.CreateSpec(panelRectPx, request, New MessageBoxInteractionState())
            Dim shellResult = DRAVOLIOPanelShellRenderer.Measure(dpi, shellSpec, contract)

            ' Without a usable content slot from the shell, there is nowhere to place text or
            ' buttons.
            If shellResult Is Nothing OrElse shellResult.ContentRectPx.IsEmpty Then
                Return layoutResult
            End If

            Dim contentRect As SKRect = shellResult.ContentRectPx

            layoutResult.PanelRect = panelRectPx
            layoutResult.ShellResult = shellResult
            layoutResult.ShellContentRect = contentRect
            layoutResult.HeaderRect = shellResult.HeaderRectPx
            layoutResult.IconRect = shellResult.HeaderIconRectPx
            layoutResult.TitleRect = shellResult.HeaderTitleRectPx
            layoutResult.CloseRect = shellResult.HeaderCloseRectPx
            layoutResult.HeaderHeight = shellResult.HeaderRectPx.Height
            ' Sizes, button row count and scroll limits are copied from the measurement unchanged;
            ' only positions are computed here.
            layoutResult.CompanyIconSize = measure.CompanyIconSize
            layoutResult.CloseButtonSize = shellResult.HeaderCloseRectPx.Width
            layoutResult.ButtonsRowCount = measure.ButtonRowsCount
            layoutResult.HasScrollableContent = measure.HasScrollableContent
            layoutResult.MaxContentScrollOffsetY = measure.MaxContentScrollOffsetY

            ' Each list is cleared before filling, so the result holds only this measurement's
            ' lines.
            layoutResult.TitleLines.Clear()
            layoutResult.TitleLines.AddRange(measure.TitleLines)
            layoutResult.MessageLines.Clear()
            layoutResult.MessageLines.AddRange(measure.MessageLines)
            layoutResult.DetailLines.Clear()
            layoutResult.DetailLines.AddRange(measure.DetailLines)

            ' Metrics are multiplied by dpi to give pixels; for example, a ButtonHeight of 32 at
            ' dpi 1.5 gives 48 px.
            Dim contentTopGap As Single = metrics.ContentTopGap * dpi
            Dim contentBottomGap As Single = metrics.ContentBottomGap * dpi
            Dim detailTopGap As Single = metrics.DetailTopGap * dpi
            Dim buttonsBottomGap As Single = metrics.ButtonsBottomGap * dpi
            Dim columnGap As Single = metrics.ButtonsColumnGap * dpi
            Dim rowGap As Single = metrics.ButtonsRowGap * dpi
            Dim buttonHeight As Single = metrics.ButtonHeight * dpi
            Dim fixedTextImageGap As Single = 2.0F * dpi

            Dim cursorY As Single = contentRect.Top

            ' The company icon is centred horizontally at the top of the slot, and the cursor
            ' moves below it plus CompanyIconBottomGap.
            If measure.CompanyIconSize > 0.0F Then
                Dim centerX As Single = contentRect.MidX
                Dim halfSize As Single = measure.CompanyIconSize * 0.5F
                layoutResult.CompanyIconRect = PixelSnap.SnapRectHalf(
                    New SKRect(centerX - halfSize, cursorY, centerX + halfSize, cursorY + measure.CompanyIconSize))
                cursorY = layoutResult.CompanyIconRect.Bottom + (metrics.CompanyIconBottomGap * dpi)
            Else
                layoutResult.CompanyIconRect = SKRect.Empty
            End If

            ' The top gap is added only when there is message or detail text to show.
            Dim hasReadableText As Boolean = (measure.MessageHeight > 0.0F OrElse measure.DetailHeight > 0.0F)
            If hasReadableText Then cursorY += contentTopGap

            Dim safeLeft As Single = contentRect.Left
            Dim safeRight As Single = contentRect.Right

            ' The footer height reserves the check box row and the button block, with their gaps,
            ' from the bottom of the slot.
            Dim footerHeight As Single = 0.0F
            If request.ShowCheckBox Then
                footerHeight += (metrics.CheckBoxTopGap * dpi) + (metrics.CheckBoxHeight * dpi)
            End If

            If measure.ButtonsBlockHeight > 0.0F Then
                footerHeight += (measure.EffectiveButtonsTopGap + measure.ButtonsBlockHeight + buttonsBottomGap)
            End If

            ' The text clip bottom is kept between cursorY and cursorY + ContentViewportHeight.
            ' Example: slot bottom 400, footer 100, cursorY 120 and viewport 150 give min(max(120,
            ' 300), 270) = 270. A footer that fills the slot collapses the clip to zero height at
            ' cursorY.
            Dim textClipBottom As Single = contentRect.Bottom - footerHeight
            textClipBottom = System.Math.Min(System.Math.Max(cursorY, textClipBottom),
                                             cursorY + measure.ContentViewportHeight)
            Dim clipRect As New SKRect(safeLeft, cursorY, safeRight, textClipBottom)
            Dim contentTextClip As SKRect = clipRect
            layoutResult.ContentScrollRailRect = SKRect.Empty
            ' When the text scrolls, ScrollRailPolicy splits the clip into a narrower text area
            ' and a rail; otherwise the rail stays empty.
            If measure.HasScrollableContent Then
                Dim railMetrics = JalriRex.Scroll.ScrollRailPolicy.Build(clipRect, dpi)
                contentTextClip = railMetrics.ContentRect
                layoutResult.ContentScrollRailRect = railMetrics.RailRect
            End If

            ' Text width is the clip width capped at ContentMaxReadableWidth, and it stays
            ' anchored at the clip's left edge.
            Dim contentTextWidth As Single = System.Math.Max(0.0F, contentTextClip.Width)
            Dim maxReadableWidth As Single = metrics.ContentMaxReadableWidth * dpi
            Dim safeTextWidth As Single = System.Math.Min(contentTextWidth, maxReadableWidth)
            Dim safeTextLeft As Single = contentTextClip.Left
            Dim safeTextRight As Single = safeTextLeft + safeTextWidth
            layoutResult.TextLeft = safeTextLeft
            layoutResult.TextRight = safeTextRight

            Dim scrollableContentTop As Single = cursorY
            Dim textCursor As Single = scrollableContentTop
            ' The 2 px-per-dpi gap and MessageTopInset apply only when a message exists.
            If measure.MessageHeight > 0.0F Then
                textCursor += fixedTextImageGap
                textCursor += (metrics.MessageTopInset * dpi)
            End If

            If measure.MessageHeight > 0.0F Then
                layoutResult.MessageRect = New SKRect(safeTextLeft,
                                                      textCursor,
                                                      safeTextRight,
                                                      textCursor + measure.MessageHeight)
                cursorY = layoutResult.MessageRect.Bottom
            Else
                layoutResult.MessageRect = SKRect.Empty
                cursorY = textCursor
            End If

            ' DetailTopGap separates detail from message, so it is skipped when there is no
            ' message.
            If measure.DetailHeight > 0.0F Then
                If measure.MessageHeight > 0.0F Then cursorY += detailTopGap
                layoutResult.DetailRect = New SKRect(safeTextLeft,
                                                     cursorY,
                                                     safeTextRight,
                                                     cursorY + measure.DetailHeight)
                cursorY = layoutResult.DetailRect.Bottom
            Else
                layoutResult.DetailRect = SKRect.Empty
            End If

            ' The full bottom gap follows detail text or a multi-line message. A single-line
            ' message gets at most 3 px per dpi; for example, a gap of 12 at dpi 1 gives 3.
            If hasReadableText Then
                If measure.DetailHeight > 0.0F OrElse measure.MessageLineCount > 1 Then
                    cursorY += contentBottomGap
                Else
                    cursorY += System.Math.Min(contentBottomGap, 3.0F * dpi)
                End If
            End If

            ' ContentRect spans the full text height and never has a negative height.
            layoutResult.ContentRect = New SKRect(
                safeTextLeft,
                scrollableContentTop,
                safeTextRight,
                System.Math.Max(scrollableContentTop, cursorY)
            )
            ' The viewport height comes from the measurement rather than from the text height, so
            ' scrolling can show text beyond it.
            layoutResult.ContentViewportRect = New SKRect(
                safeTextLeft,
                scrollableContentTop,
                safeTextRight,
                scrollableContentTop + measure.ContentViewportHeight
            )

            ' ====================================================================
            ' The checkbox sits between the content and the buttons row.
            '
            '   ContentViewport -> CheckBoxTopGap -> CheckBoxRow -> ButtonsTopGap -> ButtonsBlock
            '
            ' Both elements span the full content slot [safeLeft, safeRight].
            ' ====================================================================
            cursorY = clipRect.Bottom
            ' The check box starts at the bottom of the text clip, not at the end of the text,
            ' matching the space reserved in the footer.
            If request.ShowCheckBox Then
                cursorY += metrics.CheckBoxTopGap * dpi

                Dim cbH As Single = metrics.CheckBoxHeight * dpi
                Dim cbBox As Single = metrics.CheckBoxBoxSize * dpi
                Dim cbGap As Single = metrics.CheckBoxTextGap * dpi

                layoutResult.CheckBoxRowRect = New SKRect(
                    safeLeft, cursorY,
                    safeRight, cursorY + cbH)

                ' Box is vertically centered inside the row at the row's left edge.
                Dim boxTop As Single = layoutResult.CheckBoxRowRect.MidY - cbBox * 0.5F
                ' The box is square, with side CheckBoxBoxSize scaled by dpi.
                layoutResult.CheckBoxBoxRect = New SKRect(
                    safeLeft, boxTop,
                    safeLeft + cbBox, boxTop + cbBox)

                ' Text fills the rest of the row.
                layoutResult.CheckBoxTextRect = New SKRect(
                    layoutResult.CheckBoxBoxRect.Right + cbGap,
                    layoutResult.CheckBoxRowRect.Top,
                    safeRight,
                    layoutResult.CheckBoxRowRect.Bottom)

                cursorY = layoutResult.CheckBoxRowRect.Bottom
            Else
                layoutResult.CheckBoxRowRect = SKRect.Empty
                layoutResult.CheckBoxBoxRect = SKRect.Empty
                layoutResult.CheckBoxTextRect = SKRect.Empty
            End If

            ' An empty request still yields the OK preset here.
            Dim buttons As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOButtonSpec) = GetSafeButtons(request)

            ' Buttons are placed only when their count equals the number of measured widths;
            ' otherwise no button rects are produced and both button rectangles stay empty.
            If measure.ButtonWidths.Count > 0 AndAlso
               buttons IsNot Nothing AndAlso
               buttons.Count = measure.ButtonWidths.Count Then

                cursorY += measure.EffectiveButtonsTopGap

                ' Rows wrap against the full slot width, not the narrower text width.
                Dim buttonRows = MessageBoxButtonLayoutPlanner.ArrangeRowsByWidths(
                    measure.ButtonWidths, safeRight - safeLeft, columnGap)

                Dim blockTop As Single = cursorY
                Dim rowTop As Single = blockTop
                ' Each row is left-aligned at safeLeft. The planner keeps index order, so
                ' ButtonRects ends up in the same order as the buttons.
                For Each row In buttonRows
                    Dim rowCursorX As Single = safeLeft
                    For itemIndex As Integer = 0 To row.Count - 1
                        Dim buttonIndex As Integer = row(itemIndex)
                        Dim buttonWidth As Single = measure.ButtonWidths(buttonIndex)
                        layoutResult.ButtonRects.Add(New SKRect(rowCursorX,
                                                                rowTop,
                                                                rowCursorX + buttonWidth,
                                                                rowTop + buttonHeight))
                        rowCursorX += buttonWidth + columnGap
                    Next
                    rowTop += buttonHeight + rowGap
                Next

                ' The gap added after the last row is removed; with no rows the block has zero
                ' height.
                Dim blockBottom As Single = rowTop - rowGap
                If buttonRows.Count = 0 Then blockBottom = blockTop

                layoutResult.ButtonsBlockRect = New SKRect(safeLeft, blockTop, safeRight, blockBottom)

                ' ButtonsRowRect covers only the first row, while ButtonsBlockRect covers every
                ' row.
                layoutResult.ButtonsRowRect = If(layoutResult.ButtonRects.Count > 0,
                        New SKRect(safeLeft, blockTop, safeRight, blockTop + buttonHeight),
                        SKRect.Empty)

                cursorY = blockBottom + buttonsBottomGap
            Else
                layoutResult.ButtonsRowRect = SKRect.Empty
                layoutResult.ButtonsBlockRect = SKRect.Empty
            End If

            Return layoutResult
        End Function

        ''' <summary>
        ''' Returns the request's buttons; falls back to the OK preset when none
        ''' are defined so the dialog is never dead.
        ''' </summary>
        Public Shared Function GetSafeButtons(request As JalriRex.Components.MessageBoxRequest) _
                As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOButtonSpec)
            ' The request's own list is returned as is whenever it holds at least one button.
            If request IsNot Nothing AndAlso
               request.Buttons IsNot Nothing AndAlso
               request.Buttons.Count > 0 Then _
                Return request.Buttons

            Return JalriRex.Components.MessageBoxPresets.OK()
        End Function

    End Class

End Namespace
