' Lays out a cascading drop-down menu as a stack of panels, one per open level, and answers
' hit-test and scroll queries against that layout. UpdateLayout walks from the model root along
' OpenPath and fills PanelRects, LevelRows and LevelContentHeightsPx together, so index N in each
' list refers to the same level. The other methods read those lists, so their answers reflect the
' state as of the last UpdateLayout call. Scroll offsets are stored per level in the state and are
' clamped against each panel's padded height and measured content height. Sizes are token values
' multiplied by dpi and snapped to half pixels.
Imports ZenleNor.General
Imports ZenleNor.TextRendering

Imports SkiaSharp

Namespace ZenleNor.Components.DropDownMenu

    Friend NotInheritable Class DropDownMenuController

        ''' <summary>
        ''' Rebuilds the per-level lists from scratch on every call. Each early return leaves them
        ''' empty and trims stored levels to zero, so a closed menu, a missing root, or an anchor
        ''' one pixel or less wide or tall yields no panels, and hit tests then return -1.
        ''' </summary>
        Friend Sub UpdateLayout(m As DropDownMenuState, viewportBoundsPx As SKRect, dpi As Single)

            If m Is Nothing Then
                Return
            End If

            dpi = PixelSnap.SafeDpi(dpi)

            m.PanelRects.Clear()
            m.LevelRows.Clear()
            m.LevelContentHeightsPx.Clear()

            If Not m.IsOpen Then
                m.TrimLayoutLevels(0)
                Return
            End If

            If m.Model Is Nothing OrElse m.Model.Root Is Nothing Then
                m.TrimLayoutLevels(0)
                Return
            End If

            Dim anchor = m.AnchorRectPx

            If anchor.IsEmpty OrElse anchor.Width <= 1.0F OrElse anchor.Height <= 1.0F Then
                m.TrimLayoutLevels(0)
                Return
            End If

            Dim pad = Values.MenuTokens.DropDownPanelPadY * dpi
            Dim padX = Values.MenuTokens.DropDownPanelPadX * dpi
            Dim gap = Values.MenuTokens.DropDownPanelGapY * dpi
            ' Both overlap values have a floor of one dpi unit. A submenu's left edge is the
            ' parent's right edge minus lv2lv1xOverlap plus overlap, so it overlaps the parent
            ' when the first value is larger and leaves a gap otherwise.
            Dim overlap = Math.Max(1.0F * dpi, Values.MenuTokens.DropDownPanelGapX * dpi)
            Dim lv2lv1xOverlap = Math.Max(1.0F * dpi, Values.MenuTokens.DropDownSubMenuOverlap * dpi)

            Dim node = m.Model.Root
            Dim parentPanel = SKRect.Empty
            Dim parentRows As List(Of DRAVOLIODropDownMenuNode) = Nothing
            Dim level = 0

            Do

                Dim rows = m.GetRowsForNode(node)
                m.LevelRows.Add(rows)
                ' EnsureScrollLevel runs before ClampScrollForLevel and the scroll getters read or
                ' write this level's offset.
                m.EnsureScrollLevel(level)

                Dim contentH = MeasurePanelContentHeightPx(rows, dpi)
                ' Panel height is the visible content height, capped to the viewport, plus padding
                ' above and below, so content taller than the viewport scrolls inside the panel.
                Dim visibleH = ResolveVisibleContentHeightPx(viewportBoundsPx, contentH, dpi)
                m.LevelContentHeightsPx.Add(contentH)
                Dim h = pad * 2.0F + visibleH

                Dim w = MeasurePanelWidthPx(rows, dpi, padX)

                Dim left As Single
                Dim top As Single

                ' The root panel starts at the anchor's left edge and sits below it, separated by
                ' the gap.
                If level = 0 Then
                    left = anchor.Left
                    top = anchor.Bottom + gap
                Else
                    left = parentPanel.Right - lv2lv1xOverlap + overlap
                    top = parentPanel.Top

                    Dim parentOpenIdx = GetOpenIndex(m, level - 1)
                    If parentRows IsNot Nothing AndAlso parentOpenIdx >= 0 AndAlso parentOpenIdx < parentRows.Count Then
                        ' Aligns the child's first row with the opened row as it appears on
                        ' screen. Example: parent top 100, pad 4, row offset 48 and parent scroll
                        ' 20 give top 128, so the child's content starts at 132, which is exactly
                        ' the opened row's screen top.
                        top = parentPanel.Top + pad + GetRowTopOffsetPx(parentRows, parentOpenIdx, dpi) - m.GetScrollOffsetPx(level - 1) - pad
                    End If
                End If

                Dim candidate = New SKRect(left, top, left + w, top + h)
                ' Clamping and snapping happen before the rect is stored, so the next level
                ' positions itself against the parent's final on-screen rect.
                candidate = ClampPanelToViewport(candidate, viewportBoundsPx, anchor, level, parentPanel, w, h, dpi)
                candidate = PixelSnap.SnapRectHalf(candidate)
                m.PanelRects.Add(candidate)
                ' This level's content height was added above, so the clamp sees the real scroll
                ' range and pulls back any offset left over from an earlier, taller layout.
                ClampScrollForLevel(m, level, candidate, dpi)

                Dim openIdx = GetOpenIndex(m, level)
                ' The chain stops at the first level whose open index is missing or out of range,
                ' or whose open row is not a submenu.
                If rows Is Nothing OrElse openIdx < 0 OrElse openIdx >= rows.Count Then
                    Exit Do
                End If

                Dim openNode = rows(openIdx)
                If openNode Is Nothing OrElse openNode.Kind <> DRAVOLIODropDownMenuNodeKind.SubMenu Then
                    Exit Do
                End If

                parentPanel = candidate
                parentRows = rows
                node = openNode
                level += 1

                ' Caps the cascade at levels 0 through 12, so at most 13 panels are laid out
                ' however long OpenPath is.
                If level > 12 Then
                    Exit Do
                End If

            Loop

            ' Drops stored per-level data beyond the panels built in this pass.
            m.TrimLayoutLevels(m.PanelRects.Count)
        End Sub

        ''' <summary>
        ''' Keeps a panel inside the viewport inset by a margin, and returns the panel unchanged
        ''' when the viewport is degenerate. A level 0 panel that overflows on the right first tries
        ''' aligning its right edge to the anchor's right edge, and one that overflows the bottom
        ''' flips above the anchor. Deeper levels flip to the left of their parent instead. The
        ''' final clamps then take precedence, pinning the panel to the left or top margin when it
        ''' is larger than the usable area.
        ''' </summary>
        Private Shared Function ClampPanelToViewport(panel As SKRect, viewport As SKRect, anchor As SKRect, level As Integer, prevPanel As SKRect, panelW As Single, panelH As Single, dpi As Single) As SKRect

            If viewport.IsEmpty OrElse viewport.Width <= 1.0F OrElse viewport.Height <= 1.0F Then
                Return panel
            End If

            Dim margin = ResolveViewportMarginPx(dpi)
            Dim minLeft = viewport.Left + margin
            Dim maxRight = viewport.Right - margin
            Dim minTop = viewport.Top + margin
            Dim maxBottom = viewport.Bottom - margin

            ' When the margins leave no usable width, maxRight is moved to minLeft plus the panel
            ' width, so the clamps below place the panel at minLeft.
            If maxRight <= minLeft Then
                maxRight = minLeft + Math.Max(1.0F, panelW)
            End If

            If maxBottom <= minTop Then
                maxBottom = minTop + Math.Max(1.0F, panelH)
            End If

            Dim left = panel.Left
            Dim top = panel.Top

            If level = 0 Then
                If left + panelW > maxRight Then
                    left = Math.Max(minLeft, anchor.Right - panelW)
                End If

                If top + panelH > maxBottom Then
                    ' Example: anchor top 500, panel height 200 and gap 4 put the panel's top at
                    ' 296, so it ends 4 pixels above the anchor; Math.Max keeps it from rising
                    ' past the top margin.
                    top = Math.Max(minTop, anchor.Top - panelH - (Values.MenuTokens.DropDownPanelGapY * dpi))
                End If
            Else
                If left + panelW > maxRight AndAlso Not prevPanel.IsEmpty Then
                    ' Mirrors the submenu to the left side of its parent with a gap of at least
                    ' one pixel; this flip happens only when a parent rect exists.
                    left = prevPanel.Left - panelW - Math.Max(1.0F, Values.MenuTokens.DropDownPanelGapX * dpi)
                End If
            End If

            If left < minLeft Then
                left = minLeft
            End If

            ' If the panel is wider than the usable width, Math.Max lets minLeft win, so the panel
            ' overflows on the right rather than the left.
            If left + panelW > maxRight Then
                left = Math.Max(minLeft, maxRight - panelW)
            End If

            If top < minTop Then
                top = minTop
            End If

            If top + panelH > maxBottom Then
                top = Math.Max(minTop, maxBottom - panelH)
            End If

            Return New SKRect(left, top, left + panelW, top + panelH)
        End Function

        ''' <summary>
        ''' Returns how much of a panel's content is shown. With no usable viewport this is the full
        ''' content height. Otherwise it is capped at the viewport height minus both margins and
        ''' both paddings, but that cap is never below two rows, and the result is never under one
        ''' row. Example: viewport 300, margin 6 and pad 4 allow 280, so 400 of content shows 280,
        ''' and the panel's total height of 288 fills the viewport minus its margins.
        ''' </summary>
        Private Shared Function ResolveVisibleContentHeightPx(viewport As SKRect, contentHeightPx As Single, dpi As Single) As Single

            dpi = PixelSnap.SafeDpi(dpi)

            Dim minContent = Values.MenuTokens.DropDownRowHeight * dpi
            Dim innerPad = Values.MenuTokens.DropDownPanelPadY * dpi
            Dim margin = ResolveViewportMarginPx(dpi)
            ' For any positive row height this equals two rows, so the available height never
            ' drops below two rows, even in a tiny viewport.
            Dim minVisibleTarget = Math.Max(minContent, minContent * 2.0F)
            Dim availableH = contentHeightPx

            If Not viewport.IsEmpty AndAlso viewport.Height > 1.0F Then
                availableH = Math.Max(minVisibleTarget, viewport.Height - margin * 2.0F - innerPad * 2.0F)
            End If

            Return PixelSnap.SnapHalf(Math.Max(minContent, Math.Min(contentHeightPx, availableH)))
        End Function

        ''' <summary>
        ''' The margin is six pixels per dpi unit with a four-pixel floor: dpi 1 gives 6 and dpi 2
        ''' gives 12, while a resolved dpi below about 0.67 gets the floor of 4.
        ''' </summary>
        Private Shared Function ResolveViewportMarginPx(dpi As Single) As Single

            dpi = PixelSnap.SafeDpi(dpi)
            Return Math.Max(4.0F, 6.0F * dpi)
        End Function

        ''' <summary>
        ''' Sums each row's height, using the separator height for separators and skipping null
        ''' entries. An empty or null list, or a total below one row, returns one row height, so
        ''' even an empty panel keeps the space of one row.
        ''' </summary>
        Private Shared Function MeasurePanelContentHeightPx(rows As List(Of DRAVOLIODropDownMenuNode), dpi As Single) As Single

            Dim rowH = Values.MenuTokens.DropDownRowHeight * dpi
            Dim sepH = Values.MenuTokens.DropDownSeparatorHeight * dpi

            If rows Is Nothing OrElse rows.Count = 0 Then
                Return rowH
            End If

            Dim totalH As Single = 0.0F

            For Each n In rows
                If n Is Nothing Then
                    Continue For
                End If

                totalH += If(n.Kind = DRAVOLIODropDownMenuNodeKind.Separator, sepH, rowH)
            Next

            Return PixelSnap.SnapHalf(Math.Max(rowH, totalH))
        End Function

        ''' <summary>
        ''' Width is the sum of both horizontal paddings, the icon gap, the widest label, a shortcut
        ''' column, the check column and the shortcut gap, clamped to the token minimum and maximum.
        ''' The shortcut column is its minimum width plus the widest shortcut, or zero when no row
        ''' has a shortcut. At dpi 1, a 100-pixel label and a 40-pixel shortcut give 2·padX + 8 +
        ''' 100 + 62 + 22 + 12; without any shortcut the 62 drops out.
        ''' </summary>
        Private Shared Function MeasurePanelWidthPx(rows As List(Of DRAVOLIODropDownMenuNode), dpi As Single, padX As Single) As Single

            Dim minW = Values.MenuTokens.DropDownPanelMinWidth * dpi
            Dim maxW = Values.MenuTokens.DropDownPanelMaxWidth * dpi
            ' The measuring text size never goes below 10.5 pixels, whatever the dpi.
            Dim textSize = System.Math.Max(10.5F, Values.MenuTokens.DropDownTextSize * dpi)
            Dim checkColW = 22.0F * dpi
            Dim iconGap = System.Math.Max(0.0F, 8.0F * dpi)
            Dim shortcutGap = System.Math.Max(10.0F, 12.0F * dpi)
            Dim shortcutMinColW = System.Math.Max(18.0F, 22.0F * dpi)
            Dim maxTextW As Single = 0.0F
            Dim maxShortcutW As Single = 0.0F

            ' The paint is used only for measuring and is disposed at the end of the block; UTF-16
            ' encoding matches .NET strings.
            Using p As New SKPaint
                p.IsAntialias = True
                p.IsDither = True
                p.Style = SKPaintStyle.Fill
                p.TextEncoding = SKTextEncoding.Utf16
                p.TextSize = textSize

                If rows IsNot Nothing Then
                    For Each n In rows
                        ' Separators and null rows add nothing to the width.
                        If n Is Nothing OrElse n.Kind = DRAVOLIODropDownMenuNodeKind.Separator Then
                            Continue For
                        End If

                        Dim txt = If(n.Text, String.Empty)

                        If txt.Length > 0 Then
                            Dim textW = DRAVOLIOShapedText.MeasureWidth(txt, p)
                            If textW > maxTextW Then
                                maxTextW = textW
                            End If
                        End If

                        Dim shortcutTxt = If(n.ShortcutText, String.Empty)

                        If shortcutTxt.Length > 0 Then
                            Dim shortcutW = DRAVOLIOShapedText.MeasureWidth(shortcutTxt, p)
                            If shortcutW > maxShortcutW Then
                                maxShortcutW = shortcutW
                            End If
                        End If
                    Next
                End If
            End Using

            Dim shortcutColW = If(maxShortcutW > 0.0F, shortcutMinColW + maxShortcutW, 0.0F)
            Dim w = padX * 2.0F + iconGap + maxTextW + shortcutColW + checkColW + shortcutGap
            If w < minW Then w = minW
            If w > maxW Then w = maxW
            Return PixelSnap.SnapHalf(w)
        End Function

        ''' <summary>
        ''' Scans from the deepest panel upward, because a submenu may overlap its parent; the first
        ''' panel that contains the point wins. Returns -1 when no panel contains the point or the
        ''' menu is closed.
        ''' </summary>
        Friend Function HitTestLevel(m As DropDownMenuState, ptPx As SKPoint) As Integer

            If m Is Nothing Then
                Return -1
            End If

            If Not m.IsOpen Then
                Return -1
            End If

            If m.PanelRects Is Nothing OrElse m.PanelRects.Count = 0 Then
                Return -1
            End If

            Dim i As Integer

            For i = m.PanelRects.Count - 1 To 0 Step -1

                Dim r = m.PanelRects(i)

                If Not r.IsEmpty AndAlso r.Contains(ptPx.X, ptPx.Y) Then
                    Return i
                End If

            Next

            Return -1
        End Function

        ''' <summary>
        ''' Returns the panel level under the point, -2 when the point lies only inside a bridge
        ''' band between a parent and its open submenu, or -1 otherwise, so callers can tell that
        ''' gap apart from empty space.
        ''' </summary>
        Friend Function HitTestLevelOrBridge(m As DropDownMenuState, ptPx As SKPoint, dpi As Single) As Integer

            Dim direct = HitTestLevel(m, ptPx)

            If direct >= 0 Then
                Return direct
            End If

            If IsPointInsideAnySubMenuBridge(m, ptPx, dpi) Then
                Return -2
            End If

            Return -1
        End Function

        ''' <summary>
        ''' Maps a point to a row index in one panel. Returns -1 when the point is outside that
        ''' panel, inside its vertical padding, or below the last row. Separator rows are returned
        ''' like any other row.
        ''' </summary>
        Friend Function HitTestRowAtLevel(m As DropDownMenuState, level As Integer, ptPx As SKPoint, dpi As Single) As Integer

            If m Is Nothing Then
                Return -1
            End If

            If Not m.IsOpen Then
                Return -1
            End If

            dpi = PixelSnap.SafeDpi(dpi)

            If m.PanelRects Is Nothing OrElse level < 0 OrElse level >= m.PanelRects.Count Then
                Return -1
            End If

            Dim r = m.PanelRects(level)

            If r.IsEmpty OrElse Not r.Contains(ptPx.X, ptPx.Y) Then
                Return -1
            End If

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = Nothing

            If m.LevelRows IsNot Nothing AndAlso level < m.LevelRows.Count Then
                rows = m.LevelRows(level)
            End If

            If rows Is Nothing OrElse rows.Count = 0 Then
                Return -1
            End If

            Dim pad = Values.MenuTokens.DropDownPanelPadY * dpi
            Dim contentTop = r.Top + pad
            Dim contentBottom = r.Bottom - pad

            If ptPx.Y < contentTop OrElse ptPx.Y > contentBottom Then
                Return -1
            End If

            ' Converts to content coordinates by adding the scroll offset. Example: content top
            ' 104, point y 130 and scroll 20 give 46, which with 24-pixel rows falls in row 1 (24
            ' to 48).
            Dim yLocal = (ptPx.Y - contentTop) + m.GetScrollOffsetPx(level)

            If yLocal < 0.0F Then
                Return -1
            End If

            Dim rowTop As Single = 0.0F
            Dim i As Integer

            For i = 0 To rows.Count - 1

                Dim rowH = GetRowHeightPx(rows(i), dpi)

                ' A row's top edge is inclusive and its bottom edge exclusive, so a point exactly
                ' on a boundary belongs to the lower row.
                If yLocal >= rowTop AndAlso yLocal < rowTop + rowH Then
                    Return i
                End If

                rowTop += rowH

            Next

            Return -1
        End Function

        ''' <summary>
        ''' Adds deltaPx to this level's offset, then clamps it to the range from the last
        ''' UpdateLayout. Returns True only if the offset moved by more than 0.01, so scrolling past
        ''' either end reports no change.
        ''' </summary>
        Friend Function ScrollLevel(m As DropDownMenuState, level As Integer, deltaPx As Single, dpi As Single) As Boolean

            If m Is Nothing Then
                Return False
            End If

            If level < 0 OrElse level >= m.PanelRects.Count Then
                Return False
            End If

            Dim old = m.GetScrollOffsetPx(level)
            Dim newOffset = old + deltaPx
            m.SetScrollOffsetPx(level, newOffset)
            ClampScrollForLevel(m, level, m.PanelRects(level), dpi)
            Return Math.Abs(m.GetScrollOffsetPx(level) - old) > 0.01F
        End Function

        ''' <summary>
        ''' Scrolls by the least amount that brings the whole row into the panel's padded viewport.
        ''' A row above the view is aligned to the top, a row below is aligned to the bottom, and a
        ''' fully visible row leaves the offset unchanged. Example: viewport 100, offset 0 and a row
        ''' spanning 120 to 144 set the offset to 44. Returns whether the offset changed.
        ''' </summary>
        Friend Function EnsureRowVisible(m As DropDownMenuState, level As Integer, rowIndex As Integer, dpi As Single) As Boolean

            If m Is Nothing Then
                Return False
            End If

            If level < 0 OrElse level >= m.PanelRects.Count Then
                Return False
            End If

            If level >= m.LevelRows.Count Then
                Return False
            End If

            Dim rows = m.LevelRows(level)

            If rows Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= rows.Count Then
                Return False
            End If

            dpi = PixelSnap.SafeDpi(dpi)
            Dim p = m.PanelRects(level)

            If p.IsEmpty Then
                Return False
            End If

            Dim pad = Values.MenuTokens.DropDownPanelPadY * dpi
            Dim viewportH = Math.Max(0.0F, p.Height - pad * 2.0F)

            ' A panel no taller than its padding plus one pixel has no room to scroll a row into.
            If viewportH <= 1.0F Then
                Return False
            End If

            Dim rowTop = GetRowTopOffsetPx(rows, rowIndex, dpi)
            Dim rowBottom = rowTop + GetRowHeightPx(rows(rowIndex), dpi)
            Dim oldOffset = m.GetScrollOffsetPx(level)
            Dim newOffset = oldOffset

            If rowTop < newOffset Then
                newOffset = rowTop
            ElseIf rowBottom > newOffset + viewportH Then
                newOffset = rowBottom - viewportH
            End If

            m.SetScrollOffsetPx(level, newOffset)
            ClampScrollForLevel(m, level, p, dpi)
            Return Math.Abs(m.GetScrollOffsetPx(level) - oldOffset) > 0.01F
        End Function

        ''' <summary>
        ''' Checks the bridge of every submenu level; level 0 has no parent and therefore no bridge.
        ''' </summary>
        Friend Function IsPointInsideAnySubMenuBridge(m As DropDownMenuState, ptPx As SKPoint, dpi As Single) As Boolean

            If m Is Nothing Then
                Return False
            End If

            If Not m.IsOpen Then
                Return False
            End If

            If m.PanelRects Is Nothing OrElse m.LevelRows Is Nothing Then
                Return False
            End If

            If m.PanelRects.Count <= 1 Then
                Return False
            End If

            dpi = PixelSnap.SafeDpi(dpi)
            Dim i As Integer

            For i = 1 To m.PanelRects.Count - 1

                Dim bridge = BuildSubMenuBridgeRect(m, i, dpi)

                If Not bridge.IsEmpty AndAlso bridge.Contains(ptPx.X, ptPx.Y) Then
                    Return True
                End If

            Next

            Return False
        End Function

        ''' <summary>
        ''' Builds the band that links the opened row in the parent to the child panel at this
        ''' level. It spans horizontally between the parent and child edges that face each other,
        ''' and vertically from the higher of the opened row top and child top to the lower of their
        ''' bottoms, widened by marginX and marginY. Returns empty when the level has no parent, no
        ''' open submenu row, or an empty panel.
        ''' </summary>
        Friend Function BuildSubMenuBridgeRect(m As DropDownMenuState, level As Integer, dpi As Single) As SKRect

            If m Is Nothing OrElse level <= 0 Then
                Return SKRect.Empty
            End If

            If m.PanelRects Is Nothing OrElse m.LevelRows Is Nothing Then
                Return SKRect.Empty
            End If

            If level >= m.PanelRects.Count Then
                Return SKRect.Empty
            End If

            If level - 1 >= m.LevelRows.Count Then
                Return SKRect.Empty
            End If

            dpi = PixelSnap.SafeDpi(dpi)
            Dim parentPanel = m.PanelRects(level - 1)
            Dim childPanel = m.PanelRects(level)

            If parentPanel.IsEmpty OrElse childPanel.IsEmpty Then
                Return SKRect.Empty
            End If

            Dim parentRows = m.LevelRows(level - 1)

            If parentRows Is Nothing OrElse parentRows.Count = 0 Then
                Return SKRect.Empty
            End If

            Dim parentOpenIndex = GetOpenIndex(m, level - 1)

            If parentOpenIndex < 0 OrElse parentOpenIndex >= parentRows.Count Then
                Return SKRect.Empty
            End If

            Dim parentOpenNode = parentRows(parentOpenIndex)

            If parentOpenNode Is Nothing OrElse parentOpenNode.Kind <> DRAVOLIODropDownMenuNodeKind.SubMenu Then
                Return SKRect.Empty
            End If

            Dim pad = Values.MenuTokens.DropDownPanelPadY * dpi
            Dim marginX = Math.Max(6.0F, 8.0F * dpi)
            Dim marginY = Math.Max(8.0F, 10.0F * dpi)
            ' Screen position of the opened row, using the parent's scroll offset, so the band
            ' follows the row as the parent scrolls.
            Dim openedRowTop = parentPanel.Top + pad + GetRowTopOffsetPx(parentRows, parentOpenIndex, dpi) - m.GetScrollOffsetPx(level - 1)
            Dim openedRowBottom = openedRowTop + GetRowHeightPx(parentOpenNode, dpi)
            ' The band covers the gap on whichever side the child sits, so a child flipped to the
            ' left of its parent bridges its own right edge to the parent's left edge.
            Dim onRight As Boolean = childPanel.MidX >= parentPanel.MidX
            ' Min and Max keep the band valid when the panels overlap. Example: parent right 300
            ' and child left 298 give a band from 298 − marginX to 300 + marginX.
            Dim left = Math.Min(If(onRight, parentPanel.Right, childPanel.Right), If(onRight, childPanel.Left, parentPanel.Left)) - marginX
            Dim right = Math.Max(If(onRight, parentPanel.Right, childPanel.Right), If(onRight, childPanel.Left, parentPanel.Left)) + marginX
            Dim top = Math.Min(openedRowTop, childPanel.Top) - marginY
            Dim bottom = Math.Max(openedRowBottom, childPanel.Bottom) + marginY

            If right <= left OrElse bottom <= top Then
                Return SKRect.Empty
            End If

            Return PixelSnap.SnapRectHalf(New SKRect(left, top, right, bottom))
        End Function

        ''' <summary>
        ''' Clamps this level's offset to the range from 0 to content height minus the padded panel
        ''' height. A level with no recorded content height is treated as zero, which forces its
        ''' offset to 0. Example: content 400, panel 288 and pad 4 give a viewport of 280 and a
        ''' maximum scroll of 120.
        ''' </summary>
        Private Shared Sub ClampScrollForLevel(m As DropDownMenuState, level As Integer, panel As SKRect, dpi As Single)

            If m Is Nothing OrElse level < 0 Then
                Return
            End If

            m.EnsureScrollLevel(level)

            Dim contentH As Single = 0.0F

            If level < m.LevelContentHeightsPx.Count Then
                contentH = m.LevelContentHeightsPx(level)
            End If

            Dim pad = Values.MenuTokens.DropDownPanelPadY * PixelSnap.SafeDpi(dpi)
            Dim viewportH = Math.Max(0.0F, panel.Height - pad * 2.0F)
            Dim maxScroll = Math.Max(0.0F, contentH - viewportH)
            Dim v = m.GetScrollOffsetPx(level)

            If v > maxScroll Then v = maxScroll
            If v < 0.0F Then v = 0.0F
            m.SetScrollOffsetPx(level, v)

        End Sub

        ''' <summary>
        ''' Sums the heights of the rows before idx, in content coordinates. An idx of zero or less
        ''' gives 0, and an idx past the end gives the total height of all rows.
        ''' </summary>
        Friend Shared Function GetRowTopOffsetPx(rows As List(Of DRAVOLIODropDownMenuNode), idx As Integer, dpi As Single) As Single

            If rows Is Nothing OrElse rows.Count = 0 OrElse idx <= 0 Then
                Return 0.0F
            End If

            Dim top As Single = 0.0F
            Dim i As Integer

            For i = 0 To Math.Min(idx, rows.Count) - 1
                top += GetRowHeightPx(rows(i), dpi)
            Next

            Return top
        End Function

        ''' <summary>
        ''' A null node counts as a full row here.
        ''' </summary>
        Friend Shared Function GetRowHeightPx(node As DRAVOLIODropDownMenuNode, dpi As Single) As Single

            dpi = PixelSnap.SafeDpi(dpi)
            Dim rowH = Values.MenuTokens.DropDownRowHeight * dpi
            Dim sepH = Values.MenuTokens.DropDownSeparatorHeight * dpi

            If node IsNot Nothing AndAlso node.Kind = DRAVOLIODropDownMenuNodeKind.Separator Then
                Return sepH
            End If

            Return rowH
        End Function

        ''' <summary>
        ''' OpenPath holds, for each level, the index of the opened row within that level's rows. A
        ''' level beyond its length gives -1, which ends the cascade in UpdateLayout.
        ''' </summary>
        Friend Function GetOpenIndex(m As DropDownMenuState, level As Integer) As Integer

            If m Is Nothing OrElse m.OpenPath Is Nothing Then
                Return -1
            End If

            If level < 0 OrElse level >= m.OpenPath.Count Then
                Return -1
            End If

            Return m.OpenPath(level)
        End Function

    End Class

End Namespace
