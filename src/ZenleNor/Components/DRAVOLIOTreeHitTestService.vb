' Builds pixel hit-test geometry for one visible tree row, then finds which row lies under a pixel
' point. BuildRowHitInfo takes a flattened entry and its row metrics and insets the body. From
' left to right it lays out an expander box indented by depth, an optional icon and a text span,
' all scaled by a sanitized DPI. HitTestRow scans a list of those results in order and returns the
' first row whose body rectangle contains the point.
Option Strict On
Option Explicit On

Imports ZenleNor.Components.ListPopup
Imports ZenleNor.General
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Row-hit-test helper for DRAVOLIOTreeView.
    ''' Converts an input pixel coordinate into row hit metadata for click/selection logic.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeHitTestService
        ''' <summary>
        ''' A private constructor blocks instantiation, because every member is shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' All rectangles are in pixels. IconRect stays SKRect.Empty when node icons are off, and
        ''' ExpanderRect is filled in even when HasExpander is False.
        ''' </summary>
        Friend Structure TreeRowHitInfo
            Friend Index As Integer
            Friend Node As DRAVOLIOTreeNode
            Friend Depth As Integer
            Friend IconRect As SKRect
            Friend BodyRect As SKRect
            Friend ExpanderRect As SKRect
            Friend TextRect As SKRect
            Friend HasExpander As Boolean
        End Structure

        Friend Shared Function BuildRowHitInfo(
            ByVal entry As DRAVOLIOTreeLayoutEngine.VisibleNodeEntry,
            ByVal index As Integer,
            ByVal metrics As ListRowLayout.RowMetrics,
            ByVal dpi As Single,
            ByVal showNodeIcons As Boolean,
            ByVal nodeIconSizeDip As Single,
            ByVal iconSizeMode As DRAVOLIOListTreeIconSizeMode) _
            As TreeRowHitInfo

            Dim applyDpi = PixelSnap.SafeDpi(dpi)
            Dim iconInset = ZenleNor.Values.CollectionTokens.TreeRowVisualInsetLeftDip * applyDpi
            Dim rightActionInset = ZenleNor.Values.CollectionTokens.TreeRowVisualInsetRightDip * applyDpi
            Dim bodyRect = New SKRect(
                metrics.BodyRect.Left + iconInset,
                metrics.BodyRect.Top,
                metrics.BodyRect.Right - rightActionInset,
                metrics.BodyRect.Bottom)
            ' When the left and right insets exceed the metrics width, this keeps the body at
            ' least 1 px wide so that the rectangles derived from it never invert.
            If bodyRect.Right < bodyRect.Left + 1.0F Then bodyRect.Right = bodyRect.Left + 1.0F
            ' Each depth level adds one indent width. For example, at DPI 1.5 a depth-2 row starts
            ' 2 × TreeIndentWidthDip × 1.5 px right of the padded body edge.
            Dim x = bodyRect.Left + ZenleNor.Values.CollectionTokens.TreeContentPadLeftDip * applyDpi + entry.Depth * ZenleNor.Values.CollectionTokens.TreeIndentWidthDip * applyDpi
            Dim expanderSize = ZenleNor.Values.CollectionTokens.TreeExpanderBoxDip * applyDpi
            ' The expander box is square and centered vertically on the body midline.
            Dim expanderRect = New SKRect(x, bodyRect.MidY - expanderSize * 0.5F, x + expanderSize, bodyRect.MidY + expanderSize * 0.5F)
            Dim textStartX = expanderRect.Right + ZenleNor.Values.CollectionTokens.TreeExpanderGapDip * applyDpi

            Dim iconRect = SKRect.Empty
            If showNodeIcons Then
                ' The icon size is clamped according to the size mode in DIP first, and only then
                ' scaled to pixels.
                Dim iconSize = ZenleNor.Values.CollectionTokens.ClampIconSizeDip(nodeIconSizeDip, iconSizeMode) * applyDpi
                iconRect = New SKRect(textStartX, bodyRect.MidY - iconSize * 0.5F, textStartX + iconSize, bodyRect.MidY + iconSize * 0.5F)
                textStartX = iconRect.Right + ZenleNor.Values.CollectionTokens.TreeIconTextGapDip * applyDpi
            End If

            Dim textEndX = bodyRect.Right - ZenleNor.Values.CollectionTokens.TreeContentPadRightDip * applyDpi
            ' Math.Max makes an overly narrow row give a zero-width text rectangle rather than one
            ' whose right edge is left of its left edge.
            Dim textRect = New SKRect(textStartX, bodyRect.Top, Math.Max(textStartX, textEndX), bodyRect.Bottom)

            Return New TreeRowHitInfo() With {
                .Index = index,
                .Node = entry.Node,
                .Depth = entry.Depth,
                .BodyRect = bodyRect,
                .ExpanderRect = expanderRect,
                .IconRect = iconRect,
                .TextRect = textRect,
                .HasExpander = entry.Node.HasChildren}
        End Function

        Friend Shared Function HitTestRow(
            ByVal rows As IReadOnlyList(Of TreeRowHitInfo),
            ByVal ptPx As SKPoint) As TreeRowHitInfo?

            ' A null or empty row list yields Nothing, the same result as a miss.
            If rows Is Nothing OrElse rows.Count = 0 Then Return Nothing
            For Each row In rows
                ' The first match wins, so if body rectangles overlap, the earlier row in the list
                ' takes the hit.
                If row.BodyRect.Contains(ptPx.X, ptPx.Y) Then Return row
            Next
            Return Nothing
        End Function
    End Class
End Namespace
