' Turns the picker's outer pixel bounds into the rectangles it lays out: content, navigation bar,
' footer, save-mode file-name label and box, browser area, buttons bar and footer label. Build
' pins the navigation bar to the content top and the footer to the content bottom. It stacks the
' file-name section just above the footer and lets the browser fill the space left between them.
' Sizes are FilePickerTokens values multiplied by scaledDpi, which is the dpi times a layout scale
' clamped by NormalizeScale, while a few floors use the plain safeDpi. A rect that cannot fit is
' set empty instead of inverted, and bounds that are too small return the result with nothing
' assigned.
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Calcola il rettangolo visuale effettivo del picker partendo da un bounds selezionato.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerLayoutBuilder

        ''' <summary>
        ''' The private constructor means the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Costruisce il layout del picker usando il rect fornito come guscio visuale.
        ''' </summary>
        ''' <param name="boundsPx">Rettangolo visuale in pixel.</param>
        ''' <param name="dpi">DPI corrente.</param>
        ''' <returns>Layout calcolato.</returns>
        Friend Shared Function Build(ByVal boundsPx As SKRect,
                                     ByVal dpi As Single,
                                     ByVal isSaveMode As Boolean,
                                     Optional ByVal layoutScale As Single = 1.0F) As FilePickerLayoutInfo
            Dim result As New FilePickerLayoutInfo()

            ' Bounds of 1 pixel or less on either axis return the freshly created result
            ' untouched.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                Return result
            End If

            Dim safeDpi As Single = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            ' For example, a layout scale of 0.5 becomes 0.62, 2 becomes 1.22, and NaN becomes 1.
            Dim scaledDpi As Single = safeDpi * NormalizeScale(layoutScale)

            ' Margine esterno del guscio del picker, sopra e sotto il contenuto.
            Dim shellOuterPad As Single = ZenleNor.Values.FilePickerTokens.OuterPad * scaledDpi * ZenleNor.Values.FilePickerTokens.ShellOuterPadScale
            ' The inset has a floor of 2*safeDpi. At scaledDpi 1 the outer pad is 4.2 and the
            ' inset is max(2, 0.756) = 2.
            Dim shellSideInset As Single = Math.Max(ZenleNor.Values.FilePickerTokens.ShellSideInsetMin * safeDpi, shellOuterPad * ZenleNor.Values.FilePickerTokens.ShellSideInsetOuterPadScale)

            Dim contentLeft As Single = boundsPx.Left + shellSideInset
            Dim contentRight As Single = boundsPx.Right - shellSideInset
            Dim contentTop As Single = boundsPx.Top + shellOuterPad
            Dim contentBottom As Single = boundsPx.Bottom - shellOuterPad

            ' If the insets leave less than one safeDpi unit of width or height, the build stops
            ' here and every rect is left unassigned.
            If contentRight <= contentLeft + 1.0F * safeDpi OrElse contentBottom <= contentTop + 1.0F * safeDpi Then
                Return result
            End If

            result.ContentRect = New SKRect(contentLeft, contentTop, contentRight, contentBottom)
            ' The title belongs to the picker's content, not to the base surface, so the title
            ' bar rect stays empty.
            result.TitleBarRect = SKRect.Empty

            'Navigation bar e footer classico.
            Dim navigationBarHeight As Single = ZenleNor.Values.FilePickerTokens.NavigationBarHeight * scaledDpi
            Dim browserGap As Single = ZenleNor.Values.FilePickerTokens.HeaderBottomGap * scaledDpi * ZenleNor.Values.FilePickerTokens.BrowserTopGapScale
            ' The bar spans the content width from its top, and its height is clamped so it never
            ' extends below the content bottom.
            result.NavigationBarRect = New SKRect(
                contentLeft,
                result.ContentRect.Top,
                contentRight,
                Math.Min(result.ContentRect.Bottom, result.ContentRect.Top + navigationBarHeight))

            Dim footerHeight As Single = ZenleNor.Values.FilePickerTokens.FooterHeight * scaledDpi
            ' The footer outset is 0.42 of the outer pad, which is always less than the
            ' content's bottom inset. The clamp below therefore pulls the footer bottom onto
            ' ContentRect.Bottom.
            Dim footerOutset As Single = shellOuterPad * ZenleNor.Values.FilePickerTokens.FooterBottomInsetScale
            Dim footerBottom As Single = boundsPx.Bottom - footerOutset
            ' footerTop is computed from the unclamped bottom, so clamping the bottom shortens the
            ' footer. At scaledDpi 1, the 4.2 outer pad and the 1.764 outset leave it FooterHeight
            ' minus 2.436 tall.
            Dim footerTop As Single = footerBottom - footerHeight

            If footerTop < result.ContentRect.Top Then
                footerTop = result.ContentRect.Top
            End If

            If footerBottom > result.ContentRect.Bottom Then
                footerBottom = result.ContentRect.Bottom
            End If

            ' On very short content the two clamps can cross; the footer is then dropped.
            If footerBottom <= footerTop Then
                result.FooterVisualRect = SKRect.Empty
            Else
                result.FooterVisualRect = New SKRect(
                    contentLeft,
                    footerTop,
                    contentRight,
                    footerBottom)
            End If

            result.FileNameLabelRect = SKRect.Empty
            result.FileNameBoxRect = SKRect.Empty

            ' Everything below the browser is measured up from this line: the footer top, or the
            ' content bottom when there is no footer.
            Dim footerReservedTop As Single = If(result.FooterVisualRect.IsEmpty, result.ContentRect.Bottom, result.FooterVisualRect.Top)

            If isSaveMode Then
                Dim fileNameLabelHeight As Single = ZenleNor.Values.FilePickerTokens.FileNameLabelHeight * scaledDpi
                Dim fileNameGap As Single = ZenleNor.Values.FilePickerTokens.FileNameLabelGap * scaledDpi
                Dim fileNameBoxHeight As Single = ZenleNor.Values.FilePickerTokens.FileNameRowHeight * scaledDpi
                Dim actionGap As Single = ZenleNor.Values.FilePickerTokens.FileNameRowGap * scaledDpi

                Dim fileNameSectionHeight As Single = fileNameLabelHeight + fileNameGap + fileNameBoxHeight
                ' The section stacks label, label gap and box so that the box ends exactly
                ' actionGap above footerReservedTop.
                Dim fileNameLabelTop As Single = footerReservedTop - actionGap - fileNameSectionHeight
                ' The section is placed only if its label top stays below the navigation bar.
                ' Otherwise both file-name rects stay empty and the browser runs down to the
                ' footer.
                If fileNameLabelTop > result.NavigationBarRect.Bottom Then
                    result.FileNameLabelRect = New SKRect(
                        contentLeft,
                        fileNameLabelTop,
                        contentRight,
                        fileNameLabelTop + fileNameLabelHeight)
                    result.FileNameBoxRect = New SKRect(
                        contentLeft,
                        result.FileNameLabelRect.Bottom + fileNameGap,
                        contentRight,
                        result.FileNameLabelRect.Bottom + fileNameGap + fileNameBoxHeight)
                End If
            End If

            ' This gap separates the browser from whatever lies below it; at scaledDpi 1 it is 10
            ' × 0.22 = 2.2.
            Dim fileNameActionGap As Single = 10.0F * scaledDpi * 0.22F
            Dim browserBottom As Single = If(isSaveMode AndAlso Not result.FileNameLabelRect.IsEmpty,
                                             result.FileNameLabelRect.Top - fileNameActionGap,
                                             footerReservedTop - fileNameActionGap)
            ' The browser always starts browserGap below the navigation bar, whatever happens to
            ' its bottom.
            Dim browserTop As Single = result.NavigationBarRect.Bottom + browserGap
            If browserBottom < browserTop Then
                browserBottom = browserTop
            End If

            ' The minimum height may push the browser down past its computed bottom. The step
            ' that follows stops it at the file-name section, or at the footer.
            Dim browserMinimumHeight As Single = ZenleNor.Values.FilePickerTokens.BodyMinHeight * scaledDpi
            If browserBottom < browserTop + browserMinimumHeight Then
                browserBottom = browserTop + browserMinimumHeight
            End If

            ' Overrides the minimum height so the browser never crosses the file-name section or
            ' the footer, and never ends above its own top.
            Dim browserLimit As Single = If(result.FileNameLabelRect.IsEmpty, footerReservedTop, result.FileNameLabelRect.Top) - fileNameActionGap
            If browserBottom > browserLimit Then
                ' For example, with a top of 40 and a limit of 30, the bottom becomes 40, and the
                ' check below turns the browser empty.
                browserBottom = Math.Max(browserTop, browserLimit)
            End If

            If browserBottom <= browserTop Then
                result.BrowserRect = SKRect.Empty
            Else
                result.BrowserRect = New SKRect(
                    contentLeft,
                    browserTop,
                    contentRight,
                    browserBottom)
            End If

            If Not result.FooterVisualRect.IsEmpty Then
                Dim footerActionInsetHorizontal As Single = ZenleNor.Values.FilePickerTokens.FooterInnerPadX * scaledDpi
                ' Only the vertical inset gets the extra FooterInnerPadYScale factor; the
                ' horizontal inset is the plain token times scaledDpi.
                Dim footerActionInsetVertical As Single = ZenleNor.Values.FilePickerTokens.FooterInnerPadY * scaledDpi * ZenleNor.Values.FilePickerTokens.FooterInnerPadYScale
                Dim actionsLeft As Single = result.FooterVisualRect.Left + footerActionInsetHorizontal
                Dim actionsTop As Single = result.FooterVisualRect.Top + footerActionInsetVertical
                Dim actionsRight As Single = result.FooterVisualRect.Right - footerActionInsetHorizontal
                Dim actionsBottom As Single = result.FooterVisualRect.Bottom - footerActionInsetVertical

                ' ButtonsBarRect is assigned only when the insets leave a positive area; otherwise
                ' it keeps the value the new FilePickerLayoutInfo held.
                If actionsRight > actionsLeft AndAlso actionsBottom > actionsTop Then
                    result.ButtonsBarRect = New SKRect(actionsLeft, actionsTop, actionsRight, actionsBottom)
                End If
            End If

            If Not result.ButtonsBarRect.IsEmpty Then
                Dim footerLabelRightInset As Single = ZenleNor.Values.FilePickerTokens.FooterLabelPadX * scaledDpi
                ' The footer label starts 276 scaled units right of the buttons bar's left edge,
                ' keeping that span for the actions. At scaledDpi 1, a bar from 10 to 500 gives a
                ' label from 286 to 500 minus FooterLabelPadX.
                Dim leftActionsClearance As Single = 276.0F * scaledDpi
                result.FooterLabelRect = New SKRect(
                    result.ButtonsBarRect.Left + leftActionsClearance,
                    result.ButtonsBarRect.Top,
                    result.ButtonsBarRect.Right - footerLabelRightInset,
                    result.ButtonsBarRect.Bottom)

                ' The label is dropped unless its width exceeds FooterLabelMinWidth × scaledDpi.
                If result.FooterLabelRect.Right <= result.FooterLabelRect.Left + ZenleNor.Values.FilePickerTokens.FooterLabelMinWidth * scaledDpi Then
                    result.FooterLabelRect = SKRect.Empty
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Non-finite or non-positive values fall back to 1; other values are clamped to 0.62–1.22,
        ''' the same range DRAVOLIOFilePickerResponsiveLayoutPlan clamps to.
        ''' </summary>
        Private Shared Function NormalizeScale(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If

            Return Math.Max(0.62F, Math.Min(1.22F, value))
        End Function

    End Class

End Namespace
