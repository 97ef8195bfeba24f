' Computes the pixel rectangle a float should occupy from its request and presentation settings.
' ResolveBoundsPx normalizes the request's available, initial and anchor rectangles. It uses the
' request's own available area when that has area and the host's otherwise, then dispatches on the
' placement to one resolver. Resolvers take only the size of the initial rectangle, except in
' fallbacks, where it is returned unchanged. Centered and anchored results are pulled inside the
' available area by ClampToAvailablePx.
Imports SkiaSharp

Namespace JalriRex.FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatPresentationEngine

    Public Function ResolveBoundsPx(
        resolvedRequest As DRAVOLIOFloatResolvedRequest,
        hostAvailableBoundsPx As SKRect) As SKRect

        ' A missing resolved request or request yields SKRect.Empty. A missing presentation is
        ' replaced by a new default DRAVOLIOFloatPresentation.
        If resolvedRequest Is Nothing OrElse resolvedRequest.Request Is Nothing Then
            Return SKRect.Empty
        End If

        Dim request = resolvedRequest.Request
        Dim presentation = If(resolvedRequest.Presentation, New DRAVOLIOFloatPresentation())

        Dim availablePx = NormalizeRect(request.AvailableBoundsPx)
        If Not HasArea(availablePx) Then
            availablePx = NormalizeRect(hostAvailableBoundsPx)
        End If

        Dim initialPx = NormalizeRect(request.InitialBoundsPx)
        Dim anchorPx = NormalizeRect(request.AnchorRectPx)

        Select Case presentation.Placement
            Case DRAVOLIOFloatPlacement.Fullscreen
                Return ResolveFullscreenPx(availablePx, initialPx)

            Case DRAVOLIOFloatPlacement.Center
                Return ResolveCenterPx(availablePx, initialPx)

            Case DRAVOLIOFloatPlacement.DockLeft
                Return ResolveDockLeftPx(availablePx, initialPx)

            Case DRAVOLIOFloatPlacement.DockRight
                Return ResolveDockRightPx(availablePx, initialPx)

            Case DRAVOLIOFloatPlacement.DockTop
                Return ResolveDockTopPx(availablePx, initialPx)

            Case DRAVOLIOFloatPlacement.DockBottom
                Return ResolveDockBottomPx(availablePx, initialPx)

            Case DRAVOLIOFloatPlacement.AnchorBelow
                Return ResolveAnchorBelowPx(availablePx, initialPx, anchorPx)

            Case DRAVOLIOFloatPlacement.AnchorAbove
                Return ResolveAnchorAbovePx(availablePx, initialPx, anchorPx)

            Case DRAVOLIOFloatPlacement.AnchorLeft
                Return ResolveAnchorLeftPx(availablePx, initialPx, anchorPx)

            Case DRAVOLIOFloatPlacement.AnchorRight
                Return ResolveAnchorRightPx(availablePx, initialPx, anchorPx)

            ' Any placement not listed above is treated as Center.
            Case Else
                Return ResolveCenterPx(availablePx, initialPx)
        End Select

    End Function

    Private Shared Function ResolveFullscreenPx(
        availablePx As SKRect,
        initialPx As SKRect) As SKRect

        ' Fills the available area. The initial rectangle is used only when there is no available
        ' area.
        If HasArea(availablePx) Then
            Return availablePx
        End If

        Return initialPx

    End Function

    Private Shared Function ResolveCenterPx(
        availablePx As SKRect,
        initialPx As SKRect) As SKRect

        ' With no initial size, the float fills the available area, or is empty if neither has
        ' area. With no available area, the initial rectangle is returned unchanged, position
        ' included.
        If Not HasArea(initialPx) Then
            If HasArea(availablePx) Then
                Return availablePx
            End If

            Return SKRect.Empty
        End If

        If Not HasArea(availablePx) Then
            Return initialPx
        End If

        ' The size is capped to the available area and centered. For example, available (0, 0,
        ' 800, 600) and an initial 300 x 200 give x = 250, y = 200, so the rectangle is (250, 200,
        ' 550, 400), which the clamp leaves as is.
        Dim w = Math.Min(initialPx.Width, availablePx.Width)
        Dim h = Math.Min(initialPx.Height, availablePx.Height)
        Dim x = availablePx.Left + ((availablePx.Width - w) / 2.0!)
        Dim y = availablePx.Top + ((availablePx.Height - h) / 2.0!)

        Dim rect As New SKRect(x, y, x + w, y + h)
        Return ClampToAvailablePx(rect, availablePx)

    End Function

    Private Shared Function ResolveDockLeftPx(
        availablePx As SKRect,
        initialPx As SKRect) As SKRect

        If Not HasArea(availablePx) Then
            Return initialPx
        End If

        ' Takes the full available height and the initial width capped to the available width, or
        ' the full width when the initial rectangle has no area.
        Dim w = If(HasArea(initialPx), Math.Min(initialPx.Width, availablePx.Width), availablePx.Width)
        Return New SKRect(availablePx.Left, availablePx.Top, availablePx.Left + w, availablePx.Bottom)

    End Function

    Private Shared Function ResolveDockRightPx(
        availablePx As SKRect,
        initialPx As SKRect) As SKRect

        If Not HasArea(availablePx) Then
            Return initialPx
        End If

        Dim w = If(HasArea(initialPx), Math.Min(initialPx.Width, availablePx.Width), availablePx.Width)
        ' For example, available (0, 0, 800, 600) and an initial width of 250 give (550, 0, 800,
        ' 600).
        Dim x = availablePx.Right - w
        Return New SKRect(x, availablePx.Top, availablePx.Right, availablePx.Bottom)

    End Function

    Private Shared Function ResolveDockTopPx(
        availablePx As SKRect,
        initialPx As SKRect) As SKRect

        If Not HasArea(availablePx) Then
            Return initialPx
        End If

        ' Same rule as the left and right docks with the axes swapped: full width, and a height
        ' from the initial rectangle capped to the available height.
        Dim h = If(HasArea(initialPx), Math.Min(initialPx.Height, availablePx.Height), availablePx.Height)
        Return New SKRect(availablePx.Left, availablePx.Top, availablePx.Right, availablePx.Top + h)

    End Function

    Private Shared Function ResolveDockBottomPx(
        availablePx As SKRect,
        initialPx As SKRect) As SKRect

        If Not HasArea(availablePx) Then
            Return initialPx
        End If

        Dim h = If(HasArea(initialPx), Math.Min(initialPx.Height, availablePx.Height), availablePx.Height)
        Dim y = availablePx.Bottom - h
        Return New SKRect(availablePx.Left, y, availablePx.Right, availablePx.Bottom)

    End Function

    Private Shared Function ResolveAnchorBelowPx(
        availablePx As SKRect,
        initialPx As SKRect,
        anchorPx As SKRect) As SKRect

        ' Without an initial size or an anchor with area, the float is centered instead.
        If Not HasArea(initialPx) Then
            Return ResolveCenterPx(availablePx, initialPx)
        End If

        If Not HasArea(anchorPx) Then
            Return ResolveCenterPx(availablePx, initialPx)
        End If

        ' The float is placed directly under the anchor with left edges aligned. There is no flip
        ' to the other side; the clamp only shifts it. For example, available (0, 0, 800, 600),
        ' anchor (700, 500, 760, 520) and initial 200 x 150 give (700, 520, 900, 670), which the
        ' clamp moves to (600, 450, 800, 600).
        Dim rect As New SKRect(
            anchorPx.Left,
            anchorPx.Bottom,
            anchorPx.Left + initialPx.Width,
            anchorPx.Bottom + initialPx.Height)

        Return ClampToAvailablePx(rect, availablePx)

    End Function

    Private Shared Function ResolveAnchorAbovePx(
        availablePx As SKRect,
        initialPx As SKRect,
        anchorPx As SKRect) As SKRect

        If Not HasArea(initialPx) Then
            Return ResolveCenterPx(availablePx, initialPx)
        End If

        If Not HasArea(anchorPx) Then
            Return ResolveCenterPx(availablePx, initialPx)
        End If

        ' The bottom edge sits on the anchor's top edge, with left edges aligned.
        Dim rect As New SKRect(
            anchorPx.Left,
            anchorPx.Top - initialPx.Height,
            anchorPx.Left + initialPx.Width,
            anchorPx.Top)

        Return ClampToAvailablePx(rect, availablePx)

    End Function

    Private Shared Function ResolveAnchorLeftPx(
        availablePx As SKRect,
        initialPx As SKRect,
        anchorPx As SKRect) As SKRect

        If Not HasArea(initialPx) Then
            Return ResolveCenterPx(availablePx, initialPx)
        End If

        If Not HasArea(anchorPx) Then
            Return ResolveCenterPx(availablePx, initialPx)
        End If

        ' The right edge sits on the anchor's left edge, with top edges aligned.
        Dim rect As New SKRect(
            anchorPx.Left - initialPx.Width,
            anchorPx.Top,
            anchorPx.Left,
            anchorPx.Top + initialPx.Height)

        Return ClampToAvailablePx(rect, availablePx)

    End Function

    Private Shared Function ResolveAnchorRightPx(
        availablePx As SKRect,
        initialPx As SKRect,
        anchorPx As SKRect) As SKRect

        If Not HasArea(initialPx) Then
            Return ResolveCenterPx(availablePx, initialPx)
        End If

        If Not HasArea(anchorPx) Then
            Return ResolveCenterPx(availablePx, initialPx)
        End If

        ' The left edge sits on the anchor's right edge, with top edges aligned.
        Dim rect As New SKRect(
            anchorPx.Right,
            anchorPx.Top,
            anchorPx.Right + initialPx.Width,
            anchorPx.Top + initialPx.Height)

        Return ClampToAvailablePx(rect, availablePx)

    End Function

    Private Shared Function ClampToAvailablePx(
        rectPx As SKRect,
        availablePx As SKRect) As SKRect

        If Not HasArea(rectPx) Then
            Return SKRect.Empty
        End If

        If Not HasArea(availablePx) Then
            Return rectPx
        End If

        ' The size is capped first. That way, after the rectangle is pushed right or down past the
        ' left and top edges, the right and bottom corrections cannot move it back outside them. A
        ' rectangle with no area becomes SKRect.Empty, and with no available area the rectangle is
        ' returned unchanged.
        Dim w = Math.Min(rectPx.Width, availablePx.Width)
        Dim h = Math.Min(rectPx.Height, availablePx.Height)

        Dim x = rectPx.Left
        Dim y = rectPx.Top

        If x < availablePx.Left Then
            x = availablePx.Left
        End If

        If y < availablePx.Top Then
            y = availablePx.Top
        End If

        If x + w > availablePx.Right Then
            x = availablePx.Right - w
        End If

        If y + h > availablePx.Bottom Then
            y = availablePx.Bottom - h
        End If

        Return New SKRect(x, y, x + w, y + h)

    End Function

    Private Shared Function NormalizeRect(rect As SKRect) As SKRect

        ' Reversed edges are swapped, so (100, 50, 20, 10) becomes (20, 10, 100, 50). A rectangle
        ' given by opposite corners in any order still has area.
        Dim left = Math.Min(rect.Left, rect.Right)
        Dim right = Math.Max(rect.Left, rect.Right)
        Dim top = Math.Min(rect.Top, rect.Bottom)
        Dim bottom = Math.Max(rect.Top, rect.Bottom)

        Return New SKRect(left, top, right, bottom)

    End Function

    Private Shared Function HasArea(rect As SKRect) As Boolean

        ' Both extents must be strictly positive. A zero-width or zero-height rectangle, including
        ' SKRect.Empty, counts as having no area.
        Return rect.Width > 0! AndAlso rect.Height > 0!

    End Function

End Class
End Namespace
