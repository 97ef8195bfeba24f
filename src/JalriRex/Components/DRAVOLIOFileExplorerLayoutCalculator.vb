' Computes pixel rectangles for the file explorer in three stages, each taking and returning a
' DRAVOLIOFileExplorerLayout. CreateBaseLayout sets the outer and content rects and the corner
' radius. ApplyToolbarLayout splits a toolbar strip off the top of the content and leaves a pane
' host below it. CalculatePaneLayout divides the pane host into tree, splitter and list columns by
' a width ratio. The later stages read rects written by the earlier ones, so they are called in
' that order. Dip constants are multiplied by a dpi passed through PixelSnap.SafeDpi, results are
' snapped with SnapRectHalf, and degenerate sizes produce Empty rects.
Imports SkiaSharp
Imports JalriRex
Imports JalriRex.General
Imports JalriRex.Values

Namespace JalriRex.Components
    Friend NotInheritable Class DRAVOLIOFileExplorerLayoutCalculator
        Public Const ToolbarHeightDip As Single = 36.0F
        Public Const ToolbarGapDip As Single = 6.0F
        Public Const SplitterGripWidthDip As Single = 10.0F
        Public Const MinPaneWidthDip As Single = 160.0F

        ''' <summary>
        ''' At this stage the content rect equals the snapped outer rect. Every derived rect starts
        ''' Empty and is filled in by the later stages.
        ''' </summary>
        Friend Function CreateBaseLayout(contentRectPx As SKRect, dpi As Single) As DRAVOLIOFileExplorerLayout
            dpi = PixelSnap.SafeDpi(dpi)

            Dim snappedRect As SKRect = PixelSnap.SnapRectHalf(contentRectPx)
            Dim result As New DRAVOLIOFileExplorerLayout() With {
                .OuterRectPx = snappedRect,
                .ContentRectPx = snappedRect
            }
            result.OuterRadiusPx = CornerRadii.ResolveFamilyPx(CommonEnums.SurfaceFamily.Card, snappedRect, dpi)

            result.HeaderRectPx = SKRect.Empty
            result.ToolbarRectPx = SKRect.Empty
            result.PaneHostRectPx = SKRect.Empty
            result.UsableRectPx = SKRect.Empty
            result.TreeRectPx = SKRect.Empty
            result.ListRectPx = SKRect.Empty
            result.SplitterRectPx = SKRect.Empty
            result.SplitterCenterXPx = 0.0F
            Return result
        End Function

        Friend Function ApplyToolbarLayout(layout As DRAVOLIOFileExplorerLayout, dpi As Single) As DRAVOLIOFileExplorerLayout
            dpi = PixelSnap.SafeDpi(dpi)

            layout.HeaderRectPx = SKRect.Empty
            layout.ToolbarRectPx = SKRect.Empty
            layout.PaneHostRectPx = SKRect.Empty

            Dim contentRect As SKRect = PixelSnap.SnapRectHalf(layout.ContentRectPx)
            ' When the content is 1 px or less in either dimension, it is cleared and neither a
            ' toolbar nor a pane host is set, so CalculatePaneLayout's fallback also finds an
            ' empty rect.
            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then
                layout.ContentRectPx = SKRect.Empty
                Return layout
            End If

            ' Toolbar height and gap scale with dpi. At dpi 1.5 the toolbar is 54 px tall with a 9
            ' px gap.
            Dim toolbarHeight As Single = Math.Max(24.0F * dpi, ToolbarHeightDip * dpi)
            Dim toolbarGap As Single = Math.Max(0.0F, ToolbarGapDip * dpi)
            ' When the content is too short for the toolbar, gap and 4 px (46 px at dpi 1), the
            ' toolbar is dropped and the whole content becomes the pane host.
            If contentRect.Height <= toolbarHeight + toolbarGap + 4.0F Then
                layout.ToolbarRectPx = SKRect.Empty
                layout.PaneHostRectPx = contentRect
                Return layout
            End If

            layout.ToolbarRectPx = PixelSnap.SnapRectHalf(New SKRect(
                contentRect.Left,
                contentRect.Top,
                contentRect.Right,
                contentRect.Top + toolbarHeight))

            ' The pane host starts one gap below the snapped toolbar bottom, so any snapping of
            ' the toolbar carries through to the pane host top.
            layout.PaneHostRectPx = PixelSnap.SnapRectHalf(New SKRect(
                contentRect.Left,
                layout.ToolbarRectPx.Bottom + toolbarGap,
                contentRect.Right,
                contentRect.Bottom))

            Return layout
        End Function

        Friend Function CalculatePaneLayout(layout As DRAVOLIOFileExplorerLayout,
                                            dpi As Single,
                                            treeWidthRatio As Single,
                                            splitGapDip As Single) As DRAVOLIOFileExplorerLayout
            dpi = PixelSnap.SafeDpi(dpi)

            Dim usableRect As SKRect = layout.PaneHostRectPx
            ' Falls back to the content rect when no usable pane host exists, for example when
            ' ApplyToolbarLayout was skipped or returned early.
            If usableRect.Width <= 1.0F OrElse usableRect.Height <= 1.0F Then
                usableRect = layout.ContentRectPx
            End If

            usableRect = PixelSnap.SnapRectHalf(usableRect)
            layout.UsableRectPx = usableRect
            layout.TreeRectPx = SKRect.Empty
            layout.ListRectPx = SKRect.Empty
            layout.SplitterRectPx = SKRect.Empty
            layout.SplitterCenterXPx = 0.0F

            If usableRect.Width <= 1.0F OrElse usableRect.Height <= 1.0F Then
                Return layout
            End If

            Dim clampedTreeWidthRatio As Single = treeWidthRatio
            ' A NaN or infinite ratio becomes 0.30. Any ratio is then clamped into 0.18 to 0.82.
            If Single.IsNaN(clampedTreeWidthRatio) OrElse Single.IsInfinity(clampedTreeWidthRatio) Then
                clampedTreeWidthRatio = 0.30F
            End If
            clampedTreeWidthRatio = Math.Max(0.18F, Math.Min(0.82F, clampedTreeWidthRatio))

            Dim splitGap As Single = Math.Max(0.0F, splitGapDip * dpi)
            Dim splitterWidth As Single = Math.Max(4.0F * dpi, SplitterGripWidthDip * dpi)
            Dim minPaneWidth As Single = Math.Max(48.0F * dpi, MinPaneWidthDip * dpi)
            ' This is the width shared by both panes once the splitter column is taken out.
            Dim availablePaneWidth As Single = usableRect.Width - splitterWidth

            If availablePaneWidth <= 2.0F Then
                Return layout
            End If

            Dim treeWidth As Single
            ' In the narrow case, where both panes cannot reach the minimum, the tree keeps at
            ' least 40 dip and leaves the list at least 40 dip. Example at dpi 1: usable width 250
            ' gives 240 available, below 320, and 0.30 times 240 is 72, which lies within 40 to
            ' 200. Below 80 dip available, the Min can push the width under 40 dip, and the check
            ' after this block catches widths of 1 px or less.
            If availablePaneWidth < (minPaneWidth * 2.0F) Then
                treeWidth = availablePaneWidth * clampedTreeWidthRatio
                treeWidth = Math.Max(40.0F * dpi, treeWidth)
                treeWidth = Math.Min(availablePaneWidth - (40.0F * dpi), treeWidth)
            Else
                ' Example at dpi 1: usable width 800 gives 790 available, and 0.30 times 790 is
                ' 237, within 160 to 630. The tree is then 237 px, the splitter spans 237 to 247
                ' from the left, and the list fills the rest.
                treeWidth = availablePaneWidth * clampedTreeWidthRatio
                treeWidth = Math.Max(minPaneWidth, treeWidth)
                treeWidth = Math.Min(availablePaneWidth - minPaneWidth, treeWidth)
            End If

            If treeWidth <= 1.0F Then
                Return layout
            End If

            ' The splitter sits immediately right of the tree. Its center is stored unsnapped for
            ' drawing the line.
            Dim splitterLeft As Single = usableRect.Left + treeWidth
            Dim splitterRight As Single = splitterLeft + splitterWidth
            Dim splitterCenter As Single = (splitterLeft + splitterRight) * 0.5F

            layout.TreeRectPx = PixelSnap.SnapRectHalf(New SKRect(
                usableRect.Left,
                usableRect.Top,
                splitterLeft,
                usableRect.Bottom))

            layout.SplitterRectPx = PixelSnap.SnapRectHalf(New SKRect(
                splitterLeft,
                usableRect.Top,
                splitterRight,
                usableRect.Bottom))

            layout.ListRectPx = PixelSnap.SnapRectHalf(New SKRect(
                splitterRight,
                usableRect.Top,
                usableRect.Right,
                usableRect.Bottom))

            layout.SplitterCenterXPx = splitterCenter

            ' After snapping, if either pane is 1 px or less wide, all three columns are cleared
            ' together. This way a splitter is never reported without both panes.
            If layout.TreeRectPx.Width <= 1.0F OrElse layout.ListRectPx.Width <= 1.0F Then
                layout.TreeRectPx = SKRect.Empty
                layout.ListRectPx = SKRect.Empty
                layout.SplitterRectPx = SKRect.Empty
                layout.SplitterCenterXPx = 0.0F
            End If

            Return layout
        End Function

    End Class
End Namespace
