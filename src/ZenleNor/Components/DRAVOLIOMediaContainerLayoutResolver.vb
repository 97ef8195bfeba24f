' Turns a container's bounds, a dpi value and a chrome scale into a
' DRAVOLIOMediaContainerLayoutPlan of rectangles: surface, an optional pinned toolbar, preview
' frame, stage, viewport, an optional footer, and a floating toolbar when no toolbar is pinned.
' Resolve fixes the order of work. The pinned toolbar height is settled first because the footer
' budget subtracts it. The toolbar bottom then sets where the preview frame starts, the frame is
' inset by one stroke to get the content area, the footer is cut from the content's bottom, and
' the stage fills what remains. Chrome sizes are tokens in units multiplied by one chrome unit,
' which is the sanitized dpi times a scale clamped to 0.72–1.24. Size tiers come from dividing the
' surface by that unit.
Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Resolves the fixed media container chrome regions for every supported size from compact to fullscreen.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaContainerLayoutResolver

        ''' <summary>
        ''' Only shared functions are exposed; the private constructor blocks instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the whole plan in one pass. toolbarChromeAllowed permits any toolbar, and
        ''' reserveToolbarChrome asks for the pinned band, which is granted only if the buttons fit.
        ''' Every region except Surface starts as Empty, so an early exit or a skipped step leaves
        ''' that region Empty rather than stale.
        ''' </summary>
        Friend Shared Function Resolve(bounds As SKRect,
                                       dpi As Single,
                                       toolbarChromeAllowed As Boolean,
                                       reserveToolbarChrome As Boolean,
                                       showFooter As Boolean,
                                       toolbarActionCount As Integer,
                                       Optional toolbarGroupBreakCount As Integer = 1,
                                       Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaContainerLayoutPlan
            dpi = PixelSnap.SafeDpi(dpi)
            ' The scale is forced into 0.72–1.24, or to 1.0 when invalid, before any unit math, so
            ' a NaN or non-positive scale cannot reach the rectangles.
            Dim sanitizedScale As Single = SanitizeChromeScale(chromeScale)
            ' Pixels per chrome unit. For example, a sanitized dpi of 1.5 with chromeScale 2.0
            ' clamps the scale to 1.24 and gives 1.86 px per unit.
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, sanitizedScale)
            ' All later edges are derived from this snapped rectangle, not from the raw bounds.
            Dim surface As SKRect = PixelSnap.SnapRectHalf(bounds)
            Dim plan As DRAVOLIOMediaContainerLayoutPlan = New DRAVOLIOMediaContainerLayoutPlan() With {
                .Surface = surface,
                .PreviewFrame = SKRect.Empty,
                .Toolbar = SKRect.Empty,
                .Stage = SKRect.Empty,
                .Viewport = SKRect.Empty,
                .Footer = SKRect.Empty,
                .ToolbarFloating = False
            }

            ' A surface of 1 px or less in either dimension returns the plan with only Surface set
            ' and ToolbarFloating False.
            If surface.Width <= 1.0F OrElse surface.Height <= 1.0F Then
                Return plan
            End If

            ' Equivalent to toolbarChromeAllowed AndAlso reserveToolbarChrome; pinning needs both.
            Dim pinnedToolbar As Boolean = If(toolbarChromeAllowed, reserveToolbarChrome, False)
            Dim toolbarHeightPx As Single = If(pinnedToolbar,
                                               ResolvePinnedToolbarHeightPx(surface, dpi, sanitizedScale, toolbarActionCount, toolbarGroupBreakCount),
                                               0.0F)
            ' A height of 0 means the buttons did not fit or the surface is too small. The pin
            ' request is then dropped, and the floating branch at the end takes over if toolbars
            ' are allowed.
            If toolbarHeightPx <= 1.0F Then
                pinnedToolbar = False
            End If
            ' The footer budget is the surface minus the toolbar height, so this step must follow
            ' the toolbar step. The result is capped again below against the real content area.
            Dim footerHeightPx As Single = ResolveFooterHeightPx(surface, dpi, sanitizedScale, showFooter, toolbarHeightPx)
            Dim chromeTop As Single = surface.Top
            If pinnedToolbar Then
                ' The band spans the full surface width from the top edge and is clipped to the
                ' surface bottom.
                plan.Toolbar = PixelSnap.SnapRectHalf(New SKRect(surface.Left, surface.Top,
                                                                 surface.Right, Math.Min(surface.Bottom, surface.Top + toolbarHeightPx)))
                plan.ToolbarFloating = False
                ' The preview frame starts below the snapped toolbar bottom, so its top gap is
                ' measured from the edge actually drawn.
                chromeTop = plan.Toolbar.Bottom
            End If

            ' Without a pinned toolbar, chromeTop stays at surface.Top, and the frame then uses
            ' its side inset as its top inset.
            Dim previewFrame As SKRect = ResolvePreviewFrameRect(surface, dpi, sanitizedScale, chromeTop)
            Dim previewContent As SKRect = ResolvePreviewContentRect(previewFrame, dpi, sanitizedScale)

            plan.PreviewFrame = previewFrame

            ' A footer is placed only when the content is taller than the emergency preview
            ' reserve, and it is capped so that reserve stays above it. Example: with a 200 px
            ' reserve and content from 100 to 400 (300 tall), a 120 px footer is cut to 100,
            ' footerTop = max(100, 400 - 100) = 300, and the stage keeps 100..300.
            If footerHeightPx > 1.0F AndAlso previewContent.Height > ZenleNor.Values.MediaContainerTokens.EmergencyPreviewHeightDip * chromeUnitPx Then
                Dim footerTop As Single = Math.Max(previewContent.Top,
                                                   previewContent.Bottom - Math.Min(footerHeightPx,
                                                                                    Math.Max(0.0F, previewContent.Height - ZenleNor.Values.MediaContainerTokens.EmergencyPreviewHeightDip * chromeUnitPx)))
                ' A footer of 1 px or less is skipped.
                If previewContent.Bottom - footerTop > 1.0F Then
                    plan.Footer = PixelSnap.SnapRectHalf(New SKRect(previewContent.Left, footerTop,
                                                                    previewContent.Right, previewContent.Bottom))
                End If
            End If

            Dim stageTop As Single = previewContent.Top
            ' An unset footer is SKRect.Empty, so the size test falls through to the content
            ' bottom; with a footer, the stage ends at the footer's top edge.
            Dim stageBottom As Single = If(plan.Footer.Width > 1.0F AndAlso plan.Footer.Height > 1.0F,
                                           plan.Footer.Top,
                                           previewContent.Bottom)
            ' Keeps the stage from inverting; in that case it has zero height.
            If stageBottom < stageTop Then
                stageBottom = stageTop
            End If

            plan.Stage = PixelSnap.SnapRectHalf(New SKRect(previewContent.Left, stageTop,
                                                           previewContent.Right, stageBottom))
            ' The viewport resolver takes dpi only, so the viewport inset does not follow
            ' chromeScale.
            plan.Viewport = DRAVOLIOMediaViewportLayoutResolver.ResolveViewportRect(plan.Stage, dpi)
            ' This branch is also reached when pinning was requested but refused, so an allowed
            ' toolbar ends up either pinned or floating at the stage top. The floating rectangle
            ' can still be Empty when the stage is too small.
            If toolbarChromeAllowed AndAlso Not pinnedToolbar Then
                plan.ToolbarFloating = True
                plan.Toolbar = DRAVOLIOMediaToolbarLayoutResolver.ResolveFloatingToolbarRect(plan.Stage,
                                                                                        dpi,
                                                                                        toolbarActionCount,
                                                                                        toolbarGroupBreakCount,
                                                                                        sanitizedScale)
            End If

            Return plan
        End Function

        ''' <summary>
        ''' Returns the pinned band height in pixels, or 0 when no band should be pinned. The size
        ''' tier comes from the surface measured in units. The tier's height is then tested with
        ''' CanFitAll against the lane between the side insets, and the minimal pinned height is
        ''' tried before giving up.
        ''' </summary>
        Private Shared Function ResolvePinnedToolbarHeightPx(surface As SKRect,
                                                             dpi As Single,
                                                             chromeScale As Single,
                                                             toolbarActionCount As Integer,
                                                             toolbarGroupBreakCount As Integer) As Single
            If surface.Width <= 1.0F OrElse surface.Height <= 1.0F Then Return 0.0F

            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim remWidth As Single = surface.Width / chromeUnitPx
            Dim remHeight As Single = surface.Height / chromeUnitPx
            ' Surfaces narrower or shorter than the minimal chrome size get no pinned band.
            If remWidth < ZenleNor.Values.MediaContainerTokens.MinimalChromeWidthDip OrElse remHeight < ZenleNor.Values.MediaContainerTokens.MinimalChromeHeightDip Then Return 0.0F

            Dim desiredToolbarHeight As Single
            ' Both dimensions must reach a tier's breakpoints (>= with AndAlso); otherwise the
            ' next smaller tier is tried, ending at the compact height.
            If remWidth >= ZenleNor.Values.MediaContainerTokens.DenseWidthBreakpointDip AndAlso remHeight >= ZenleNor.Values.MediaContainerTokens.DenseHeightBreakpointDip Then
                desiredToolbarHeight = ZenleNor.Values.MediaToolbarTokens.HeightDip
            ElseIf remWidth >= ZenleNor.Values.MediaContainerTokens.CompactWidthBreakpointDip AndAlso remHeight >= ZenleNor.Values.MediaContainerTokens.CompactHeightBreakpointDip Then
                desiredToolbarHeight = ZenleNor.Values.MediaToolbarTokens.DenseHeightDip
            Else
                desiredToolbarHeight = ZenleNor.Values.MediaToolbarTokens.CompactHeightDip
            End If

            ' The fit test uses specs with empty labels and no glyph, so only the button count and
            ' grouping affect it. With no actions there is no band.
            Dim specs As DRAVOLIOMediaButtonSpec() = CreateSizingSpecs(toolbarActionCount, toolbarGroupBreakCount)
            If specs.Length = 0 Then Return 0.0F

            Dim sideInsetPx As Single = ResolvePinnedToolbarSideInsetPx(surface, dpi, chromeScale)
            ' The button area is the surface width minus the side inset on both sides, floored at
            ' 0.
            Dim buttonAreaWidth As Single = Math.Max(0.0F, surface.Width - sideInsetPx * 2.0F)
            Dim toolbarHeight As Single = desiredToolbarHeight * chromeUnitPx
            If Not DRAVOLIOMediaButtonStripLayoutResolver.CanFitAll(specs,
                                                               buttonAreaWidth,
                                                               toolbarHeight,
                                                               dpi,
                                                               False,
                                                               chromeScale) Then
                ' Second attempt at the minimal pinned height. If the buttons still do not fit,
                ' pinning is refused and Resolve falls back to floating.
                toolbarHeight = ZenleNor.Values.MediaToolbarTokens.MinimalPinnedHeightDip * chromeUnitPx
                If Not DRAVOLIOMediaButtonStripLayoutResolver.CanFitAll(specs,
                                                                   buttonAreaWidth,
                                                                   toolbarHeight,
                                                                   dpi,
                                                                   False,
                                                                   chromeScale) Then
                    Return 0.0F
                End If
            End If

            Const minimumVisualSurfaceHeightUnits As Single = ZenleNor.Values.MediaContainerTokens.MinimalPreviewHeightDip
            ' The cap keeps the minimal preview height below the band but never drops under the
            ' minimal pinned height, so on a short surface the band keeps its minimum rather than
            ' shrinking further.
            Dim maxToolbarHeight As Single = Math.Max(ZenleNor.Values.MediaToolbarTokens.MinimalPinnedHeightDip * chromeUnitPx,
                                                      surface.Height - minimumVisualSurfaceHeightUnits * chromeUnitPx)
            toolbarHeight = Math.Min(toolbarHeight, maxToolbarHeight)
            ' A height below the minimal pinned height is refused; the final Max keeps any
            ' accepted result at 1 px or more.
            If toolbarHeight < ZenleNor.Values.MediaToolbarTokens.MinimalPinnedHeightDip * chromeUnitPx Then Return 0.0F
            Return Math.Max(1.0F, toolbarHeight)
        End Function

        ''' <summary>
        ''' Returns the footer height in pixels, or 0 when the footer is disabled, hidden or
        ''' squeezed out. The tiers follow the toolbar's (&gt;= on both axes) with an extra minimal
        ''' tier. The result is capped so the surface minus the toolbar keeps the emergency preview
        ''' height.
        ''' </summary>
        Private Shared Function ResolveFooterHeightPx(surface As SKRect,
                                                      dpi As Single,
                                                      chromeScale As Single,
                                                      showFooter As Boolean,
                                                      toolbarHeightPx As Single) As Single
            If Not showFooter Then Return 0.0F
            If surface.Width <= 1.0F OrElse surface.Height <= 1.0F Then Return 0.0F

            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim remWidth As Single = surface.Width / chromeUnitPx
            Dim remHeight As Single = surface.Height / chromeUnitPx
            ' Below either hide threshold the footer is dropped before any tier is chosen.
            If remWidth < ZenleNor.Values.MediaFooterTokens.HideWidthThresholdDip OrElse remHeight < ZenleNor.Values.MediaFooterTokens.HideHeightThresholdDip Then Return 0.0F

            Dim desiredFooterHeight As Single
            If remWidth >= ZenleNor.Values.MediaContainerTokens.DenseWidthBreakpointDip AndAlso remHeight >= ZenleNor.Values.MediaContainerTokens.DenseHeightBreakpointDip Then
                desiredFooterHeight = ZenleNor.Values.MediaFooterTokens.HeightDip
            ElseIf remWidth >= ZenleNor.Values.MediaContainerTokens.CompactWidthBreakpointDip AndAlso remHeight >= ZenleNor.Values.MediaContainerTokens.CompactHeightBreakpointDip Then
                desiredFooterHeight = ZenleNor.Values.MediaFooterTokens.DenseHeightDip
            ElseIf remWidth >= ZenleNor.Values.MediaContainerTokens.MinimalChromeWidthDip AndAlso remHeight >= ZenleNor.Values.MediaContainerTokens.MinimalChromeHeightDip Then
                desiredFooterHeight = ZenleNor.Values.MediaFooterTokens.CompactHeightDip
            Else
                desiredFooterHeight = ZenleNor.Values.MediaFooterTokens.MinimalHeightDip
            End If

            Dim footerHeight As Single = desiredFooterHeight * chromeUnitPx
            ' toolbarHeightPx is 0 when no band is pinned, so the whole surface height becomes the
            ' budget.
            Dim availableHeight As Single = surface.Height - toolbarHeightPx
            Const minimumVisualSurfaceHeightUnits As Single = ZenleNor.Values.MediaContainerTokens.EmergencyPreviewHeightDip
            Dim maxFooterHeight As Single = Math.Max(0.0F,
                                                     availableHeight - minimumVisualSurfaceHeightUnits * chromeUnitPx)
            footerHeight = Math.Min(footerHeight, maxFooterHeight)
            ' A footer squeezed below its minimal height is dropped rather than drawn thinner.
            If footerHeight < ZenleNor.Values.MediaFooterTokens.MinimalHeightDip * chromeUnitPx Then Return 0.0F
            Return footerHeight
        End Function

        ''' <summary>
        ''' Builds specs numbered 1..count, where each of the last breakCount buttons opens a new
        ''' group. Example: 5 actions with groupBreakCount 1 give breakCount 1 and groupStartIndex
        ''' 4, so buttons 1–4 are group 0 and button 5 is group 1. With groupBreakCount 2, button 4
        ''' is group 1 and button 5 is group 2.
        ''' </summary>
        Private Shared Function CreateSizingSpecs(actionCount As Integer, groupBreakCount As Integer) As DRAVOLIOMediaButtonSpec()
            Dim count As Integer = Math.Max(0, actionCount)
            If count = 0 Then Return Array.Empty(Of DRAVOLIOMediaButtonSpec)()

            ' breakCount is clamped to 0..count-1, so a single action never gets a break and a
            ' negative request means no breaks.
            Dim breakCount As Integer = Math.Max(0, Math.Min(Math.Max(0, count - 1), groupBreakCount))
            Dim specs(0 To count - 1) As DRAVOLIOMediaButtonSpec
            Dim groupIndex As Integer = 0
            Dim groupStartIndex As Integer = count - breakCount
            For i As Integer = 0 To count - 1
                If i > 0 AndAlso i >= groupStartIndex Then groupIndex += 1
                specs(i) = New DRAVOLIOMediaButtonSpec(i + 1,
                                                  String.Empty,
                                                  groupIndex,
                                                  DRAVOLIOMediaButtonGlyphKind.None)
            Next

            Return specs
        End Function

        ''' <summary>
        ''' Uses the same thresholds as DRAVOLIOMediaToolbarLayoutResolver.ResolvePinnedSideInsetPx.
        ''' The fit test here and the lane laid out there must measure the same width, so change
        ''' both together.
        ''' </summary>
        Private Shared Function ResolvePinnedToolbarSideInsetPx(surface As SKRect,
                                                                dpi As Single,
                                                                chromeScale As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim remWidth As Single = surface.Width / chromeUnitPx
            ' The test is on width only and inclusive (<=), so a width exactly at a breakpoint
            ' takes the smaller inset.
            If remWidth <= ZenleNor.Values.MediaContainerTokens.MinimalChromeWidthDip Then
                Return ZenleNor.Values.MediaToolbarTokens.MinimalSideInsetDip * chromeUnitPx
            ElseIf remWidth <= ZenleNor.Values.MediaContainerTokens.CompactWidthBreakpointDip Then
                Return ZenleNor.Values.MediaToolbarTokens.CompactSideInsetDip * chromeUnitPx
            Else
                Return ZenleNor.Values.MediaToolbarTokens.SideInsetDip * chromeUnitPx
            End If
        End Function

        ''' <summary>
        ''' Insets the surface by tiered side and bottom insets. The top inset equals the side inset
        ''' or, with a pinned toolbar, the distance down to reservedToolbarBottom plus the tiered
        ''' gap after it.
        ''' </summary>
        Private Shared Function ResolvePreviewFrameRect(surface As SKRect,
                                                        dpi As Single,
                                                        chromeScale As Single,
                                                        reservedToolbarBottom As Single) As SKRect
            If surface.Width <= 1.0F OrElse surface.Height <= 1.0F Then Return SKRect.Empty

            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim sideInsetDip As Single = ResolvePreviewSideInsetDip(surface, dpi, chromeScale)
            Dim bottomInsetDip As Single = ResolvePreviewBottomInsetDip(surface, dpi, chromeScale)
            Dim topGapAfterToolbarDip As Single = ResolvePreviewTopGapAfterToolbarDip(surface, dpi, chromeScale)
            Dim sideInsetPx As Single = Math.Max(0.0F, sideInsetDip * chromeUnitPx)
            Dim bottomInsetPx As Single = Math.Max(0.0F, bottomInsetDip * chromeUnitPx)
            Dim topInsetPx As Single = sideInsetPx
            ' A toolbar bottom within half a pixel of surface.Top counts as no toolbar.
            If reservedToolbarBottom > surface.Top + 0.5F Then
                topInsetPx = reservedToolbarBottom - surface.Top + topGapAfterToolbarDip * chromeUnitPx
            End If

            Dim frame As New SKRect(surface.Left + sideInsetPx,
                                    surface.Top + topInsetPx,
                                    surface.Right - sideInsetPx,
                                    surface.Bottom - bottomInsetPx)
            ' If the toolbar leaves no room, the frame is rebuilt with the toolbar-free top inset,
            ' so it then begins under the toolbar band.
            If frame.Width <= 1.0F OrElse frame.Height <= 1.0F Then
                frame = New SKRect(surface.Left + sideInsetPx,
                                   surface.Top + sideInsetPx,
                                   surface.Right - sideInsetPx,
                                   surface.Bottom - bottomInsetPx)
            End If
            ' Last resort: the whole surface, already snapped by Resolve, becomes the frame.
            If frame.Width <= 1.0F OrElse frame.Height <= 1.0F Then Return surface
            Return PixelSnap.SnapRectHalf(frame)
        End Function

        ''' <summary>
        ''' The content is the frame minus a one-unit stroke on every side, snapped with SnapRect;
        ''' at 1.86 px per unit, each edge moves in 1.86 px before snapping. If that leaves 1 px or
        ''' less, the unshrunk frame is returned.
        ''' </summary>
        Private Shared Function ResolvePreviewContentRect(previewFrame As SKRect,
                                                          dpi As Single,
                                                          chromeScale As Single) As SKRect
            If previewFrame.Width <= 1.0F OrElse previewFrame.Height <= 1.0F Then Return SKRect.Empty

            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim frameStrokePx As Single = Math.Max(0.0F, 1.0F * chromeUnitPx)
            Dim content As SKRect = PixelSnap.InsetAll(previewFrame, frameStrokePx)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return previewFrame
            Return PixelSnap.SnapRect(content, dpi)
        End Function

        ''' <summary>
        ''' Returns units, not pixels. Any dimension at or below a breakpoint (&lt;= with OrElse)
        ''' drops to the smaller tier. This differs from the toolbar and footer height tiers, which
        ''' need both dimensions at or above a breakpoint.
        ''' </summary>
        Private Shared Function ResolvePreviewSideInsetDip(surface As SKRect,
                                                           dpi As Single,
                                                           chromeScale As Single) As Single
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim remWidth As Single = surface.Width / chromeUnitPx
            Dim remHeight As Single = surface.Height / chromeUnitPx
            If remWidth <= ZenleNor.Values.MediaContainerTokens.MinimalChromeWidthDip OrElse remHeight <= ZenleNor.Values.MediaContainerTokens.MinimalChromeHeightDip Then
                Return ZenleNor.Values.MediaContainerTokens.EmergencyPreviewFrameInsetDip
            ElseIf remWidth <= ZenleNor.Values.MediaContainerTokens.CompactWidthBreakpointDip OrElse remHeight <= ZenleNor.Values.MediaContainerTokens.CompactHeightBreakpointDip Then
                Return ZenleNor.Values.MediaContainerTokens.CompactPreviewFrameInsetDip
            ElseIf remWidth <= ZenleNor.Values.MediaContainerTokens.DenseWidthBreakpointDip OrElse remHeight <= ZenleNor.Values.MediaContainerTokens.DenseHeightBreakpointDip Then
                Return ZenleNor.Values.MediaContainerTokens.DensePreviewFrameInsetDip
            Else
                Return ZenleNor.Values.MediaContainerTokens.PreviewFrameInsetDip
            End If
        End Function

        ''' <summary>
        ''' Uses the same breakpoints and tests as ResolvePreviewSideInsetDip, so the side and
        ''' bottom insets always switch tier together.
        ''' </summary>
        Private Shared Function ResolvePreviewBottomInsetDip(surface As SKRect,
                                                             dpi As Single,
                                                             chromeScale As Single) As Single
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim remWidth As Single = surface.Width / chromeUnitPx
            Dim remHeight As Single = surface.Height / chromeUnitPx
            If remWidth <= ZenleNor.Values.MediaContainerTokens.MinimalChromeWidthDip OrElse remHeight <= ZenleNor.Values.MediaContainerTokens.MinimalChromeHeightDip Then
                Return ZenleNor.Values.MediaContainerTokens.EmergencyPreviewFrameBottomInsetDip
            ElseIf remWidth <= ZenleNor.Values.MediaContainerTokens.CompactWidthBreakpointDip OrElse remHeight <= ZenleNor.Values.MediaContainerTokens.CompactHeightBreakpointDip Then
                Return ZenleNor.Values.MediaContainerTokens.CompactPreviewFrameBottomInsetDip
            ElseIf remWidth <= ZenleNor.Values.MediaContainerTokens.DenseWidthBreakpointDip OrElse remHeight <= ZenleNor.Values.MediaContainerTokens.DenseHeightBreakpointDip Then
                Return ZenleNor.Values.MediaContainerTokens.DensePreviewFrameBottomInsetDip
            Else
                Return ZenleNor.Values.MediaContainerTokens.PreviewFrameBottomInsetDip
            End If
        End Function

        ''' <summary>
        ''' Shares the same tier tests as the side and bottom insets. ResolvePreviewFrameRect uses
        ''' this gap only when a pinned toolbar sits above the frame.
        ''' </summary>
        Private Shared Function ResolvePreviewTopGapAfterToolbarDip(surface As SKRect,
                                                                    dpi As Single,
                                                                    chromeScale As Single) As Single
            Dim chromeUnitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim remWidth As Single = surface.Width / chromeUnitPx
            Dim remHeight As Single = surface.Height / chromeUnitPx
            If remWidth <= ZenleNor.Values.MediaContainerTokens.MinimalChromeWidthDip OrElse remHeight <= ZenleNor.Values.MediaContainerTokens.MinimalChromeHeightDip Then
                Return ZenleNor.Values.MediaContainerTokens.EmergencyPreviewFrameTopGapAfterToolbarDip
            ElseIf remWidth <= ZenleNor.Values.MediaContainerTokens.CompactWidthBreakpointDip OrElse remHeight <= ZenleNor.Values.MediaContainerTokens.CompactHeightBreakpointDip Then
                Return ZenleNor.Values.MediaContainerTokens.CompactPreviewFrameTopGapAfterToolbarDip
            ElseIf remWidth <= ZenleNor.Values.MediaContainerTokens.DenseWidthBreakpointDip OrElse remHeight <= ZenleNor.Values.MediaContainerTokens.DenseHeightBreakpointDip Then
                Return ZenleNor.Values.MediaContainerTokens.DensePreviewFrameTopGapAfterToolbarDip
            Else
                Return ZenleNor.Values.MediaContainerTokens.PreviewFrameTopGapAfterToolbarDip
            End If
        End Function

        ''' <summary>
        ''' Sanitizes both inputs itself, so each helper can pass its raw parameters.
        ''' </summary>
        Private Shared Function ResolveChromeUnitPx(dpi As Single,
                                                    chromeScale As Single) As Single
            Return PixelSnap.SafeDpi(dpi) * SanitizeChromeScale(chromeScale)
        End Function

        ''' <summary>
        ''' NaN, infinite or non-positive scales fall back to 1.0; other values clamp to 0.72..1.24,
        ''' so 2.0 becomes 1.24 and 0.5 becomes 0.72. The toolbar resolver has an identical copy,
        ''' and both must agree for the pinned fit test to match the laid-out lane.
        ''' </summary>
        Private Shared Function SanitizeChromeScale(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If

            Return Math.Min(1.24F, Math.Max(0.72F, value))
        End Function
    End Class
End Namespace
