' Computes the pixel rectangles of a file explorer: an optional toolbar strip at the top, then a
' tree pane, splitter grip and list pane side by side. Callers build a layout with
' CreateBaseLayout, pass it to ApplyToolbarLayout, then to CalculatePaneLayout; each step takes
' the layout and returns it with its fields updated. DIP constants are turned into pixels by
' multiplying them by dpi times a layout scale clamped to 0.62–1.22. Sizes of 1 px or less give
' empty rectangles instead of throwing, so later steps and drawing code must expect SKRect.Empty.
Imports System
Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Components

Friend NotInheritable Class DRAVOLIOFileExplorerLayoutCalculator

    ''' <summary>
    ''' Sizes are in DIP and are multiplied by dpi × normalized layout scale; each one is also
    ''' raised to a matching token minimum where it is used.
    ''' </summary>
    Friend Const ToolbarHeightDip As Single = 34.0F
    Friend Const ToolbarGapDip As Single = 5.0F
    Friend Const SplitterGripWidthDip As Single = 12.0F
    Friend Const MinPaneWidthDip As Single = 176.0F
    Friend Const PreferredTreePaneWidthDip As Single = 286.0F
    Friend Const MaxDefaultTreePaneWidthDip As Single = 326.0F

    ''' <summary>
    ''' Width is the largest of the token minimum, the 12 DIP constant and splitGapDip, all times
    ''' the scale. For example, dpi 1.5, scale 1 and gap 8 give max(12, 8) × 1.5 = 18 px, unless the
    ''' token minimum is larger.
    ''' </summary>
    Friend Shared Function ResolveSplitterGripWidthPx(
        ByVal splitGapDip As Single,
        ByVal dpi As Single,
        Optional ByVal layoutScale As Single = 1.0F) As Single

        dpi = PixelSnap.SafeDpi(dpi)
        Dim scale As Single = dpi * NormalizeScale(layoutScale)
        Dim logicalWidth As Single = splitGapDip

        ' A NaN, infinite or negative gap is treated as 0, so the 12 DIP floor decides the width.
        If Single.IsNaN(logicalWidth) OrElse Single.IsInfinity(logicalWidth) OrElse logicalWidth < 0.0F Then
            logicalWidth = 0.0F
        End If

        Return Math.Max(ZenleNor.Values.FileBrowserTokens.ExplorerSplitterGripMinWidth * scale, Math.Max(SplitterGripWidthDip, logicalWidth) * scale)
    End Function

    Friend Function CreateBaseLayout(ByVal contentRectPx As SKRect, ByVal dpi As Single) As DRAVOLIOFileExplorerLayout
        dpi = PixelSnap.SafeDpi(dpi)

        Dim layout As New DRAVOLIOFileExplorerLayout()

        ' Only the outer and content rectangles are set here; every derived rectangle is cleared
        ' so that no stale values reach the later steps.
        Dim contentBounds As SKRect = PixelSnap.SnapRectHalf(contentRectPx)
        layout.OuterRectPx = contentBounds
        layout.ContentRectPx = contentBounds

        layout.HeaderRectPx = SKRect.Empty
        layout.ToolbarRectPx = SKRect.Empty
        layout.PaneHostRectPx = SKRect.Empty
        layout.UsableRectPx = SKRect.Empty
        layout.TreeRectPx = SKRect.Empty
        layout.ListRectPx = SKRect.Empty
        layout.SplitterRectPx = SKRect.Empty
        layout.SplitterCenterXPx = 0.0F

        Return layout
    End Function

    Friend Function ApplyToolbarLayout(
        ByVal layout As DRAVOLIOFileExplorerLayout,
        ByVal dpi As Single,
        Optional ByVal layoutScale As Single = 1.0F) As DRAVOLIOFileExplorerLayout

        dpi = PixelSnap.SafeDpi(dpi)

        Dim scale As Single = dpi * NormalizeScale(layoutScale)

        ' Cleared first so that each early return below leaves no toolbar behind from an earlier
        ' pass.
        layout.HeaderRectPx = SKRect.Empty
        layout.ToolbarRectPx = SKRect.Empty
        layout.PaneHostRectPx = SKRect.Empty

        Dim contentBounds As SKRect = PixelSnap.SnapRectHalf(layout.ContentRectPx)
        ' If the content is 1 px or less in either direction, it is emptied; CalculatePaneLayout
        ' then finds no pane host and no content, and returns with empty panes.
        If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then
            layout.ContentRectPx = SKRect.Empty
            Return layout
        End If

        Dim toolbarHeight As Single = Math.Max(ZenleNor.Values.FileBrowserTokens.ExplorerToolbarMinHeight * scale, ToolbarHeightDip * scale)
        Dim toolbarGap As Single = Math.Max(0.0F, ToolbarGapDip * scale)

        ' When the height cannot fit the toolbar, the gap and the collapse reserve, the toolbar is
        ' dropped and the panes use the whole content area.
        If contentBounds.Height <= toolbarHeight + toolbarGap + ZenleNor.Values.FileBrowserTokens.ExplorerToolbarCollapseReserve Then
            layout.ToolbarRectPx = SKRect.Empty
            layout.PaneHostRectPx = contentBounds
            Return layout
        End If

        layout.ToolbarRectPx = PixelSnap.SnapRectHalf(New SKRect(
            contentBounds.Left,
            contentBounds.Top,
            contentBounds.Right,
            contentBounds.Top + toolbarHeight))

        ' The pane host starts below the snapped toolbar bottom plus the gap and runs to the
        ' content bottom, at full content width.
        layout.PaneHostRectPx = PixelSnap.SnapRectHalf(New SKRect(
            contentBounds.Left,
            layout.ToolbarRectPx.Bottom + toolbarGap,
            contentBounds.Right,
            contentBounds.Bottom))

        Return layout
    End Function

    Friend Function CalculatePaneLayout(
        ByVal layout As DRAVOLIOFileExplorerLayout,
        ByVal dpi As Single,
        ByVal treeWidthRatio As Single,
        ByVal splitGapDip As Single,
        Optional ByVal layoutScale As Single = 1.0F) As DRAVOLIOFileExplorerLayout

        dpi = PixelSnap.SafeDpi(dpi)
        Dim scale As Single = dpi * NormalizeScale(layoutScale)
        Dim paneHostBounds As SKRect = layout.PaneHostRectPx
        ' If there is no usable pane host, for example because the toolbar step returned early,
        ' the content rectangle is used instead.
        If paneHostBounds.Width <= 1.0F OrElse paneHostBounds.Height <= 1.0F Then
            paneHostBounds = layout.ContentRectPx
        End If
        paneHostBounds = PixelSnap.SnapRectHalf(paneHostBounds)

        layout.UsableRectPx = paneHostBounds
        layout.TreeRectPx = SKRect.Empty
        layout.ListRectPx = SKRect.Empty
        layout.SplitterRectPx = SKRect.Empty
        layout.SplitterCenterXPx = 0.0F

        If paneHostBounds.Width <= 1.0F OrElse paneHostBounds.Height <= 1.0F Then
            Return layout
        End If

        ' A non-finite ratio uses the token fallback, then it is clamped to the token minimum and
        ' maximum.
        Dim widthRatio As Single = treeWidthRatio
        If Single.IsNaN(widthRatio) OrElse Single.IsInfinity(widthRatio) Then
            widthRatio = ZenleNor.Values.FileBrowserTokens.ExplorerRatioFallback
        End If
        If widthRatio < ZenleNor.Values.FileBrowserTokens.ExplorerRatioMin Then widthRatio = ZenleNor.Values.FileBrowserTokens.ExplorerRatioMin
        If widthRatio > ZenleNor.Values.FileBrowserTokens.ExplorerRatioMax Then widthRatio = ZenleNor.Values.FileBrowserTokens.ExplorerRatioMax

        Dim gripWidth As Single = ResolveSplitterGripWidthPx(splitGapDip, dpi, layoutScale)
        ' Each width is at least the one before it (min ≤ preferred ≤ max default), so the clamps
        ' below cannot cross.
        Dim minPaneWidth As Single = Math.Max(ZenleNor.Values.FileBrowserTokens.ExplorerMinPaneFloor * scale, MinPaneWidthDip * scale)
        Dim preferredTreeWidth As Single = Math.Max(minPaneWidth, PreferredTreePaneWidthDip * scale)
        Dim maxDefaultTreeWidth As Single = Math.Max(preferredTreeWidth, MaxDefaultTreePaneWidthDip * scale)
        ' The grip is taken out first, so the tree and list share only what is left.
        Dim usableWidth As Single = paneHostBounds.Width - gripWidth
        If usableWidth <= 2.0F Then Return layout

        Dim treeWidth As Single
        ' When two minimum panes do not fit, the smaller emergency width is the floor for both
        ' panes instead.
        If usableWidth < minPaneWidth * 2.0F Then
            treeWidth = usableWidth * widthRatio
            treeWidth = Math.Max(ZenleNor.Values.FileBrowserTokens.ExplorerEmergencyPaneWidth * scale, treeWidth)
            treeWidth = Math.Min(usableWidth - ZenleNor.Values.FileBrowserTokens.ExplorerEmergencyPaneWidth * scale, treeWidth)
        Else
            treeWidth = usableWidth * widthRatio
            treeWidth = Math.Max(minPaneWidth, treeWidth)
            treeWidth = Math.Min(usableWidth - minPaneWidth, treeWidth)

            ' With a small ratio and enough room, the tree is held between the preferred and max
            ' default widths. For example, at scale 1 with 1000 px usable and ratio 0.25: 250
            ' stays 250 after the min/max clamps, then becomes max(250, 286) = 286 px.
            If widthRatio <= ZenleNor.Values.FileBrowserTokens.ExplorerDefaultRatioWideTreeLimit AndAlso usableWidth >= maxDefaultTreeWidth + minPaneWidth Then
                treeWidth = Math.Min(treeWidth, maxDefaultTreeWidth)
                treeWidth = Math.Max(treeWidth, Math.Min(preferredTreeWidth, usableWidth - minPaneWidth))
            End If
        End If

        If treeWidth <= 1.0F Then Return layout

        Dim treeRight As Single = paneHostBounds.Left + treeWidth
        Dim listLeft As Single = treeRight + gripWidth
        ' The center is the midpoint of the grip, halfway between the tree's right edge and the
        ' list's left edge.
        Dim splitterCenterX As Single = (treeRight + listLeft) * 0.5F

        layout.TreeRectPx = PixelSnap.SnapRectHalf(New SKRect(
            paneHostBounds.Left,
            paneHostBounds.Top,
            treeRight,
            paneHostBounds.Bottom))

        layout.SplitterRectPx = PixelSnap.SnapRectHalf(New SKRect(
            treeRight,
            paneHostBounds.Top,
            listLeft,
            paneHostBounds.Bottom))

        layout.ListRectPx = PixelSnap.SnapRectHalf(New SKRect(
            listLeft,
            paneHostBounds.Top,
            paneHostBounds.Right,
            paneHostBounds.Bottom))

        layout.SplitterCenterXPx = splitterCenterX

        ' Snapping can leave either pane 1 px wide or less; in that case all pane results are
        ' cleared together, so the layout is all-or-nothing.
        If layout.TreeRectPx.Width <= 1.0F OrElse layout.ListRectPx.Width <= 1.0F Then
            layout.TreeRectPx = SKRect.Empty
            layout.ListRectPx = SKRect.Empty
            layout.SplitterRectPx = SKRect.Empty
            layout.SplitterCenterXPx = 0.0F
        End If

        Return layout
    End Function

    ''' <summary>
    ''' A non-finite or non-positive scale means 1; other values are clamped to 0.62–1.22.
    ''' </summary>
    Private Shared Function NormalizeScale(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
        Return Math.Max(0.62F, Math.Min(1.22F, value))
    End Function

End Class

End Namespace
