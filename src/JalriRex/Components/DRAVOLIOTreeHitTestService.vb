' Computes hit rectangles for one tree row from the shared popup row metrics, then finds which row
' a pointer lies on. BuildRowHitInfo lays out three areas from left to right inside an inset body
' rectangle: an expander box indented by depth, an optional icon, and a text area. All three are
' vertically centred on the body. HitTestRow then scans a list of these records in order and
' returns the first whose body contains the point.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports System.Collections.Generic
Imports JalriRex.Components.ListPopup.ListRowLayout
Imports JalriRex.General.PixelSnap
Imports JalriRex.Values.CollectionTokens

Namespace JalriRex.Components

    ''' <summary>
    ''' Resolves tree-specific hit geometry from the shared popup row metrics.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeHitTestService

        ''' <summary>
        ''' Per-row hit record. Its rectangles are in the same pixel space as the incoming row
        ''' metrics, and IconRect stays empty when icons are off.
        ''' </summary>
        Friend Structure TreeRowHitInfo
            Public Index As Integer
            Public Node As DRAVOLIOTreeNode
            Public Depth As Integer
            Public IconRect As SKRect
            Public BodyRect As SKRect
            Public ExpanderRect As SKRect
            Public TextRect As SKRect
            Public HasExpander As Boolean
        End Structure

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each horizontal offset is a DIP constant multiplied by the SafeDpi scale. Example at
        ''' scale 1.5, depth 2, icons on, with a clamped icon size of 16 DIP: the expander starts 12
        ''' + 48 px right of the body left and is 24 px wide. The icon starts 9 px after it and is
        ''' 24 px wide. The text starts 9 px after the icon and ends 12 px before the body right.
        ''' </summary>
        Public Shared Function BuildRowHitInfo(entry As DRAVOLIOTreeLayoutEngine.VisibleNodeEntry,
                                               index As Integer,
                                               metrics As RowMetrics,
                                               dpi As Single,
                                               showNodeIcons As Boolean,
                                               nodeIconSizeDip As Single,
                                               iconSizeMode As Values.DRAVOLIOListTreeIconSizeMode) As TreeRowHitInfo
            Dim scale As Single = SafeDpi(dpi)
            Dim leftPad As Single = 3.0F * scale
            Dim rightPad As Single = 1.5F * scale

            Dim bodyRect As New SKRect(metrics.BodyRect.Left + leftPad,
                                       metrics.BodyRect.Top,
                                       metrics.BodyRect.Right - rightPad,
                                       metrics.BodyRect.Bottom)
            ' Keeps the inset body at least 1 px wide when the incoming body is narrower than the
            ' combined 4.5 DIP of padding.
            If bodyRect.Right < bodyRect.Left + 1.0F Then bodyRect.Right = bodyRect.Left + 1.0F

            ' Each depth level shifts the expander 16 DIP to the right, so a child's expander sits
            ' one step right of its parent's.
            Dim expanderX As Single = bodyRect.Left + 8.0F * scale + (entry.Depth * 16.0F * scale)
            Dim expanderSize As Single = 16.0F * scale
            Dim expanderRect As New SKRect(expanderX,
                                           bodyRect.MidY - (expanderSize * 0.5F),
                                           expanderX + expanderSize,
                                           bodyRect.MidY + (expanderSize * 0.5F))
            ' The expander box is reserved even for leaf rows, so leaves and parents at the same
            ' depth start their icon and text at the same x.
            Dim currentX As Single = expanderRect.Right + (6.0F * scale)

            Dim iconRect As SKRect = SKRect.Empty
            If showNodeIcons Then
                Dim iconSizeDip As Single = ClampIconSizeDip(nodeIconSizeDip, iconSizeMode)
                Dim iconSizePx As Single = iconSizeDip * scale
                iconRect = New SKRect(currentX,
                                      bodyRect.MidY - (iconSizePx * 0.5F),
                                      currentX + iconSizePx,
                                      bodyRect.MidY + (iconSizePx * 0.5F))
                currentX = iconRect.Right + (6.0F * scale)
            End If

            Dim textRightPad As Single = 8.0F * scale
            Dim textRight As Single = bodyRect.Right - textRightPad

            ' Max clamps the right edge, so a deep row in a narrow body gets a zero-width text
            ' rect instead of an inverted one.
            Dim textRect As New SKRect(currentX,
                                       bodyRect.Top,
                                       Math.Max(currentX, textRight),
                                       bodyRect.Bottom)

            ' Index is copied from the caller rather than recomputed. HasExpander reflects
            ' HasChildren, not whether the node is expanded.
            Return New TreeRowHitInfo With {
                .Index = index,
                .Node = entry.Node,
                .Depth = entry.Depth,
                .BodyRect = bodyRect,
                .ExpanderRect = expanderRect,
                .IconRect = iconRect,
                .TextRect = textRect,
                .HasExpander = entry.Node.HasChildren
            }
        End Function

        ''' <summary>
        ''' Only BodyRect is tested, so a point in the left or right padding misses every row; the
        ''' expander, icon and text rects are left to the caller. Returns Nothing for a null or
        ''' empty list or when no row matches. If rows overlap, the earliest in the list wins.
        ''' </summary>
        Public Shared Function HitTestRow(rows As IReadOnlyList(Of TreeRowHitInfo), ptPx As SKPoint) As TreeRowHitInfo?
            If rows Is Nothing OrElse rows.Count = 0 Then Return Nothing

            For Each row As TreeRowHitInfo In rows
                If row.BodyRect.Contains(ptPx.X, ptPx.Y) Then
                    Return row
                End If
            Next

            Return Nothing
        End Function

    End Class

End Namespace
