' Computes the pixel geometry of a horizontally scrolling tab strip and answers hit-test and
' scroll queries against it. Compute pads the outer bounds into a strip and measures each tab's
' preferred width. When the tabs cannot fit, it reserves nav-button space at both ends. It then
' grows the tabs to fill the space or shrinks them toward ItemMinW, clamps the requested scroll
' offset and places the item rectangles from left to right. The other methods only read the
' returned Metrics, so Compute must run again whenever the bounds, DPI, items, text or scroll
' offset change.
Imports System
Imports System.Collections.Generic
Imports SkiaSharp
Imports JalriRex.Controls
Imports JalriRex.General

Namespace JalriRex.Components
Friend NotInheritable Class DRAVOLIOTabLayout

    ''' <summary>
    ''' All values are device pixels after DPI scaling. ItemRects and ItemOuterRects are indexed
    ''' like the items passed to Compute and are empty when nothing was laid out; with both insets
    ''' at 0 the two arrays hold the same rects.
    ''' </summary>
    Friend Structure Metrics
        Public OuterR As SKRect
        Public StripR As SKRect
        Public ViewportR As SKRect
        Public LeftNavR As SKRect
        Public RightNavR As SKRect

        Public PadX As Single
        Public PadY As Single
        Public Gap As Single
        Public ItemInsetX As Single
        Public ItemInsetY As Single
        Public ItemMinW As Single
        Public ItemH As Single
        Public HairW As Single
        Public TextPadX As Single

        Public ViewportW As Single
        Public ContentW As Single
        Public MaxScrollOffset As Single
        Public EffectiveScrollOffset As Single
        Public HasOverflow As Boolean
        Public ShowLeftNav As Boolean
        Public ShowRightNav As Boolean

        Public ItemRects() As SKRect
        Public ItemOuterRects() As SKRect
    End Structure

    ''' <summary>
    ''' Bounds of 1 px or less return all-zero Metrics, with HairW 0 and empty rect arrays. At dpi
    ''' 1, bounds of 400x40 give a padding of 6 horizontally and 4 vertically, so the strip is
    ''' 388x32 and ItemH is 32.
    ''' </summary>
    Friend Shared Function Compute(fullBoundsPx As SKRect,
                                   dpi As Single,
                                   items As IList(Of DRAVOLIOTabItem),
                                   measureTextWidth As Func(Of String, Single),
                                   requestedScrollOffsetPx As Single) As Metrics

        Dim L As New Metrics()

        L.OuterR = SKRect.Empty
        L.StripR = SKRect.Empty
        L.ViewportR = SKRect.Empty
        L.LeftNavR = SKRect.Empty
        L.RightNavR = SKRect.Empty
        L.PadX = 0F
        L.PadY = 0F
        L.Gap = 0F
        L.ItemInsetX = 0F
        L.ItemInsetY = 0F
        L.ItemMinW = 0F
        L.ItemH = 0F
        L.HairW = 0F
        L.TextPadX = 0F
        L.ViewportW = 0F
        L.ContentW = 0F
        L.MaxScrollOffset = 0F
        L.EffectiveScrollOffset = 0F
        L.HasOverflow = False
        L.ShowLeftNav = False
        L.ShowRightNav = False
        L.ItemRects = Array.Empty(Of SKRect)()
        L.ItemOuterRects = Array.Empty(Of SKRect)()

        If fullBoundsPx.Width <= 1F OrElse fullBoundsPx.Height <= 1F Then
            Return L
        End If

        Dim dpiN As Single = PixelSnap.SafeDpi(dpi)

        L.OuterR = PixelSnap.SnapRectHalf(fullBoundsPx)
        L.PadX = PixelSnap.SnapHalf(6F * dpiN)
        L.PadY = PixelSnap.SnapHalf(4F * dpiN)
        L.Gap = PixelSnap.SnapHalf(6F * dpiN)
        L.ItemInsetX = PixelSnap.SnapHalf(0F * dpiN)
        L.ItemInsetY = PixelSnap.SnapHalf(0F * dpiN)
        L.ItemMinW = PixelSnap.SnapHalf(72F * dpiN)
        ' ItemH is the outer height minus the top and bottom padding, kept at 1 or more.
        L.ItemH = PixelSnap.SnapHalf(Math.Max(1F, L.OuterR.Height - (L.PadY * 2F)))
        L.HairW = PixelSnap.SnapHalf(Math.Max(1F, 1F * dpiN))
        L.TextPadX = PixelSnap.SnapHalf(12F * dpiN)

        Dim stripInset As SKRect = L.OuterR
        stripInset.Inflate(-L.PadX, -L.PadY)
        L.StripR = PixelSnap.SnapRectHalf(stripInset)

        ' Without items or a measuring delegate the viewport is the whole strip and no item rects
        ' exist, so hit tests return -1.
        If items Is Nothing OrElse items.Count <= 0 OrElse measureTextWidth Is Nothing Then
            L.ViewportR = L.StripR
            L.ViewportW = Math.Max(0F, L.StripR.Width)
            Return L
        End If

        Dim n As Integer = items.Count
        Dim preferredWidths(n - 1) As Single
        Dim totalPreferredW As Single = 0F

        For i As Integer = 0 To n - 1
            Dim item As DRAVOLIOTabItem = items(i)
            ' A Nothing item is measured as empty text and still gets at least ItemMinW.
            Dim text As String = If(item IsNot Nothing, item.Text, String.Empty)
            ' At dpi 1 the text gets 12 px of padding on each side: text 30 wide gives 54, which
            ' is raised to the 72 minimum, and text 100 wide gives 124.
            Dim w As Single = Math.Max(0F, measureTextWidth(text)) +
                              (L.TextPadX * 2F) +
                              (L.ItemInsetX * 2F)
            w = Math.Max(L.ItemMinW, PixelSnap.SnapHalf(w))
            preferredWidths(i) = w
            totalPreferredW += w
        Next

        Dim gap As Single = L.Gap * Math.Max(0, n - 1)
        Dim innerW As Single = Math.Max(0F, L.StripR.Width)
        ' Nav buttons are as wide as the strip is tall, with an 18 px minimum: a 32 px tall strip
        ' at dpi 1 gets 32 px buttons and a 3 px gap.
        Dim navW As Single = PixelSnap.SnapHalf(Math.Max(18F, L.StripR.Height))
        Dim navGap As Single = PixelSnap.SnapHalf(Math.Max(2F, 3F * dpiN))
        Dim fullContentW As Single = totalPreferredW + gap

        ' Overflow is judged against the full strip width with 0.5 px of tolerance. When it holds,
        ' both buttons and both gaps come off the viewport, so a 200 px strip leaves a 130 px
        ' viewport.
        If fullContentW > (innerW + 0.5F) Then
            Dim viewportBounds As SKRect = L.StripR
            viewportBounds.Left += navW + navGap
            viewportBounds.Right -= navW + navGap

            L.ViewportR = PixelSnap.SnapRectHalf(viewportBounds)
            L.LeftNavR = PixelSnap.SnapRectHalf(New SKRect(L.StripR.Left,
                                                           L.StripR.Top,
                                                           L.StripR.Left + navW,
                                                           L.StripR.Bottom))
            L.RightNavR = PixelSnap.SnapRectHalf(New SKRect(L.StripR.Right - navW,
                                                            L.StripR.Top,
                                                            L.StripR.Right,
                                                            L.StripR.Bottom))
        Else
            L.ViewportR = L.StripR
            L.LeftNavR = SKRect.Empty
            L.RightNavR = SKRect.Empty
        End If

        L.ViewportW = Math.Max(0F, L.ViewportR.Width)

        Dim itemWidths(n - 1) As Single

        ' Spare width is split evenly. With a 388 px viewport and tabs of 72 and 124 plus a 6 px
        ' gap (202 in all), 186 px is left over, so each tab grows by 93, to 165 and 217.
        If fullContentW <= (L.ViewportW + 0.5F) Then
            Dim extraW As Single = L.ViewportW - fullContentW
            Dim growW As Single = If(n > 0, extraW / n, 0F)

            For i As Integer = 0 To n - 1
                itemWidths(i) = PixelSnap.SnapHalf(preferredWidths(i) + growW)
            Next
        Else
            ' Each tab gives up the same fraction of its width above ItemMinW. The ratio is capped
            ' at 1, so no tab goes below ItemMinW and any width still left over becomes scroll
            ' range. For example, two 124 px tabs in a 130 px viewport have 124 px of overflow and
            ' 104 px of room, so both drop to 72, the content is 150 wide and MaxScrollOffset is
            ' 20.
            Dim overflowW As Single = fullContentW - L.ViewportW
            Dim shrinkRoom As Single = 0F

            For i As Integer = 0 To n - 1
                shrinkRoom += Math.Max(0F, preferredWidths(i) - L.ItemMinW)
            Next

            If shrinkRoom > 0F Then
                Dim shrinkRatio As Single = Math.Min(1F, overflowW / shrinkRoom)
                For i As Integer = 0 To n - 1
                    Dim room As Single = Math.Max(0F, preferredWidths(i) - L.ItemMinW)
                    itemWidths(i) = PixelSnap.SnapHalf(preferredWidths(i) - (room * shrinkRatio))
                Next
            Else
                ' Every tab is already at ItemMinW, so widths stay as preferred and scrolling
                ' takes up the overflow.
                For i As Integer = 0 To n - 1
                    itemWidths(i) = preferredWidths(i)
                Next
            End If
        End If

        Dim totalContentW As Single = gap
        For i As Integer = 0 To n - 1
            totalContentW += itemWidths(i)
        Next

        L.ContentW = PixelSnap.SnapHalf(totalContentW)
        ' HasOverflow depends on the scroll range, not on the nav reservation, so if shrinking
        ' made the tabs fit, it is False even though nav rects were set. Each arrow shows only
        ' when there is more than 0.5 px left to scroll in its direction.
        L.MaxScrollOffset = Math.Max(0F, PixelSnap.SnapHalf(L.ContentW - L.ViewportW))
        L.EffectiveScrollOffset = Clamp(requestedScrollOffsetPx, 0F, L.MaxScrollOffset)
        L.HasOverflow = L.MaxScrollOffset > 0.5F
        L.ShowLeftNav = L.HasOverflow AndAlso L.EffectiveScrollOffset > 0.5F
        L.ShowRightNav = L.HasOverflow AndAlso L.EffectiveScrollOffset < (L.MaxScrollOffset - 0.5F)

        Dim outerRects(n - 1) As SKRect
        Dim innerRects(n - 1) As SKRect
        ' The cursor starts left of the viewport by the scroll offset, so tabs scrolled off the
        ' left have Left below ViewportR.Left; the rects are not clipped to the viewport.
        Dim xCursor As Single = L.ViewportR.Left - L.EffectiveScrollOffset

        For i As Integer = 0 To n - 1
            Dim outerR As New SKRect(xCursor,
                                     L.ViewportR.Top,
                                     xCursor + itemWidths(i),
                                     L.ViewportR.Bottom)
            outerR = PixelSnap.SnapRectHalf(outerR)
            outerRects(i) = outerR

            Dim innerR As SKRect = outerR
            innerR.Inflate(-L.ItemInsetX, -L.ItemInsetY)
            innerRects(i) = PixelSnap.SnapRectHalf(innerR)

            xCursor += itemWidths(i) + L.Gap
        Next

        L.ItemOuterRects = outerRects
        L.ItemRects = innerRects

        Return L
    End Function

    ''' <summary>
    ''' Returns SKRect.Empty for a missing array or an index out of range, -1 included.
    ''' </summary>
    Friend Shared Function ComputeItemRect(lay As Metrics, index As Integer) As SKRect
        If lay.ItemRects Is Nothing Then Return SKRect.Empty
        If index < 0 OrElse index >= lay.ItemRects.Length Then Return SKRect.Empty

        Return lay.ItemRects(index)
    End Function

    ''' <summary>
    ''' Clips each tab to the viewport so parts scrolled out of view do not respond. Slivers of 0.5
    ''' px or less are skipped, and the first tab that contains the point wins.
    ''' </summary>
    Friend Shared Function HitIndex(lay As Metrics, ptPx As SKPoint) As Integer
        If lay.ItemRects Is Nothing OrElse lay.ItemRects.Length <= 0 Then Return -1
        If lay.ViewportR.IsEmpty Then Return -1
        If Not lay.ViewportR.Contains(ptPx.X, ptPx.Y) Then Return -1

        For i As Integer = 0 To lay.ItemRects.Length - 1
            Dim vr As SKRect = Intersect(lay.ItemRects(i), lay.ViewportR)
            If vr.Width <= 0.5F OrElse vr.Height <= 0.5F Then Continue For

            If vr.Contains(ptPx.X, ptPx.Y) Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Checks HasOverflow rather than ShowLeftNav or ShowRightNav, so a reserved button still
    ''' answers hits when its direction cannot scroll any further.
    ''' </summary>
    Friend Shared Function HitNavButton(lay As Metrics, ptPx As SKPoint) As DRAVOLIOTabNavButtonKind
        If lay.HasOverflow Then
            If Not lay.LeftNavR.IsEmpty AndAlso lay.LeftNavR.Contains(ptPx.X, ptPx.Y) Then
                Return DRAVOLIOTabNavButtonKind.LeftButton
            End If

            If Not lay.RightNavR.IsEmpty AndAlso lay.RightNavR.Contains(ptPx.X, ptPx.Y) Then
                Return DRAVOLIOTabNavButtonKind.RightButton
            End If
        End If

        Return DRAVOLIOTabNavButtonKind.None
    End Function

    ''' <summary>
    ''' Scrolls just far enough to bring the tab's nearer edge into view. With the viewport's left
    ''' at 38 and the tab's left at 20, the offset drops by 18; with the viewport's right at 168 and
    ''' the tab's right at 180, it rises by 12. The result is then clamped to 0..MaxScrollOffset.
    ''' </summary>
    Friend Shared Function GetScrollOffsetToRevealItem(lay As Metrics, index As Integer) As Single
        If lay.ItemOuterRects Is Nothing Then Return lay.EffectiveScrollOffset
        If index < 0 OrElse index >= lay.ItemOuterRects.Length Then Return lay.EffectiveScrollOffset
        If lay.ViewportR.IsEmpty Then Return lay.EffectiveScrollOffset

        Dim itemR As SKRect = lay.ItemOuterRects(index)
        Dim nextOffset As Single = lay.EffectiveScrollOffset

        If itemR.Left < lay.ViewportR.Left Then
            nextOffset -= lay.ViewportR.Left - itemR.Left
        ElseIf itemR.Right > lay.ViewportR.Right Then
            nextOffset += itemR.Right - lay.ViewportR.Right
        End If

        Return Clamp(nextOffset, 0F, lay.MaxScrollOffset)
    End Function

    ''' <summary>
    ''' Rects that only touch or do not overlap give SKRect.Empty.
    ''' </summary>
    Private Shared Function Intersect(a As SKRect, b As SKRect) As SKRect
        Dim l As Single = Math.Max(a.Left, b.Left)
        Dim t As Single = Math.Max(a.Top, b.Top)
        Dim r As Single = Math.Min(a.Right, b.Right)
        Dim bt As Single = Math.Min(a.Bottom, b.Bottom)

        If r <= l OrElse bt <= t Then Return SKRect.Empty
        Return New SKRect(l, t, r, bt)
    End Function

    ''' <summary>
    ''' The minimum is tested first, so it wins if it ever exceeds the maximum.
    ''' </summary>
    Private Shared Function Clamp(value As Single,
                                  minValue As Single,
                                  maxValue As Single) As Single
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function

End Class
End Namespace
