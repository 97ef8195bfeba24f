' Turns a resolved Float request into one host-local pixel rectangle. ResolveBoundsPx normalizes
' the request's available, initial and anchor rectangles, picks which available area to use, and
' hands them to one private resolver chosen by the presentation's placement. A resolver that lacks
' the input it needs falls back: an anchored or explicit placement with no usable initial size or
' anchor is centered, and centering with no initial size fills the available area. Centered,
' explicit and anchored results pass through ClampToAvailablePx. The class has no fields, so calls
' share no state and may run in any order.
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' Resolves Float presentation geometry in host-local pixel coordinates.
    ''' 
    ''' This class is stateless and contains the only placement rules used by the
    ''' Float host. Public APIs and component code request a placement; they must
    ''' not implement their own coordinate math.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatPresentationEngine
        ''' <summary>
        ''' Resolves bounds for a host-resolved request.
        ''' </summary>
        Friend Function ResolveBoundsPx(ByVal resolvedRequest As DRAVOLIOFloatResolvedRequest,
                                        ByVal hostAvailableBoundsPx As SKRect) As SKRect
            ' A missing resolved request or inner request yields SKRect.Empty rather than an
            ' exception, and the host then caches that empty rectangle as the record's bounds.
            If resolvedRequest Is Nothing OrElse resolvedRequest.Request Is Nothing Then Return SKRect.Empty

            Dim request As DRAVOLIOFloatRequest = resolvedRequest.Request
            ' A missing presentation is replaced by a default-constructed one, so its default
            ' Placement decides which resolver runs.
            Dim presentation As DRAVOLIOFloatPresentation = If(resolvedRequest.Presentation, New DRAVOLIOFloatPresentation())
            Dim availablePx As SKRect = NormalizeRect(request.AvailableBoundsPx)

            ' The request's own available area wins. The host area applies only when the request's
            ' area has zero width or height, as SKRect.Empty does. For example, request 0,0,0,0
            ' with host 0,0,800,600 resolves against 0,0,800,600.
            If Not HasArea(availablePx) Then availablePx = NormalizeRect(hostAvailableBoundsPx)

            ' Normalizing swaps inverted edges, so a rectangle given as 100,50,20,10 becomes
            ' 20,10,100,50, and Width and Height are never negative in the resolvers.
            Dim initialPx As SKRect = NormalizeRect(request.InitialBoundsPx)
            Dim anchorPx As SKRect = NormalizeRect(request.AnchorRectPx)

            Select Case presentation.Placement
                Case DRAVOLIOFloatPlacement.Fullscreen
                    Return ResolveFullscreenPx(availablePx, initialPx)
                Case DRAVOLIOFloatPlacement.ExplicitBounds
                    Return ResolveExplicitBoundsPx(availablePx, initialPx)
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
                ' Placement values not listed above are centered.
                Case Else
                    Return ResolveCenterPx(availablePx, initialPx)
            End Select
        End Function

        ''' <summary>
        ''' When space is available, Fullscreen ignores the initial size entirely. The initial
        ''' rectangle is returned only when there is no available area.
        ''' </summary>
        Private Shared Function ResolveFullscreenPx(ByVal availablePx As SKRect, ByVal initialPx As SKRect) As SKRect
            If HasArea(availablePx) Then Return availablePx
            Return initialPx
        End Function

        ''' <summary>
        ''' Explicit bounds keep both the initial position and the initial size and are only
        ''' clamped. Without an initial size they are centered, which then fills the available area.
        ''' </summary>
        Private Shared Function ResolveExplicitBoundsPx(ByVal availablePx As SKRect, ByVal initialPx As SKRect) As SKRect
            If Not HasArea(initialPx) Then Return ResolveCenterPx(availablePx, initialPx)
            If Not HasArea(availablePx) Then Return initialPx
            Return ClampToAvailablePx(initialPx, availablePx)
        End Function

        Private Shared Function ResolveCenterPx(ByVal availablePx As SKRect, ByVal initialPx As SKRect) As SKRect
            If Not HasArea(initialPx) Then
                If HasArea(availablePx) Then Return availablePx
                Return SKRect.Empty
            End If

            If Not HasArea(availablePx) Then Return initialPx

            ' The size is capped to the available area and then centered. With available
            ' 0,0,800,600 and initial 1000x200, the width becomes 800 and the top 200, giving
            ' 0,200,800,400.
            Dim width As Single = Math.Min(initialPx.Width, availablePx.Width)
            Dim height As Single = Math.Min(initialPx.Height, availablePx.Height)
            Dim left As Single = availablePx.Left + (availablePx.Width - width) / 2.0F
            Dim top As Single = availablePx.Top + (availablePx.Height - height) / 2.0F
            Return ClampToAvailablePx(New SKRect(left, top, left + width, top + height), availablePx)
        End Function

        ''' <summary>
        ''' Docked rectangles span the full available height, here pinned to the left edge. The
        ''' width comes from the initial size, capped at the available width, and fills the whole
        ''' width when there is no initial size. The initial position is ignored.
        ''' </summary>
        Private Shared Function ResolveDockLeftPx(ByVal availablePx As SKRect, ByVal initialPx As SKRect) As SKRect
            If Not HasArea(availablePx) Then Return initialPx
            Dim width As Single = If(HasArea(initialPx), Math.Min(initialPx.Width, availablePx.Width), availablePx.Width)
            Return New SKRect(availablePx.Left, availablePx.Top, availablePx.Left + width, availablePx.Bottom)
        End Function

        ''' <summary>
        ''' With available 0,0,800,600 and initial width 300, the result is 500,0,800,600.
        ''' </summary>
        Private Shared Function ResolveDockRightPx(ByVal availablePx As SKRect, ByVal initialPx As SKRect) As SKRect
            If Not HasArea(availablePx) Then Return initialPx
            Dim width As Single = If(HasArea(initialPx), Math.Min(initialPx.Width, availablePx.Width), availablePx.Width)
            Return New SKRect(availablePx.Right - width, availablePx.Top, availablePx.Right, availablePx.Bottom)
        End Function

        ''' <summary>
        ''' Top and bottom docks mirror the left and right docks on the vertical axis: full
        ''' available width, height taken from the initial size.
        ''' </summary>
        Private Shared Function ResolveDockTopPx(ByVal availablePx As SKRect, ByVal initialPx As SKRect) As SKRect
            If Not HasArea(availablePx) Then Return initialPx
            Dim height As Single = If(HasArea(initialPx), Math.Min(initialPx.Height, availablePx.Height), availablePx.Height)
            Return New SKRect(availablePx.Left, availablePx.Top, availablePx.Right, availablePx.Top + height)
        End Function

        Private Shared Function ResolveDockBottomPx(ByVal availablePx As SKRect, ByVal initialPx As SKRect) As SKRect
            If Not HasArea(availablePx) Then Return initialPx
            Dim height As Single = If(HasArea(initialPx), Math.Min(initialPx.Height, availablePx.Height), availablePx.Height)
            Return New SKRect(availablePx.Left, availablePx.Bottom - height, availablePx.Right, availablePx.Bottom)
        End Function

        ''' <summary>
        ''' Only the initial size is used; the position comes from the anchor. Here the top edge
        ''' sits on the anchor's bottom and the left edges align. The clamp can push the result back
        ''' over the anchor. With anchor 700,500,780,520, initial 200x150 and available 0,0,800,600,
        ''' the raw 700,520,900,670 becomes 600,450,800,600.
        ''' </summary>
        Private Shared Function ResolveAnchorBelowPx(ByVal availablePx As SKRect, ByVal initialPx As SKRect, ByVal anchorPx As SKRect) As SKRect
            If Not HasArea(initialPx) Then Return ResolveCenterPx(availablePx, initialPx)
            If Not HasArea(anchorPx) Then Return ResolveCenterPx(availablePx, initialPx)

            Return ClampToAvailablePx(New SKRect(anchorPx.Left, anchorPx.Bottom, anchorPx.Left + initialPx.Width, anchorPx.Bottom + initialPx.Height), availablePx)
        End Function

        ''' <summary>
        ''' The bottom edge sits on the anchor's top, left-aligned with the anchor.
        ''' </summary>
        Private Shared Function ResolveAnchorAbovePx(ByVal availablePx As SKRect, ByVal initialPx As SKRect, ByVal anchorPx As SKRect) As SKRect
            If Not HasArea(initialPx) Then Return ResolveCenterPx(availablePx, initialPx)
            If Not HasArea(anchorPx) Then Return ResolveCenterPx(availablePx, initialPx)

            Return ClampToAvailablePx(New SKRect(anchorPx.Left, anchorPx.Top - initialPx.Height, anchorPx.Left + initialPx.Width, anchorPx.Top), availablePx)
        End Function

        ''' <summary>
        ''' The right edge touches the anchor's left edge, top-aligned with the anchor.
        ''' </summary>
        Private Shared Function ResolveAnchorLeftPx(ByVal availablePx As SKRect, ByVal initialPx As SKRect, ByVal anchorPx As SKRect) As SKRect
            If Not HasArea(initialPx) Then Return ResolveCenterPx(availablePx, initialPx)
            If Not HasArea(anchorPx) Then Return ResolveCenterPx(availablePx, initialPx)

            Return ClampToAvailablePx(New SKRect(anchorPx.Left - initialPx.Width, anchorPx.Top, anchorPx.Left, anchorPx.Top + initialPx.Height), availablePx)
        End Function

        ''' <summary>
        ''' The left edge touches the anchor's right edge, top-aligned with the anchor.
        ''' </summary>
        Private Shared Function ResolveAnchorRightPx(ByVal availablePx As SKRect, ByVal initialPx As SKRect, ByVal anchorPx As SKRect) As SKRect
            If Not HasArea(initialPx) Then Return ResolveCenterPx(availablePx, initialPx)
            If Not HasArea(anchorPx) Then Return ResolveCenterPx(availablePx, initialPx)

            Return ClampToAvailablePx(New SKRect(anchorPx.Right, anchorPx.Top, anchorPx.Right + initialPx.Width, anchorPx.Top + initialPx.Height), availablePx)
        End Function

        ''' <summary>
        ''' The size is shrunk to fit first. Then left and top are pushed inward, and right and
        ''' bottom are pulled back. Because the width never exceeds the available width, the
        ''' pull-back cannot move the left edge past availablePx.Left; the same holds vertically.
        ''' </summary>
        Private Shared Function ClampToAvailablePx(ByVal rectPx As SKRect, ByVal availablePx As SKRect) As SKRect
            If Not HasArea(rectPx) Then Return SKRect.Empty
            If Not HasArea(availablePx) Then Return rectPx

            Dim width As Single = Math.Min(rectPx.Width, availablePx.Width)
            Dim height As Single = Math.Min(rectPx.Height, availablePx.Height)
            Dim left As Single = rectPx.Left
            Dim top As Single = rectPx.Top
            If left < availablePx.Left Then left = availablePx.Left
            If top < availablePx.Top Then top = availablePx.Top
            If left + width > availablePx.Right Then left = availablePx.Right - width
            If top + height > availablePx.Bottom Then top = availablePx.Bottom - height
            Return New SKRect(left, top, left + width, top + height)
        End Function

        Private Shared Function NormalizeRect(ByVal rect As SKRect) As SKRect
            Dim left As Single = Math.Min(rect.Left, rect.Right)
            Dim right As Single = Math.Max(rect.Left, rect.Right)
            Dim top As Single = Math.Min(rect.Top, rect.Bottom)
            Dim bottom As Single = Math.Max(rect.Top, rect.Bottom)
            Return New SKRect(left, top, right, bottom)
        End Function

        ''' <summary>
        ''' Both dimensions must be strictly positive. Comparisons with NaN are false, so a
        ''' rectangle containing NaN counts as having no area.
        ''' </summary>
        Private Shared Function HasArea(ByVal rect As SKRect) As Boolean
            Return rect.Width > 0.0F AndAlso rect.Height > 0.0F
        End Function
    End Class
End Namespace
