' Computes the pixel rectangles of a message box from the panel rect, the DPI, a request and
' precomputed text and button measurements. The panel shell renderer is measured first and
' supplies the header areas and the content area. A vertical cursor then moves down that content
' area through an optional centred company icon, the message and detail text, an optional checkbox
' row and the wrapped button rows. The footer height is reserved before the content viewport is
' sized, so long text is given a scrollable viewport instead of pushing the footer down. Buttons
' are wrapped by MessageBoxButtonLayoutPlanner.
Imports ZenleNor.Components
Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Rendering
Friend NotInheritable Class MessageBoxLayoutEngine

    Private Sub New()
    End Sub

    Friend Shared Function Compute(
    panelRectPx As SKRect,
    dpi As Single,
    request As MessageBoxRequest,
    measure As MessageBoxMeasureResult,
    metrics As MessageBoxMetrics
) As MessageBoxLayoutResult

        Dim result As New MessageBoxLayoutResult()

        ' An unusable panel or a missing measurement returns a default result, whereas a missing
        ' request is replaced with a default one and layout continues.
        If panelRectPx.IsEmpty OrElse
           panelRectPx.Width <= 0.0F OrElse
           panelRectPx.Height <= 0.0F Then
            Return result
        End If

        If request Is Nothing Then
            request = New MessageBoxRequest()
        End If

        If measure Is Nothing Then
            Return result
        End If

        ' A metrics override on the request takes precedence over the metrics argument, and
        ' library defaults are used when neither is set.
        If request.MetricsOverride IsNot Nothing Then
            metrics = request.MetricsOverride
        End If

        If metrics Is Nothing Then
            metrics = MessageBoxMetricsDefaults.Create()
        End If

        dpi = PixelSnap.SafeDpi(dpi)
        panelRectPx = PixelSnap.SnapRectHalf(panelRectPx)

        ' Shell-first canonical layout.
        ' Do not invent a custom padded root frame here.
        Dim shellSpec = MessageBoxShellAdapter.CreateSpec(panelRectPx, request, New MessageBoxInteractionState())
        Dim shellResult = DRAVOLIOPanelShellRenderer.Measure(dpi, shellSpec)

        ' Without a usable shell content area nothing further can be placed, so only the default
        ' result is returned.
        If shellResult Is Nothing OrElse shellResult.ContentRectPx.IsEmpty Then
            Return result
        End If

        Dim shellContentRect = shellResult.ContentRectPx

        result.PanelRect = panelRectPx
        result.ShellResult = shellResult
        result.ShellContentRect = shellContentRect
        result.HeaderRect = shellResult.HeaderRectPx
        result.IconRect = shellResult.HeaderIconRectPx
        result.TitleRect = shellResult.HeaderTitleRectPx
        result.CloseRect = shellResult.HeaderCloseRectPx
        result.HeaderHeight = shellResult.HeaderRectPx.Height
        result.CompanyIconSize = measure.CompanyIconSize
        result.CloseButtonSize = shellResult.HeaderCloseRectPx.Width
        result.ButtonsRowCount = measure.ButtonRowsCount
        ' These two values are provisional: both are overwritten below once the real viewport
        ' height is known.
        result.HasScrollableContent = measure.HasScrollableContent
        result.MaxContentScrollOffsetY = measure.MaxContentScrollOffsetY

        result.TitleLines.Clear()
        result.TitleLines.AddRange(measure.TitleLines)

        result.MessageLines.Clear()
        result.MessageLines.AddRange(measure.MessageLines)

        result.DetailLines.Clear()
        result.DetailLines.AddRange(measure.DetailLines)

        ' Metric values are in dip and are multiplied by DPI here. Values taken from measure are
        ' used as pixels directly.
        Dim contentTopGapPx = metrics.ContentTopGap * dpi
        Dim contentBottomGapPx = metrics.ContentBottomGap * dpi
        Dim detailTopGapPx = metrics.DetailTopGap * dpi
        Dim buttonsBottomGapPx = metrics.ButtonsBottomGap * dpi
        Dim buttonsColumnGapPx = metrics.ButtonsColumnGap * dpi
        Dim buttonsRowGapPx = metrics.ButtonsRowGap * dpi
        Dim buttonHeightPx = metrics.ButtonHeight * dpi
        Dim companyIconGapPx = 0.0F * dpi

        Dim cursorY = shellContentRect.Top

        If measure.CompanyIconSize > 0.0F Then
            Dim centerX = shellContentRect.MidX
            Dim halfSize = measure.CompanyIconSize * 0.5F
            result.CompanyIconRect = PixelSnap.SnapRectHalf(New SKRect(
                centerX - halfSize,
                cursorY,
                centerX + halfSize,
                cursorY + measure.CompanyIconSize))
            ' When an icon is present, the cursor moves past it plus its bottom gap.
            cursorY = result.CompanyIconRect.Bottom + metrics.CompanyIconBottomGap * dpi
        Else
            result.CompanyIconRect = SKRect.Empty
        End If

        ' The top and bottom content gaps apply only when there is a message or a detail block.
        Dim hasMessageBlock As Boolean = measure.MessageHeight > 0.0F OrElse measure.DetailHeight > 0.0F

        If hasMessageBlock Then
            cursorY += contentTopGapPx
        End If

        Dim footerLeft = shellContentRect.Left
        Dim footerRight = shellContentRect.Right
        Dim footerHeight As Single = 0.0F

        If request.ShowCheckBox Then
            footerHeight += metrics.CheckBoxTopGap * dpi + metrics.CheckBoxHeight * dpi
        End If

        ' Space for the footer is reserved before sizing the content viewport.
        If measure.ButtonsBlockHeight > 0.0F Then
            footerHeight += measure.EffectiveButtonsTopGap + measure.ButtonsBlockHeight + buttonsBottomGapPx
        End If

        ' The viewport ends at the lesser of the space left above the footer and the measured
        ' viewport height. For example, a cursor at 100, a content bottom of 500 and a footer of
        ' 120 give 380, and a viewport height of 200 gives 300, so the result is 300. If the
        ' footer fills all the space, the Max clamps the viewport to zero height.
        Dim contentViewportBottom = Math.Min(
            Math.Max(cursorY, shellContentRect.Bottom - footerHeight),
            cursorY + measure.ContentViewportHeight)

        Dim scrollHostRectRaw = New SKRect(
            footerLeft,
            cursorY,
            footerRight,
            contentViewportBottom)
        result.ContentScrollHostRect = PixelSnap.SnapRectHalf(scrollHostRectRaw)

        Dim scrollHostHeight = Math.Max(0.0F, result.ContentScrollHostRect.Height)
        ' Content scrolls only when its natural height exceeds the host by more than half a pixel.
        ' For example, a natural height of 400 in a 300 host gives a maximum offset of 100.
        Dim maxOffsetY = Math.Max(0.0F, measure.ContentNaturalHeight - scrollHostHeight)
        Dim contentScrollable As Boolean = maxOffsetY > 0.5F
        result.HasScrollableContent = contentScrollable
        result.MaxContentScrollOffsetY = maxOffsetY

        Dim textHostRectRaw = result.ContentScrollHostRect
        result.ContentScrollRailRect = SKRect.Empty

        ' Only a scrollable viewport gives up width to a scroll rail. Otherwise the text uses the
        ' full host.
        If contentScrollable Then
            Dim scrollPolicy = Scroll.ScrollRailPolicy.Build(result.ContentScrollHostRect, dpi)
            textHostRectRaw = scrollPolicy.ContentRect
            result.ContentScrollRailRect = scrollPolicy.RailRect
        End If

        Dim footerInnerWidth = Math.Max(0.0F, textHostRectRaw.Width)
        Dim footerReadableWidth = metrics.ContentMaxReadableWidth * dpi
        ' Text width is capped at the readable maximum and is left-aligned in the host.
        Dim footerTextWidth = Math.Min(footerInnerWidth, footerReadableWidth)
        Dim textLeft = textHostRectRaw.Left
        Dim textRight = textLeft + footerTextWidth
        result.TextLeft = textLeft
        result.TextRight = textRight

        Dim contentTop = cursorY
        Dim contentBottom = cursorY

        ' The message top inset is added only when a message exists.
        If measure.MessageHeight > 0.0F Then
            contentBottom += companyIconGapPx
            contentBottom += metrics.MessageTopInset * dpi
        End If

        If measure.MessageHeight > 0.0F Then
            result.MessageRect = New SKRect(
                textLeft,
                contentBottom,
                textRight,
                contentBottom + measure.MessageHeight)
            cursorY = result.MessageRect.Bottom
        Else
            result.MessageRect = SKRect.Empty
            cursorY = contentBottom
        End If

        If measure.DetailHeight > 0.0F Then
            If measure.MessageHeight > 0.0F Then
                cursorY += detailTopGapPx
            End If

            result.DetailRect = New SKRect(
                textLeft,
                cursorY,
                textRight,
                cursorY + measure.DetailHeight)
            cursorY = result.DetailRect.Bottom
        Else
            result.DetailRect = SKRect.Empty
        End If

        ' The full bottom gap is used after a detail block or a multi-line message. A single-line
        ' message gets a gap capped at ScrollBottomGapCapDip.
        If hasMessageBlock Then
            If measure.DetailHeight > 0.0F OrElse measure.MessageLineCount > 1 Then
                cursorY += contentBottomGapPx
            Else
                cursorY += Math.Min(contentBottomGapPx, ZenleNor.Values.MessageBoxTokens.ScrollBottomGapCapDip * dpi)
            End If
        End If

        ' The Max keeps ContentRect from having a negative height.
        result.ContentRect = New SKRect(textLeft, contentTop, textRight, Math.Max(contentTop, cursorY))
        result.ContentViewportRect = PixelSnap.SnapRectHalf(
            New SKRect(textLeft, textHostRectRaw.Top, textRight, textHostRectRaw.Bottom))
        ' The checkbox and the buttons start from the bottom of the scroll host, not from the text
        ' cursor, so their position depends on the viewport size rather than on how much text
        ' there is.
        cursorY = result.ContentScrollHostRect.Bottom

        If request.ShowCheckBox Then
            cursorY += metrics.CheckBoxTopGap * dpi

            Dim checkBoxRowHeight = metrics.CheckBoxHeight * dpi
            Dim checkBoxBoxSize = metrics.CheckBoxBoxSize * dpi
            Dim checkBoxTextGap = metrics.CheckBoxTextGap * dpi

            result.CheckBoxRowRect = New SKRect(
                footerLeft,
                cursorY,
                footerRight,
                cursorY + checkBoxRowHeight)

            Dim checkBoxBoxTop = result.CheckBoxRowRect.MidY - (checkBoxBoxSize * 0.5F)
            result.CheckBoxBoxRect = New SKRect(
                footerLeft,
                checkBoxBoxTop,
                footerLeft + checkBoxBoxSize,
                checkBoxBoxTop + checkBoxBoxSize)
            result.CheckBoxTextRect = New SKRect(
                result.CheckBoxBoxRect.Right + checkBoxTextGap,
                result.CheckBoxRowRect.Top,
                footerRight,
                result.CheckBoxRowRect.Bottom)

            cursorY = result.CheckBoxRowRect.Bottom
        Else
            result.CheckBoxRowRect = SKRect.Empty
            result.CheckBoxBoxRect = SKRect.Empty
            result.CheckBoxTextRect = SKRect.Empty
        End If

        Dim safeButtons = GetSafeButtons(request)

        ' Buttons are laid out only when the measured widths match the buttons in use, including
        ' the preset used when the request has none. Otherwise both button rects stay empty.
        If measure.ButtonWidths.Count > 0 AndAlso
           safeButtons IsNot Nothing AndAlso
           safeButtons.Count = measure.ButtonWidths.Count Then

            cursorY += measure.EffectiveButtonsTopGap

            ' Rows wrap across the full footer width, not the narrower readable text width.
            Dim rows = MessageBoxButtonLayoutPlanner.ArrangeRowsByWidths(
                measure.ButtonWidths,
                footerRight - footerLeft,
                buttonsColumnGapPx)

            Dim rowTop = cursorY
            Dim blockY = rowTop

            For Each row In rows
                Dim cursorX = footerLeft

                For i = 0 To row.Count - 1
                    Dim buttonIndex = row(i)
                    Dim buttonWidth = measure.ButtonWidths(buttonIndex)

                    result.ButtonRects.Add(New SKRect(
                        cursorX,
                        blockY,
                        cursorX + buttonWidth,
                        blockY + buttonHeightPx))

                    cursorX += buttonWidth + buttonsColumnGapPx
                Next

                blockY += buttonHeightPx + buttonsRowGapPx
            Next

            ' The trailing row gap added after the last row is removed. For example, two rows of
            ' height 32 with a gap of 8 end 72 below the top of the button block.
            Dim buttonsBottom = blockY - buttonsRowGapPx
            If rows.Count = 0 Then
                buttonsBottom = rowTop
            End If

            result.ButtonsBlockRect = New SKRect(footerLeft, rowTop, footerRight, buttonsBottom)
            ' ButtonsRowRect spans only the first row, while ButtonsBlockRect spans all rows.
            result.ButtonsRowRect = If(result.ButtonRects.Count > 0,
            New SKRect(footerLeft, rowTop, footerRight, rowTop + buttonHeightPx),
            SKRect.Empty)

            cursorY = buttonsBottom + buttonsBottomGapPx
        Else
            result.ButtonsRowRect = SKRect.Empty
            result.ButtonsBlockRect = SKRect.Empty
        End If

        Return result
    End Function

    ''' <summary>
    ''' Falls back to the OK preset when the request is null or has no buttons, so callers always
    ''' receive a list of buttons.
    ''' </summary>
    Friend Shared Function GetSafeButtons(request As MessageBoxRequest) As IReadOnlyList(Of DRAVOLIOButtonSpec)
        If request IsNot Nothing AndAlso request.Buttons IsNot Nothing AndAlso request.Buttons.Count > 0 Then
            Return request.Buttons
        End If

        Return MessageBoxPresets.OK()
    End Function
End Class
End Namespace
