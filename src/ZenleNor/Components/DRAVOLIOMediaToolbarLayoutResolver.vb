' Places the parts of the media toolbar in pixels: the title area and the command lane inside a
' given toolbar band, and a floating toolbar rectangle centered along the top of a stage. Sizes
' are tokens in units times one chrome unit, which is the sanitized dpi times a scale clamped to
' 0.72–1.24. For pinned bands, ResolveCommandLane takes a title rectangle and starts the lane past
' it on the title's side; floating bands ignore the title. The pinned side inset must stay in step
' with the container resolver's copy, because that copy drives the button fit test.
Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Resolves the fixed media-viewer toolbar band and the pinned command lane.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaToolbarLayoutResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the title strip at the reading-start edge, or Empty when the band is too short
        ''' or too narrow or the lane is too small. Its width is a ratio of the lane, capped by a
        ''' maximum token and by 24% of the lane, then raised to the adaptive minimum. For example,
        ''' a 1000 px lane holds the title to at most 240 px.
        ''' </summary>
        Friend Shared Function ResolveTitleRect(toolbarRect As SKRect,
                                                dpi As Single,
                                                isRtl As Boolean,
                                                Optional chromeScale As Single = 1.0F) As SKRect
            If toolbarRect.Width <= 1.0F OrElse toolbarRect.Height <= 1.0F Then Return SKRect.Empty

            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim remWidth As Single = toolbarRect.Width / chromeUnitPx
            Dim remHeight As Single = toolbarRect.Height / chromeUnitPx
            If remHeight <= ZenleNor.Values.MediaToolbarTokens.TitleCollapseHeightDip OrElse remWidth <= ZenleNor.Values.MediaToolbarTokens.TitleCollapseWidthDip Then Return SKRect.Empty

            Dim sideInset As Single = ResolvePinnedSideInsetPx(toolbarRect, dpi, chromeScale)
            Dim buttonAreaWidth As Single = Math.Max(0.0F, toolbarRect.Width - sideInset * 2.0F)
            ' The lane must exceed the adaptive minimum, which keeps the floor applied below
            ' within the lane width.
            If buttonAreaWidth <= ZenleNor.Values.MediaToolbarTokens.TitleAdaptiveMinWidthDip * chromeUnitPx Then Return SKRect.Empty

            Dim titleWidth As Single = Math.Min(buttonAreaWidth * ZenleNor.Values.MediaToolbarTokens.TitleWidthRatio, ZenleNor.Values.MediaToolbarTokens.TitleMaxWidthDip * chromeUnitPx)
            Dim generousTitleWidth As Single = buttonAreaWidth * 0.24F
            titleWidth = Math.Min(titleWidth, generousTitleWidth)
            titleWidth = Math.Max(ZenleNor.Values.MediaToolbarTokens.TitleAdaptiveMinWidthDip * chromeUnitPx, titleWidth)
            titleWidth = Math.Min(titleWidth, buttonAreaWidth)

            ' The vertical insets shrink on short bands; if they leave 1 px or less of height, the
            ' title is dropped.
            Dim topInset As Single = ResolveTitleVerticalInsetPx(toolbarRect, dpi, chromeScale, top:=True)
            Dim bottomInset As Single = ResolveTitleVerticalInsetPx(toolbarRect, dpi, chromeScale, top:=False)
            Dim titleHeight As Single = toolbarRect.Height - topInset - bottomInset
            If titleHeight <= 1.0F Then Return SKRect.Empty

            ' In right-to-left layouts the strip hugs the right inset; otherwise it hugs the left.
            If isRtl Then
                Return New SKRect(toolbarRect.Right - sideInset - titleWidth,
                                  toolbarRect.Top + topInset,
                                  toolbarRect.Right - sideInset,
                                  toolbarRect.Bottom - bottomInset)
            End If

            Return New SKRect(toolbarRect.Left + sideInset,
                              toolbarRect.Top + topInset,
                              toolbarRect.Left + sideInset + titleWidth,
                              toolbarRect.Bottom - bottomInset)
        End Function

        ''' <summary>
        ''' Returns the full-height lane for the command buttons. Floating bands use the fixed
        ''' floating inset and ignore the title. Pinned bands use the width-tiered inset and, when a
        ''' title exists, start one gap past its trailing edge: the right edge in left-to-right
        ''' layouts, the left edge in right-to-left ones. Returns Empty when no width is left.
        ''' </summary>
        Friend Shared Function ResolveCommandLane(toolbarRect As SKRect,
                                                  titleRect As SKRect,
                                                  dpi As Single,
                                                  isRtl As Boolean,
                                                  floating As Boolean,
                                                  Optional chromeScale As Single = 1.0F) As SKRect
            If toolbarRect.Width <= 1.0F OrElse toolbarRect.Height <= 1.0F Then Return SKRect.Empty

            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim sideInset As Single = If(floating, ZenleNor.Values.MediaToolbarTokens.FloatingSideInsetDip * chromeUnitPx, ResolvePinnedSideInsetPx(toolbarRect, dpi, chromeScale))
            Dim left As Single = toolbarRect.Left + sideInset
            Dim right As Single = toolbarRect.Right - sideInset

            If Not floating AndAlso titleRect.Width > 1.0F AndAlso titleRect.Height > 1.0F Then
                If isRtl Then
                    right = titleRect.Left - ResolveGapPx(toolbarRect, dpi, chromeScale)
                Else
                    left = titleRect.Right + ResolveGapPx(toolbarRect, dpi, chromeScale)
                End If
            End If

            If right <= left Then Return SKRect.Empty
            Return New SKRect(left, toolbarRect.Top, right, toolbarRect.Bottom)
        End Function

        ''' <summary>
        ''' Sizes a floating toolbar along the top of the stage and centers it there, inset from the
        ''' edges. The width aims at compact button sizes plus padding and may shrink to
        ''' micro-compact sizes. Returns Empty when even that does not fit, when the stage is too
        ''' short, or when there are no actions.
        ''' </summary>
        Friend Shared Function ResolveFloatingToolbarRect(stageRect As SKRect,
                                                          dpi As Single,
                                                          actionCount As Integer,
                                                          Optional groupBreakCount As Integer = 1,
                                                          Optional chromeScale As Single = 1.0F) As SKRect
            If stageRect.Width <= 1.0F OrElse stageRect.Height <= 1.0F Then Return SKRect.Empty

            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            If stageRect.Height / chromeUnitPx < ZenleNor.Values.MediaToolbarTokens.FloatingMinVisibleHeightDip Then Return SKRect.Empty

            Dim count As Integer = Math.Max(0, actionCount)
            If count = 0 Then Return SKRect.Empty

            ' The inset is capped at 8% of the stage width, so a 200 px stage allows at most 16
            ' px.
            Dim sideInset As Single = Math.Min(ZenleNor.Values.MediaToolbarTokens.FloatingInsetDip * chromeUnitPx, Math.Max(0.0F, stageRect.Width * 0.08F))
            ' The height is capped by the stage height minus both insets. The 1 px floor makes a
            ' too-short stage return Empty on the next check.
            Dim desiredHeight As Single = Math.Min(ZenleNor.Values.MediaToolbarTokens.FloatingHeightDip * chromeUnitPx, Math.Max(1.0F, stageRect.Height - sideInset * 2.0F))
            If desiredHeight <= 1.0F Then Return SKRect.Empty

            ' Uses the same clamp as the container's sizing specs: 5 actions with one break give
            ' breakCount 1 and gapCount 3, which means three plain gaps and one group gap between
            ' five buttons.
            Dim breakCount As Integer = Math.Max(0, Math.Min(Math.Max(0, count - 1), groupBreakCount))
            Dim gapCount As Integer = Math.Max(0, count - 1 - breakCount)
            Dim paddingX As Single = ZenleNor.Values.MediaToolbarTokens.FloatingSideInsetDip * chromeUnitPx
            Dim desiredWidth As Single = count * ZenleNor.Values.MediaButtonTokens.CompactSizeDip * chromeUnitPx + gapCount * ZenleNor.Values.MediaButtonTokens.CompactGapDip * chromeUnitPx + breakCount * ZenleNor.Values.MediaButtonTokens.CompactGroupGapDip * chromeUnitPx
            Dim minimumWidth As Single = count * ZenleNor.Values.MediaButtonTokens.MicroCompactSizeDip * chromeUnitPx + gapCount * ZenleNor.Values.MediaButtonTokens.MicroCompactGapDip * chromeUnitPx + breakCount * ZenleNor.Values.MediaButtonTokens.MicroCompactGroupGapDip * chromeUnitPx
            Dim availableWidth As Single = Math.Min(ZenleNor.Values.MediaToolbarTokens.FloatingMaxWidthDip * chromeUnitPx, stageRect.Width - sideInset * 2.0F)
            Dim minimumRectWidth As Single = minimumWidth + paddingX * 2.0F
            ' A half-pixel tolerance accepts room up to 0.5 px narrower than the minimum width.
            If availableWidth < minimumRectWidth - 0.5F Then Return SKRect.Empty

            Dim desiredRectWidth As Single = Math.Min(availableWidth, desiredWidth + paddingX * 2.0F)
            ' Takes the compact width when there is room, otherwise as much as fits, but never
            ' less than the minimum.
            Dim width As Single = Math.Max(minimumRectWidth, desiredRectWidth)
            If width <= 1.0F Then Return SKRect.Empty

            ' The bar is centered on the stage, then shifted to respect the left inset and then
            ' the right inset; the right-side clamp runs last and wins if both apply.
            Dim left As Single = stageRect.MidX - width / 2.0F
            left = Math.Max(left, stageRect.Left + sideInset)
            left = Math.Min(left, stageRect.Right - sideInset - width)
            Return PixelSnap.SnapRectHalf(New SKRect(left,
                                                     stageRect.Top + sideInset,
                                                     left + width,
                                                     stageRect.Top + sideInset + desiredHeight))
        End Function

        Private Shared Function ResolvePinnedSideInsetPx(toolbarRect As SKRect,
                                                         dpi As Single,
                                                         chromeScale As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim remWidth As Single = toolbarRect.Width / chromeUnitPx
            If remWidth <= ZenleNor.Values.MediaContainerTokens.MinimalChromeWidthDip Then
                Return ZenleNor.Values.MediaToolbarTokens.MinimalSideInsetDip * chromeUnitPx
            ElseIf remWidth <= ZenleNor.Values.MediaContainerTokens.CompactWidthBreakpointDip Then
                Return ZenleNor.Values.MediaToolbarTokens.CompactSideInsetDip * chromeUnitPx
            Else
                Return ZenleNor.Values.MediaToolbarTokens.SideInsetDip * chromeUnitPx
            End If
        End Function

        Private Shared Function ResolveGapPx(toolbarRect As SKRect,
                                             dpi As Single,
                                             chromeScale As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            ' Toolbars of 560 units or less get a narrower gap: 55% of the gap token, but at least
            ' 3 units (4.5 px at 1.5 px per unit).
            If toolbarRect.Width / chromeUnitPx <= 560.0F Then
                Return Math.Max(3.0F * chromeUnitPx, ZenleNor.Values.MediaToolbarTokens.GapDip * chromeUnitPx * 0.55F)
            End If

            Return ZenleNor.Values.MediaToolbarTokens.GapDip * chromeUnitPx
        End Function

        Private Shared Function ResolveTitleVerticalInsetPx(toolbarRect As SKRect,
                                                             dpi As Single,
                                                             chromeScale As Single,
                                                             top As Boolean) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim desiredInset As Single = (If(top, ZenleNor.Values.MediaToolbarTokens.TitleTopInsetDip, ZenleNor.Values.MediaToolbarTokens.TitleBottomInsetDip)) * chromeUnitPx
            ' Each inset is limited to half of the height above 24 units. A band of 24 units or
            ' less gets no inset, and a tall band gets the full token. For example, a band 40 px
            ' tall at 1 px per unit allows at most 8 px per side.
            Dim halfDiff As Single = (toolbarRect.Height - 24.0F * chromeUnitPx) * 0.5F
            Return Math.Min(desiredInset, Math.Max(0.0F, halfDiff))
        End Function

        Private Shared Function ResolveChromeUnitPx(dpi As Single,
                                                    chromeScale As Single) As Single
            Return PixelSnap.SafeDpi(dpi) * SanitizeChromeScale(chromeScale)
        End Function

        ''' <summary>
        ''' Identical to the container resolver's copy; if the two differ, the fit test and the
        ''' laid-out lane measure in different units.
        ''' </summary>
        Private Shared Function SanitizeChromeScale(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If

            Return Math.Min(1.24F, Math.Max(0.72F, value))
        End Function
    End Class
End Namespace
