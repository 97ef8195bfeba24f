Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Computes the footer's element rectangles and its visual surface from the footer rectangle, a
    ''' DPI factor and an optional chrome scale; both public methods turn design units into pixels
    ''' through ResolveChromeUnitPx, and Resolve also shrinks its sizes by ResolveScale.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaFooterLayoutResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Elements drop out by footer width in units: icon from 250, menu from 300, zoom from 380,
        ''' and the title/metadata split from 470. The menu is placed at the right edge before the
        ''' zoom badge is placed to its left. The info line takes what remains and is dropped at 64
        ''' units or less.
        ''' </summary>
        Friend Shared Function Resolve(footerRect As SKRect,
                                       dpi As Single,
                                       Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaFooterLayoutPlan
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            ' Every element starts empty, so each early return hands back a plan whose unplaced
            ' elements stay empty, and callers can skip any element with an empty rect.
            Dim plan As DRAVOLIOMediaFooterLayoutPlan = New DRAVOLIOMediaFooterLayoutPlan() With {
                .IconChip = SKRect.Empty,
                .IconGlyph = SKRect.Empty,
                .ZoomBadge = SKRect.Empty,
                .MenuButton = SKRect.Empty,
                .MenuGlyph = SKRect.Empty,
                .MenuSeparator = SKRect.Empty,
                .InfoLine = SKRect.Empty,
                .TitleText = SKRect.Empty,
                .MetadataText = SKRect.Empty
            }

            ' A footer one pixel or less across either axis gets an all-empty plan.
            If footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return plan

            ' Footer width in design units rather than pixels, so the visibility thresholds below
            ' behave the same at any DPI. Example: 600 px at 2 px per unit gives 300 units.
            Dim widthRem As Single = footerRect.Width / chromeUnitPx
            Dim layoutScale As Single = ResolveScale(footerRect, dpi, chromeScale)
            ' Example with 1 px per unit, a 300 px footer and scale 0.78: min(15.6, max(4, 21)) =
            ' 15.6 px padding.
            Dim pad As Single = Math.Min(ZenleNor.Values.MediaFooterTokens.SideInsetDip * chromeUnitPx * layoutScale, Math.Max(4.0F * chromeUnitPx, footerRect.Width * 0.07F))
            ' textLeft and textRight bound a band that shrinks as elements are placed: the icon
            ' pushes the left edge right, and the menu and zoom badge pull the right edge left.
            Dim textLeft As Single = footerRect.Left + pad
            Dim textRight As Single = footerRect.Right - pad
            Dim showIcon As Boolean = widthRem >= ZenleNor.Values.MediaFooterTokens.IconVisibleWidthDip
            Dim showMenu As Boolean = widthRem >= ZenleNor.Values.MediaFooterTokens.MenuVisibleWidthDip
            Dim showZoom As Boolean = widthRem >= ZenleNor.Values.MediaFooterTokens.ZoomBadgeVisibleWidthDip

            If showIcon Then
                ' The chip stays within the footer height minus 8 units.
                Dim chipSize As Single = Math.Min(ZenleNor.Values.MediaFooterTokens.IconChipSizeDip * chromeUnitPx * layoutScale, Math.Max(1.0F, footerRect.Height - 8.0F * chromeUnitPx))
                ' A chip of a pixel or less is skipped and textLeft is left at the padding.
                If chipSize > 1.0F Then
                    plan.IconChip = PixelSnap.SnapRectHalf(New SKRect(textLeft, footerRect.MidY - chipSize / 2.0F,
                                                                      textLeft + chipSize, footerRect.MidY + chipSize / 2.0F))
                    ' The glyph inset never falls below 3 units, even when layoutScale shrinks the
                    ' token inset.
                    Dim glyphInset As Single = Math.Max(3.0F * chromeUnitPx, ZenleNor.Values.MediaFooterTokens.IconInsetDip * chromeUnitPx * layoutScale)
                    plan.IconGlyph = PixelSnap.InsetAll(plan.IconChip, glyphInset)
                    textLeft = plan.IconChip.Right + ZenleNor.Values.MediaFooterTokens.TextGapDip * chromeUnitPx * layoutScale
                End If
            End If

            If showMenu Then
                ' The button is at most 18% of the footer width and 6 units shorter than the
                ' footer, then right-aligned to textRight and centred vertically.
                Dim buttonWidth As Single = Math.Min(ZenleNor.Values.MediaFooterTokens.MenuButtonWidthDip * chromeUnitPx * layoutScale, Math.Max(1.0F, footerRect.Width * 0.18F))
                Dim buttonHeight As Single = Math.Min(ZenleNor.Values.MediaFooterTokens.MenuButtonHeightDip * chromeUnitPx * layoutScale, Math.Max(1.0F, footerRect.Height - 6.0F * chromeUnitPx))
                If buttonWidth > 1.0F AndAlso buttonHeight > 1.0F Then
                    plan.MenuButton = PixelSnap.SnapRectHalf(New SKRect(textRight - buttonWidth, footerRect.MidY - buttonHeight / 2.0F,
                                                                        textRight, footerRect.MidY + buttonHeight / 2.0F))
                    ' The glyph is capped at 58% of the snapped button height and centred on the
                    ' button.
                    Dim glyphSize As Single = Math.Min(ZenleNor.Values.MediaFooterTokens.MenuGlyphSizeDip * chromeUnitPx * layoutScale, Math.Max(1.0F, plan.MenuButton.Height * 0.58F))
                    plan.MenuGlyph = PixelSnap.SnapRectHalf(New SKRect(plan.MenuButton.MidX - glyphSize / 2.0F, plan.MenuButton.MidY - glyphSize / 2.0F,
                                                                       plan.MenuButton.MidX + glyphSize / 2.0F, plan.MenuButton.MidY + glyphSize / 2.0F))
                    ' From here the zoom badge and the info line must end at the button's left
                    ' edge.
                    textRight = plan.MenuButton.Left
                    ' A zero-width vertical line on the menu button's left edge, inset 12 scaled
                    ' units from the top and bottom.
                    plan.MenuSeparator = New SKRect(textRight, footerRect.Top + ZenleNor.Values.MediaFooterTokens.SeparatorInsetDip * chromeUnitPx * layoutScale,
                                                    textRight, footerRect.Bottom - ZenleNor.Values.MediaFooterTokens.SeparatorInsetDip * chromeUnitPx * layoutScale)
                End If
            End If

            If showZoom Then
                ' The badge width is capped at 24% of the footer width.
                Dim zoomWidth As Single = Math.Min(ZenleNor.Values.MediaFooterTokens.ZoomBadgeWidthDip * chromeUnitPx * layoutScale, Math.Max(1.0F, footerRect.Width * 0.24F))
                Dim zoomHeight As Single = Math.Min(ZenleNor.Values.MediaFooterTokens.ZoomBadgeHeightDip * chromeUnitPx * layoutScale, Math.Max(1.0F, footerRect.Height - 8.0F * chromeUnitPx))
                ' The gap separates the badge from whatever is to its right: the menu button, or
                ' the right padding when the menu is hidden.
                Dim gap As Single = ZenleNor.Values.MediaFooterTokens.ZoomBadgeToMenuGapDip * chromeUnitPx * layoutScale
                ' The badge is placed only if it still leaves room after textLeft.
                If zoomWidth > 1.0F AndAlso zoomHeight > 1.0F AndAlso textRight - gap - zoomWidth > textLeft Then
                    plan.ZoomBadge = PixelSnap.SnapRectHalf(New SKRect(textRight - gap - zoomWidth, footerRect.MidY - zoomHeight / 2.0F,
                                                                       textRight - gap, footerRect.MidY + zoomHeight / 2.0F))
                    ' The info line now ends at the badge's left edge.
                    textRight = plan.ZoomBadge.Left
                End If
            End If

            ' A scaled text gap is kept between the info line and the nearest element on its
            ' right.
            Dim infoRight As Single = textRight - ZenleNor.Values.MediaFooterTokens.TextGapDip * chromeUnitPx * layoutScale
            ' If the band left over is no wider than the minimum text width, the info line, title
            ' and metadata stay empty; the minimum is in plain units and is not shrunk by
            ' layoutScale.
            If infoRight <= textLeft + ZenleNor.Values.MediaFooterTokens.MinimumTextWidthDip * chromeUnitPx Then Return plan

            ' The info line is no taller than the footer minus 6 units and is centred vertically.
            Dim infoHeight As Single = Math.Min(ZenleNor.Values.MediaFooterTokens.InfoLineHeightDip * chromeUnitPx * layoutScale, Math.Max(1.0F, footerRect.Height - 6.0F * chromeUnitPx))
            plan.InfoLine = PixelSnap.SnapRectHalf(New SKRect(textLeft, footerRect.MidY - infoHeight / 2.0F,
                                                              infoRight, footerRect.MidY + infoHeight / 2.0F))
            ' The title takes 34% to 42% of the info line and at least 96 scaled units; metadata
            ' starts 12 scaled units after it. Example: a 400 px line at scale 1 gives a 136 px
            ' title.
            If widthRem >= ZenleNor.Values.MediaFooterTokens.MetadataVisibleWidthDip AndAlso plan.InfoLine.Width >= 190.0F * chromeUnitPx Then
                Dim titleWidth As Single = Math.Min(plan.InfoLine.Width * ZenleNor.Values.MediaFooterTokens.TitleMaxWidthRatio, Math.Max(ZenleNor.Values.MediaFooterTokens.TitleMinWidthDip * chromeUnitPx * layoutScale,
                                                                                             plan.InfoLine.Width * 0.34F))
                ' The scaled minimum title width can exceed a short info line, so the title is
                ' held to the line's width.
                titleWidth = Math.Min(titleWidth, plan.InfoLine.Width)
                Dim metadataLeft As Single = plan.InfoLine.Left + titleWidth
                plan.TitleText = New SKRect(plan.InfoLine.Left, plan.InfoLine.Top,
                                            metadataLeft, plan.InfoLine.Bottom)
                ' The metadata's left edge is held at the line's right edge, so a title that fills
                ' the line leaves a zero-width metadata rect rather than an inverted one.
                plan.MetadataText = New SKRect(Math.Min(plan.InfoLine.Right, metadataLeft + ZenleNor.Values.MediaFooterTokens.MetadataGapDip * chromeUnitPx * layoutScale),
                                               plan.InfoLine.Top,
                                               plan.InfoLine.Right,
                                               plan.InfoLine.Bottom)
            Else
                ' Below the metadata threshold, or on a line under 190 units, the title takes the
                ' whole info line.
                plan.TitleText = plan.InfoLine
                plan.MetadataText = SKRect.Empty
            End If

            Return plan
        End Function

        ''' <summary>
        ''' Returns the footer rectangle, possibly raised toward the content above it but never
        ''' above the preview frame's top.
        ''' </summary>
        Friend Shared Function ResolveVisualSurfaceRect(footerRect As SKRect,
                                                        previewFrameRect As SKRect,
                                                        contentRect As SKRect,
                                                        dpi As Single,
                                                        Optional chromeScale As Single = 1.0F) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim visualRect As SKRect = footerRect

            ' Degenerate content or footer rectangles leave the footer rectangle unchanged.
            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then Return visualRect
            If footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return visualRect

            ' The vertical gap between the bottom of the content and the top of the footer; half a
            ' pixel or less counts as touching or overlapping.
            Dim armGap As Single = footerRect.Top - contentRect.Bottom
            If armGap <= 0.5F Then Return visualRect

            Dim safeAisleGap As Single = Math.Max(0.0F, 0.0F * chromeUnitPx)
            If armGap > safeAisleGap Then Return visualRect

            Dim toolbarBottomLimit As Single = previewFrameRect.Top
            ' Raising Top by the gap makes the surface meet the content's bottom edge, and the
            ' preview frame's top is the highest it may reach.
            visualRect.Top = Math.Max(toolbarBottomLimit, footerRect.Top - armGap)
            Return visualRect
        End Function

        ''' <summary>
        ''' Takes the smaller of height over 72 units and width over 560 units. The width ratio is
        ''' held to 0.78 through 1, and the result is capped at 1 and floored at 0.72. Example with
        ''' 1 px per unit: a footer 50 px high and 400 px wide scores 0.69 and is raised to 0.72.
        ''' </summary>
        Private Shared Function ResolveScale(footerRect As SKRect,
                                             dpi As Single,
                                             chromeScale As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            ' The divisor is held at 1 or more, so a zero height token cannot divide by zero.
            Dim heightScale As Single = footerRect.Height / Math.Max(1.0F, ZenleNor.Values.MediaFooterTokens.HeightDip * chromeUnitPx)
            ' Example with 1 px per unit: a 280 px footer gives 0.5, raised to 0.78; a 700 px
            ' footer gives 1.25, lowered to 1.
            Dim widthScale As Single = Math.Min(1.0F, Math.Max(0.78F, footerRect.Width / (560.0F * chromeUnitPx)))
            Dim scale As Single = Math.Min(1.0F, Math.Min(heightScale, widthScale))
            ' A zero or negative footer height makes heightScale zero or below; that case, like
            ' NaN or infinity, falls back to 1 instead of 0.72.
            If Single.IsNaN(scale) OrElse Single.IsInfinity(scale) OrElse scale <= 0.0F Then scale = 1.0F
            Return Math.Max(0.72F, scale)
        End Function

        ''' <summary>
        ''' Pixels per design unit. Example: a DPI factor of 1.5 with chrome scale 1 gives 1.5 px
        ''' per unit, and chrome scale 2 is clamped so it gives 1.5 × 1.24 = 1.86.
        ''' </summary>
        Private Shared Function ResolveChromeUnitPx(dpi As Single,
                                                    chromeScale As Single) As Single
            Return PixelSnap.SafeDpi(dpi) * SanitizeChromeScale(chromeScale)
        End Function

        ''' <summary>
        ''' NaN, infinite, zero or negative scales become 1; the rest are clamped to 0.72 through
        ''' 1.24, so 0.5 becomes 0.72.
        ''' </summary>
        Private Shared Function SanitizeChromeScale(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If

            Return Math.Min(1.24F, Math.Max(0.72F, value))
        End Function
    End Class

    ''' <summary>
    ''' The constructor turns Nothing into empty strings, so readers never see a null title or
    ''' metadata.
    ''' </summary>
    Friend Structure DRAVOLIOMediaFooterMetadata
        ''' <summary>
        ''' A default instance of the structure skips the constructor, so both fields are Nothing
        ''' until it is called.
        ''' </summary>
        Friend TitleText As String
        Friend MetadataText As String

        Friend Sub New(titleText As String, metadataText As String)
            Me.TitleText = If(titleText, String.Empty)
            Me.MetadataText = If(metadataText, String.Empty)
        End Sub
    End Structure
End Namespace
