' Lays out a cascading drop-down menu in pixels and answers hit tests against that layout.
' UpdateLayout walks the state's OpenPath from the model root, appending one rows list to
' LevelRows and one panel rectangle to PanelRects per open level, so the two lists stay parallel.
' The hit-test methods only read those lists and never re-measure, so they must run after
' UpdateLayout with the same dpi. Row heights (28 per row, 1 per separator, 6 vertical padding,
' all times dpi) are repeated in several methods and must stay in step for hits to match what was
' laid out.
Imports System.Collections.Generic
Imports SkiaSharp

Namespace JalriRex.Components.DropDownMenu
    Friend NotInheritable Class DropDownMenuController

        ''' <summary>
        ''' Rebuilds the whole layout from scratch on each call; any open level past the deepest
        ''' reachable SubMenu is simply not laid out.
        ''' </summary>
        Public Sub UpdateLayout(m As DropDownMenuState, viewportBoundsPx As SKRect, dpi As Single)
            If m Is Nothing Then Return

            dpi = General.PixelSnap.SafeDpi(dpi)

            ' Cleared before the early returns, so a closed menu, missing model or degenerate
            ' anchor leaves both lists empty rather than stale.
            m.PanelRects.Clear()
            m.LevelRows.Clear()

            If Not m.IsOpen Then Return
            If m.Model Is Nothing OrElse m.Model.Root Is Nothing Then Return

            Dim anchor = m.AnchorRectPx
            ' An anchor 1 px or less in either dimension yields no panels at all.
            If anchor.IsEmpty OrElse anchor.Width <= 1.0F OrElse anchor.Height <= 1.0F Then Return

            Dim padY As Single = 6.0F * dpi
            Dim padX As Single = 9.0F * dpi
            Dim gap As Single = 4.0F * dpi
            ' For positive dpi these are 3*dpi and 2*dpi, so at dpi 1 a submenu starts at the
            ' parent's right edge minus 2 plus 3, i.e. one pixel to its right.
            Dim subOverlapX As Single = Math.Max(1.0F * dpi, 3.0F * dpi)
            Dim subOverlapY As Single = Math.Max(1.0F * dpi, 2.0F * dpi)

            Dim currentNode As DropDownMenuNode = m.Model.Root
            Dim parentPanel As SKRect = SKRect.Empty
            Dim prevRows As List(Of DropDownMenuNode) = Nothing

            Dim level As Integer = 0
            ' Levels 0 through 12 are allowed, so at most 13 panels are built even if OpenPath is
            ' longer.
            Do While level <= 12
                Dim rows = m.GetRowsForNode(currentNode)
                m.LevelRows.Add(rows)

                Dim panelH = (padY * 2.0F) + MeasurePanelHeightPx(rows, dpi)
                Dim panelW = MeasurePanelWidthPx(rows, dpi, padX)

                Dim x As Single
                Dim y As Single

                If level = 0 Then
                    x = anchor.Left
                    y = anchor.Bottom + gap
                Else
                    x = parentPanel.Right - subOverlapY + subOverlapX
                    y = parentPanel.Top

                    Dim parentOpenIndex As Integer = GetOpenIndex(m, level - 1)

                    If prevRows IsNot Nothing AndAlso parentOpenIndex >= 0 AndAlso parentOpenIndex < prevRows.Count Then
                        ' The two padY terms cancel, so the submenu top is the parent top plus the
                        ' open row's offset; the submenu's own padY then puts its first row level
                        ' with the parent's open row.
                        y = parentPanel.Top + padY + GetRowTopOffsetPx(prevRows, parentOpenIndex, dpi) - padY
                    End If
                End If

                Dim panel = New SKRect(x, y, x + panelW, y + panelH)
                ' Clamping happens before pixel snapping so the snapped rectangle is what hit
                ' tests later see.
                panel = ClampPanelToViewport(panel, viewportBoundsPx, anchor, level, parentPanel, panelW, panelH, dpi)
                panel = General.PixelSnap.SnapRectHalf(panel)
                m.PanelRects.Add(panel)

                Dim idx = GetOpenIndex(m, level)
                ' The loop ends when OpenPath has no entry for this level or points outside the
                ' rows; the panel for this level has already been stored.
                If rows Is Nothing OrElse idx < 0 OrElse idx >= rows.Count Then Exit Do

                Dim cur = rows(idx)
                If cur Is Nothing OrElse cur.Kind <> DropDownMenuNode.NodeKind.SubMenu Then Exit Do

                parentPanel = panel
                prevRows = rows
                currentNode = cur

                level += 1
            Loop
        End Sub

        ''' <summary>
        ''' Repositions a panel inside the viewport inset by margin, trying a flip to the other side
        ''' first and then clamping; the size never changes, only the position.
        ''' </summary>
        Private Shared Function ClampPanelToViewport(panel As SKRect,
                                                     viewport As SKRect,
                                                     anchor As SKRect,
                                                     level As Integer,
                                                     prevPanel As SKRect,
                                                     panelW As Single,
                                                     panelH As Single,
                                                     dpi As Single) As SKRect
            ' With no usable viewport the unclamped position is kept as is.
            If viewport.IsEmpty OrElse viewport.Width <= 1.0F OrElse viewport.Height <= 1.0F Then
                Return panel
            End If

            Dim margin As Single = Math.Max(4.0F, 6.0F * dpi)
            Dim minX As Single = viewport.Left + margin
            Dim maxX As Single = viewport.Right - margin
            Dim minY As Single = viewport.Top + margin
            Dim maxY As Single = viewport.Bottom - margin

            Dim x = panel.Left
            Dim y = panel.Top

            ' A root panel that overflows right is right-aligned to the anchor, and one that
            ' overflows the bottom is placed above the anchor with the same 4*dpi gap.
            If level = 0 Then
                If x + panelW > maxX Then
                    x = Math.Max(minX, anchor.Right - panelW)
                End If

                If y + panelH > maxY Then
                    y = Math.Max(minY, anchor.Top - panelH - (4.0F * dpi))
                End If
            Else
                ' A submenu that overflows right flips to the parent's left side; vertical
                ' position is left to the final clamp.
                If x + panelW > maxX AndAlso Not prevPanel.IsEmpty Then
                    x = prevPanel.Left - panelW - Math.Max(1.0F, 3.0F * dpi)
                End If
            End If

            ' If the panel is wider than the space between margins, the left margin wins because
            ' of the Math.Max; the same holds for the top when it is too tall.
            If x < minX Then x = minX
            If x + panelW > maxX Then x = Math.Max(minX, maxX - panelW)
            If y < minY Then y = minY
            If y + panelH > maxY Then y = Math.Max(minY, maxY - panelH)

            Return New SKRect(x, y, x + panelW, y + panelH)
        End Function

        ''' <summary>
        ''' Returns the content height without padding; null entries add nothing. Example at dpi 1:
        ''' three rows and one separator give 3*28+1 = 85, and UpdateLayout adds 12 for a 97 px
        ''' panel.
        ''' </summary>
        Private Shared Function MeasurePanelHeightPx(rows As List(Of DropDownMenuNode), dpi As Single) As Single
            Dim rowH As Single = 28.0F * dpi
            Dim sepH As Single = 1.0F * dpi
            ' An empty or missing rows list still reserves one row so the panel has visible
            ' height.
            If rows Is Nothing OrElse rows.Count = 0 Then Return rowH

            Dim totalH As Single = 0.0F
            For Each n As DropDownMenuNode In rows
                If n Is Nothing Then Continue For
                totalH += If(n.Kind = DropDownMenuNode.NodeKind.Separator, sepH, rowH)
            Next
            Return General.PixelSnap.SnapHalf(Math.Max(rowH, totalH))
        End Function

        ''' <summary>
        ''' Width is the widest label plus, if any row has a shortcut, the widest shortcut with its
        ''' lead space, plus padding, icon gap, chevron and trailing gap, held between 180 and 260
        ''' times dpi. Example at dpi 1 with a 100 px label and 40 px shortcut: 18+8+100+62+22+12 =
        ''' 222.
        ''' </summary>
        Private Shared Function MeasurePanelWidthPx(rows As List(Of DropDownMenuNode), dpi As Single, padX As Single) As Single
            Dim minW As Single = 180.0F * dpi
            Dim maxW As Single = 260.0F * dpi
            Dim textSize As Single = Math.Max(10.5F, 12.0F * dpi)
            Dim chevronW As Single = 22.0F * dpi
            Dim iconGap As Single = Math.Max(0.0F, 8.0F * dpi)
            Dim gap As Single = Math.Max(10.0F, 12.0F * dpi)
            Dim extra As Single = Math.Max(18.0F, 22.0F * dpi)

            Dim maxLabelW As Single = 0.0F
            Dim maxShortcutW As Single = 0.0F

            Using p As New SKPaint()
                p.IsAntialias = True
                p.IsDither = True
                p.Style = SKPaintStyle.Fill
                p.TextEncoding = SKTextEncoding.Utf16
                p.TextSize = textSize

                If rows IsNot Nothing Then
                    For Each n As DropDownMenuNode In rows
                        If n Is Nothing Then Continue For
                        If n.Kind = DropDownMenuNode.NodeKind.Separator Then Continue For

                        Dim t As String = If(n.Text, String.Empty)
                        If t.Length > 0 Then
                            Dim w = TextRendering.DRAVOLIOShapedText.MeasureWidth(t, p)
                            If w > maxLabelW Then maxLabelW = w
                        End If

                        Dim s As String = If(n.ShortcutText, String.Empty)
                        If s.Length > 0 Then
                            Dim ws = TextRendering.DRAVOLIOShapedText.MeasureWidth(s, p)
                            If ws > maxShortcutW Then maxShortcutW = ws
                        End If
                    Next
                End If
            End Using

            ' The shortcut column costs nothing when no row has shortcut text.
            Dim shortcutBlockW = If(maxShortcutW > 0.0F, extra + maxShortcutW, 0.0F)

            Dim panelW = (padX * 2.0F) + iconGap + maxLabelW + shortcutBlockW + chevronW + gap
            If panelW < minW Then panelW = minW
            If panelW > maxW Then panelW = maxW
            Return General.PixelSnap.SnapHalf(panelW)
        End Function

        ''' <summary>
        ''' Returns the panel level under the point, or -1.
        ''' </summary>
        Public Function HitTestLevel(m As DropDownMenuState, ptPx As SKPoint) As Integer
            If m Is Nothing Then Return -1
            If Not m.IsOpen Then Return -1
            If m.PanelRects Is Nothing OrElse m.PanelRects.Count = 0 Then Return -1

            ' Scans from the deepest level down, so where panels overlap the deeper submenu wins.
            For i As Integer = m.PanelRects.Count - 1 To 0 Step -1
                Dim r = m.PanelRects(i)
                If Not r.IsEmpty AndAlso r.Contains(ptPx.X, ptPx.Y) Then Return i
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Returns a level when a panel is hit, -2 when the point is only inside a bridge area
        ''' between a parent row and its submenu, and -1 otherwise.
        ''' </summary>
        Public Function HitTestLevelOrBridge(m As DropDownMenuState, ptPx As SKPoint, dpi As Single) As Integer
            Dim hitLevel = HitTestLevel(m, ptPx)
            If hitLevel >= 0 Then Return hitLevel

            If IsPointInsideAnySubMenuBridge(m, ptPx, dpi) Then
                Return -2
            End If

            Return -1
        End Function

        ''' <summary>
        ''' Maps a point to a row index within one level's panel, using LevelRows from the last
        ''' layout; points in the top or bottom padding return -1.
        ''' </summary>
        Public Function HitTestRowAtLevel(m As DropDownMenuState, level As Integer, ptPx As SKPoint, dpi As Single) As Integer
            If m Is Nothing Then Return -1
            If Not m.IsOpen Then Return -1

            dpi = General.PixelSnap.SafeDpi(dpi)

            If m.PanelRects Is Nothing OrElse level < 0 OrElse level >= m.PanelRects.Count Then Return -1

            Dim r = m.PanelRects(level)
            If r.IsEmpty OrElse Not r.Contains(ptPx.X, ptPx.Y) Then Return -1

            Dim rows As List(Of DropDownMenuNode) = Nothing
            If m.LevelRows IsNot Nothing AndAlso level < m.LevelRows.Count Then
                rows = m.LevelRows(level)
            End If

            If rows Is Nothing OrElse rows.Count = 0 Then Return -1

            Dim padY As Single = 6.0F * dpi
            Dim contentTop As Single = r.Top + padY
            Dim localY = ptPx.Y - contentTop
            If localY < 0.0F Then Return -1

            Dim rowH As Single = 28.0F * dpi
            Dim sepH As Single = 1.0F * dpi
            Dim acc As Single = 0.0F

            ' Null entries count as full rows here. Example at dpi 1 with a separator first: row 1
            ' covers 1 to 29 and a localY of 30 falls in row 2.
            For i As Integer = 0 To rows.Count - 1
                Dim n = rows(i)
                Dim h = If(n IsNot Nothing AndAlso n.Kind = DropDownMenuNode.NodeKind.Separator, sepH, rowH)
                If localY >= acc AndAlso localY < acc + h Then Return i
                acc += h
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Tests every submenu level's bridge; level 0 has no parent and is skipped.
        ''' </summary>
        Public Function IsPointInsideAnySubMenuBridge(m As DropDownMenuState, ptPx As SKPoint, dpi As Single) As Boolean
            If m Is Nothing Then Return False
            If Not m.IsOpen Then Return False
            If m.PanelRects Is Nothing OrElse m.LevelRows Is Nothing Then Return False
            If m.PanelRects.Count <= 1 Then Return False

            dpi = General.PixelSnap.SafeDpi(dpi)

            For level As Integer = 1 To m.PanelRects.Count - 1
                Dim bridge = BuildSubMenuBridgeRect(m, level, dpi)
                If Not bridge.IsEmpty AndAlso bridge.Contains(ptPx.X, ptPx.Y) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Builds the area joining a parent panel's open row to the child panel at this level,
        ''' widened by subGap horizontally and subVerticalPad vertically, or Empty when any piece is
        ''' missing or the open row is not a SubMenu.
        ''' </summary>
        Public Function BuildSubMenuBridgeRect(m As DropDownMenuState, level As Integer, dpi As Single) As SKRect
            If m Is Nothing Then Return SKRect.Empty
            If level <= 0 Then Return SKRect.Empty
            If m.PanelRects Is Nothing OrElse m.LevelRows Is Nothing Then Return SKRect.Empty
            If level >= m.PanelRects.Count OrElse (level - 1) >= m.LevelRows.Count Then Return SKRect.Empty

            dpi = General.PixelSnap.SafeDpi(dpi)

            Dim parentPanel = m.PanelRects(level - 1)
            Dim currentPanel = m.PanelRects(level)
            If parentPanel.IsEmpty OrElse currentPanel.IsEmpty Then Return SKRect.Empty

            Dim parentRows = m.LevelRows(level - 1)
            If parentRows Is Nothing OrElse parentRows.Count = 0 Then Return SKRect.Empty

            Dim parentOpenIndex = GetOpenIndex(m, level - 1)
            If parentOpenIndex < 0 OrElse parentOpenIndex >= parentRows.Count Then Return SKRect.Empty

            Dim parentNode = parentRows(parentOpenIndex)
            If parentNode Is Nothing OrElse parentNode.Kind <> DropDownMenuNode.NodeKind.SubMenu Then Return SKRect.Empty

            Dim padY As Single = 6.0F * dpi
            Dim rowH As Single = 28.0F * dpi
            Dim sepH As Single = 1.0F * dpi
            Dim subGap As Single = Math.Max(6.0F, 8.0F * dpi)
            Dim subVerticalPad As Single = Math.Max(8.0F, 10.0F * dpi)

            ' The band is the open row's vertical span inside the parent panel, measured the same
            ' way UpdateLayout aligned the submenu.
            Dim bandTop As Single = parentPanel.Top + padY + GetRowTopOffsetPx(parentRows, parentOpenIndex, dpi)
            ' Because the node was checked to be a SubMenu above, the band here is one full row
            ' tall.
            Dim bandBottom As Single = bandTop + If(parentNode.Kind = DropDownMenuNode.NodeKind.Separator, sepH, rowH)

            ' Comparing centres decides whether the child sits to the right or was flipped left,
            ' so the bridge spans whichever gap lies between the facing edges.
            Dim onRight As Boolean = currentPanel.MidX >= parentPanel.MidX
            Dim left As Single = Math.Min(If(onRight, parentPanel.Right, currentPanel.Right), If(onRight, currentPanel.Left, parentPanel.Left)) - subGap
            Dim right As Single = Math.Max(If(onRight, parentPanel.Right, currentPanel.Right), If(onRight, currentPanel.Left, parentPanel.Left)) + subGap
            Dim top As Single = Math.Min(bandTop, currentPanel.Top) - subVerticalPad
            Dim bottom As Single = Math.Max(bandBottom, currentPanel.Bottom) + subVerticalPad

            If right <= left OrElse bottom <= top Then
                Return SKRect.Empty
            End If

            Return General.PixelSnap.SnapRectHalf(New SKRect(left, top, right, bottom))
        End Function

        ''' <summary>
        ''' Sums the heights of the rows before idx, counting null entries as full rows; an idx past
        ''' the end sums every row.
        ''' </summary>
        Private Shared Function GetRowTopOffsetPx(rows As List(Of DropDownMenuNode), idx As Integer, dpi As Single) As Single
            If rows Is Nothing OrElse rows.Count = 0 OrElse idx <= 0 Then Return 0.0F

            Dim rowH As Single = 28.0F * dpi
            Dim sepH As Single = 1.0F * dpi
            Dim acc As Single = 0.0F

            For i As Integer = 0 To Math.Min(idx, rows.Count) - 1
                Dim n = rows(i)
                If n IsNot Nothing AndAlso n.Kind = DropDownMenuNode.NodeKind.Separator Then
                    acc += sepH
                Else
                    acc += rowH
                End If
            Next

            Return acc
        End Function

        ''' <summary>
        ''' OpenPath holds, per level, the index of the open row in that level's rows; -1 means
        ''' nothing is open at that level.
        ''' </summary>
        Public Function GetOpenIndex(m As DropDownMenuState, level As Integer) As Integer
            If m Is Nothing OrElse m.OpenPath Is Nothing Then Return -1
            If level < 0 OrElse level >= m.OpenPath.Count Then Return -1
            Return m.OpenPath(level)
        End Function

    End Class
End Namespace
