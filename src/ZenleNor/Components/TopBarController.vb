' Computes the top bar's pixel geometry and stores it on a TopBarItem. UpdateLayout normalizes DPI
' and the left reserve through the chrome policy and clears all rectangles for a degenerate host.
' It then derives a content span between horizontal padding, fills either the logo slot or the
' title slot depending on ShowLogo, and finally builds the drag rectangle over that span.
' UpdateHover stores the result of the item's own hit test.
Imports System
Imports ZenleNor.Components
Imports SkiaSharp

Namespace ZenleNor.Components
    Friend NotInheritable Class TopBarController
        ' 计算标题栏各几何区域的布局
        Friend Sub UpdateLayout(item As TopBarItem, hostRectPx As SKRect, dpi As Single, Optional leftReservedPx As Single = 0.0F)
            ' A Nothing item is ignored and no state changes.
            If item Is Nothing Then Return
            dpi = DRAVOLIOTopBarChromePolicy.NormalizeDpi(dpi)
            leftReservedPx = DRAVOLIOTopBarChromePolicy.NormalizeLeftReservedPx(leftReservedPx)

            ' 1. 计算基础尺寸
            Dim padX As Single = Values.TopBarTokens.PaddingX * dpi
            Dim padY As Single = Values.TopBarTokens.PaddingY * dpi

            Dim barRectPx As SKRect = hostRectPx
            ' Clearing every rectangle here stops geometry from an earlier, larger layout from
            ' lingering.
            If barRectPx.Width <= 1.0F OrElse barRectPx.Height <= 1.0F Then
                item.BarRectPx = SKRect.Empty
                item.DragRectPx = SKRect.Empty
                item.TitleRectPx = SKRect.Empty
                item.LogoRectPx = SKRect.Empty
                Return
            End If
            item.BarRectPx = barRectPx
            If barRectPx.Width <= 1.0F OrElse barRectPx.Height <= 1.0F Then
                item.DragRectPx = SKRect.Empty
                item.TitleRectPx = SKRect.Empty
                item.LogoRectPx = SKRect.Empty
                Return
            End If

            ' 3. 定义内容边界
            Dim contentLeft As Single = barRectPx.Left + padX + leftReservedPx
            Dim contentRight As Single = barRectPx.Right - padX
            Dim availWidth As Single = Math.Max(0.0F, contentRight - contentLeft)

            ' Both slots are reset first so only the branch below can fill one, and never both.
            item.LogoRectPx = SKRect.Empty
            item.TitleRectPx = SKRect.Empty

            ' 4. 按 ShowLogo 分配唯一标题/Logo槽位
            If item.ShowLogo Then
                item.LogoRectPx = ResolveLogoRect(barRectPx, contentLeft, contentRight, availWidth)
            Else
                If availWidth >= Values.TopBarTokens.TitleMinimumWidthPx Then
                    ' The target width is the bar width times the max ratio, capped by availWidth.
                    ' The title is then centred in the content span and pushed back inside if it
                    ' overflows. For example, with content 100..900 and target 400, tx =
                    ' 100+400-200 = 300 and tr = 700.
                    Dim targetW As Single = Math.Min(Math.Max(0.0F, barRectPx.Width * Values.TopBarTokens.TitleMaxWidthRatio), availWidth)
                    If targetW >= Values.TopBarTokens.TitleMinimumWidthPx Then
                        Dim tx As Single = contentLeft + availWidth * 0.5F - targetW * 0.5F
                        Dim tr As Single = tx + targetW
                        If tx < contentLeft Then
                            tx = contentLeft
                            tr = tx + targetW
                        End If
                        If tr > contentRight Then
                            tr = contentRight
                            tx = tr - targetW
                        End If
                        Dim ty As Single = barRectPx.Top + padY
                        Dim by As Single = barRectPx.Bottom - padY
                        ' The title also needs enough height after padY is removed from top and
                        ' bottom; otherwise TitleRectPx stays empty.
                        If tr - tx >= Values.TopBarTokens.TitleMinimumWidthPx AndAlso by - ty >= Values.TopBarTokens.TitleMinimumHeightPx Then
                            item.TitleRectPx = New SKRect(tx, ty, tr, by)
                        End If
                    End If
                End If
            End If

            ' 5. 定义可拖拽的空白区域
            item.DragRectPx = BuildDragRect(barRectPx, contentLeft, contentRight, padY)
        End Sub

        ''' <summary>
        ''' Height comes from the bar height ratio and width from a fixed aspect. If the width
        ''' exceeds the smaller of the two caps, width takes that cap and height is recomputed to
        ''' keep the aspect. For example, a width cap of 30 gives height 30/1.6801504 ≈ 17.86. A cap
        ''' under 12px yields no logo. The logo is centred horizontally in the span and vertically
        ''' on the bar's midpoint.
        ''' </summary>
        Private Shared Function ResolveLogoRect(barRect As SKRect, leftLimit As Single, rightLimit As Single, availableWidth As Single) As SKRect
            If availableWidth < Values.TopBarTokens.LogoMinimumAvailableWidthPx OrElse barRect.Height <= 1.0F Then Return SKRect.Empty

            Const logoAspect As Single = 1.6801504F
            Dim drawHeight As Single = barRect.Height * Values.TopBarTokens.LogoHeightRatio
            Dim drawWidth As Single = drawHeight * logoAspect
            Dim maxLogoWidth As Single = Math.Min(barRect.Width * Values.TopBarTokens.LogoMaxBarWidthRatio, availableWidth * Values.TopBarTokens.LogoMaxAvailableWidthRatio)
            If maxLogoWidth < 12.0F Then Return SKRect.Empty

            If drawWidth > maxLogoWidth Then
                drawWidth = maxLogoWidth
                drawHeight = drawWidth / logoAspect
            End If

            Dim logoLeft As Single = leftLimit + availableWidth * 0.5F - drawWidth * 0.5F
            Dim logoRight As Single = logoLeft + drawWidth
            If logoLeft < leftLimit Then
                logoLeft = leftLimit
                logoRight = logoLeft + drawWidth
            End If
            If logoRight > rightLimit Then
                logoRight = rightLimit
                logoLeft = logoRight - drawWidth
            End If
            Dim logoTop As Single = barRect.MidY - drawHeight * 0.5F
            Return New SKRect(logoLeft, logoTop, logoLeft + drawWidth, logoTop + drawHeight)
        End Function

        ''' <summary>
        ''' Covers the whole content span inset by padY, overlapping rather than excluding the title
        ''' or logo slot. Spans narrower than 10px or shorter than 6px give SKRect.Empty.
        ''' </summary>
        Private Shared Function BuildDragRect(barRect As SKRect, leftLimit As Single, rightLimit As Single, padY As Single) As SKRect
            Dim topY As Single = barRect.Top + padY
            Dim bottomY As Single = barRect.Bottom - padY
            If rightLimit - leftLimit < 10.0F OrElse bottomY - topY < 6.0F Then Return SKRect.Empty
            Return New SKRect(leftLimit, topY, rightLimit, bottomY)
        End Function

        ' 更新鼠标悬浮区域（用于拖拽命中的动态判定）
        Friend Sub UpdateHover(item As TopBarItem, ptPx As SKPoint)
            ' A Nothing item is ignored, leaving the hover flag untouched.
            If item Is Nothing Then Return
            item.IsHoveringDragZone = item.HitTestDragZone(ptPx)
        End Sub
    End Class
End Namespace
