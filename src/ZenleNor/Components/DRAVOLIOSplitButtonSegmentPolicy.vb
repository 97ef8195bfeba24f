' Static helpers for the split button. They clean property inputs, split the control's pixel
' bounds into a main segment and a narrower menu segment, hit-test points against those segments,
' and map keys to segment moves or activations. HitTest builds its rectangles through
' ResolveSegmentRects, so a hit test and any caller drawing from that method agree on the geometry
' for the same bounds, dpi and direction. The class holds no state, and its private constructor
' means it is only used through its shared members.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports ZenleNor.Controls
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
''' <summary>Segment geometry and keyboard decisions for the split button.</summary>
Friend NotInheritable Class DRAVOLIOSplitButtonSegmentPolicy

    ''' <summary>
    ''' Private so the class cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function NormalizeText(value As String) As String
        ' Turns Nothing into an empty string, so callers never have to null-check the text.
        Return If(value, String.Empty)
    End Function

    Friend Shared Function NormalizeTooltip(value As String) As String
        Return If(value, String.Empty)
    End Function

    Friend Shared Function NormalizeIntent(value As DRAVOLIOButtonIntent) As DRAVOLIOButtonIntent
        ' IsDefined rejects integers cast into the enum that match no named member, and such
        ' values fall back to Default.
        If [Enum].IsDefined(GetType(DRAVOLIOButtonIntent), value) Then Return value
        Return DRAVOLIOButtonIntent.Default
    End Function

    Friend Shared Function NormalizeIconPlacement(value As DRAVOLIOButtonIconPlacement) As DRAVOLIOButtonIconPlacement
        If [Enum].IsDefined(GetType(DRAVOLIOButtonIconPlacement), value) Then Return value
        Return DRAVOLIOButtonIconPlacement.Left
    End Function

    ''' <summary>
    ''' The segment can act only when the control is both enabled and visible.
    ''' </summary>
    Friend Shared Function CanActivate(isEnabled As Boolean, isVisible As Boolean) As Boolean
        Return isEnabled AndAlso isVisible
    End Function

    Friend Shared Function ResolveSegmentRects(boundsPx As SKRect, dpi As Single, isRightToLeft As Boolean) As DRAVOLIOSplitButtonSegmentRects
        ' The dpi is sanitized first, so the width math below never scales by NaN, zero, a
        ' negative or a fraction.
        dpi = SafeDpi(dpi)
        ' Bounds of 1 px or less in either direction yield a newly constructed rects value with
        ' neither Main nor Menu assigned.
        If boundsPx.Width <= 1 OrElse boundsPx.Height <= 1 Then Return New DRAVOLIOSplitButtonSegmentRects()

        ' The menu width is the scaled token, raised to at least 28 px times dpi, then capped at
        ' 42% of the width. For example, a 100 px wide button at dpi 1 caps the menu at 42. A 50
        ' px button caps it at 21, so the cap beats the 28 px minimum.
        Dim menuWidth As Single = Math.Min(Math.Max(Values.ButtonTokens.SplitButtonMenuWidth * dpi, 28 * dpi), Math.Max(1, boundsPx.Width * 0.42F))
        Dim menuRect As SKRect
        Dim mainRect As SKRect

        ' In right-to-left the menu sits at the left edge, and otherwise at the right edge.
        If isRightToLeft Then
            menuRect = New SKRect(boundsPx.Left, boundsPx.Top, boundsPx.Left + menuWidth, boundsPx.Bottom)
            ' The main segment starts exactly where the menu ends, so the two share an edge with
            ' no gap or overlap.
            mainRect = New SKRect(menuRect.Right, boundsPx.Top, boundsPx.Right, boundsPx.Bottom)
        Else
            menuRect = New SKRect(boundsPx.Right - menuWidth, boundsPx.Top, boundsPx.Right, boundsPx.Bottom)
            ' The main segment takes the rest of the width and stops at the menu's left edge.
            mainRect = New SKRect(boundsPx.Left, boundsPx.Top, menuRect.Left, boundsPx.Bottom)
        End If

        ' Both rectangles snap to half pixels. The shared edge is the same value in both, so it
        ' snaps identically and the segments still abut.
        Return New DRAVOLIOSplitButtonSegmentRects() With {
            .Main = SnapRectHalf(mainRect),
            .Menu = SnapRectHalf(menuRect)
        }
    End Function

    Friend Shared Function HitTest(boundsPx As SKRect, ptPx As SKPoint, dpi As Single, isRightToLeft As Boolean) As DRAVOLIOSplitButtonSegment
        ' Degenerate bounds, or a point outside the bounds, return None before any geometry is
        ' built.
        If boundsPx.Width <= 1 OrElse boundsPx.Height <= 1 OrElse Not boundsPx.Contains(ptPx.X, ptPx.Y) Then Return DRAVOLIOSplitButtonSegment.None

        Dim rects As DRAVOLIOSplitButtonSegmentRects = ResolveSegmentRects(boundsPx, dpi, isRightToLeft)
        ' Menu is tested first, so a point that both rectangles contain counts as Menu.
        If rects.Menu.Contains(ptPx.X, ptPx.Y) Then Return DRAVOLIOSplitButtonSegment.Menu
        If rects.Main.Contains(ptPx.X, ptPx.Y) Then Return DRAVOLIOSplitButtonSegment.Main
        ' A point can fall inside the bounds yet outside both snapped rectangles near an edge, and
        ' that point returns None.
        Return DRAVOLIOSplitButtonSegment.None
    End Function

    Friend Shared Function ResolveKeyboardSegment(current As DRAVOLIOSplitButtonSegment, keyCode As Keys, isRightToLeft As Boolean) As DRAVOLIOSplitButtonSegment
        ' With no current segment, navigation starts from Main.
        If current = DRAVOLIOSplitButtonSegment.None Then current = DRAVOLIOSplitButtonSegment.Main

        ' With only two segments, each arrow key flips to the other one. For example, Main plus
        ' Left gives Menu, and Menu plus Right gives Main.
        Select Case keyCode
            Case Keys.Left
                If isRightToLeft Then
                    Return If(current = DRAVOLIOSplitButtonSegment.Menu, DRAVOLIOSplitButtonSegment.Main, DRAVOLIOSplitButtonSegment.Menu)
                End If
                Return If(current = DRAVOLIOSplitButtonSegment.Main, DRAVOLIOSplitButtonSegment.Menu, DRAVOLIOSplitButtonSegment.Main)
            Case Keys.Right
                If isRightToLeft Then
                    Return If(current = DRAVOLIOSplitButtonSegment.Main, DRAVOLIOSplitButtonSegment.Menu, DRAVOLIOSplitButtonSegment.Main)
                End If
                Return If(current = DRAVOLIOSplitButtonSegment.Menu, DRAVOLIOSplitButtonSegment.Main, DRAVOLIOSplitButtonSegment.Menu)
            Case Else
                ' Keys other than Left and Right keep the segment, but an incoming None comes back
                ' as Main.
                Return current
        End Select
    End Function

    ''' <summary>
    ''' Enter and Space are the keys that activate the primary action.
    ''' </summary>
    Friend Shared Function IsPrimaryActivationKey(keyCode As Keys) As Boolean
        Return keyCode = Keys.Enter OrElse keyCode = Keys.Space
    End Function

    ''' <summary>
    ''' Down, F4 and the Apps key count as menu activation.
    ''' </summary>
    Friend Shared Function IsMenuActivationKey(keyCode As Keys) As Boolean
        Return keyCode = Keys.Down OrElse keyCode = Keys.F4 OrElse keyCode = Keys.Apps
    End Function

    Friend Shared Function IsRightToLeftCulture() As Boolean
        ' The right-to-left decision is delegated to the localization layer's current culture.
        Return Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()
    End Function

    Private Shared Function SafeDpi(dpi As Single) As Single
        ' NaN, infinity, zero and negatives become 1, and values below 1 are raised to 1. So 0.75
        ' gives 1, and scaling never shrinks sizes.
        If Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) OrElse dpi <= 0 Then Return 1.0F
        Return If(dpi < 1.0F, 1.0F, dpi)
    End Function

    Private Shared Function SnapHalf(value As Single) As Single
        ' Rounds to the nearest multiple of 0.5. For example, 10.3 becomes 20.6, which rounds to
        ' 21 and gives 10.5. Math.Round rounds ties to even by default, so 1.25 becomes 2.5, which
        ' rounds to 2 and gives 1.0.
        Return CSng(Math.Round(value / 0.5F) * 0.5)
    End Function

    Private Shared Function SnapRectHalf(rect As SKRect) As SKRect
        ' Each edge is snapped on its own, so width and height can change by up to one pixel.
        Return New SKRect(SnapHalf(rect.Left), SnapHalf(rect.Top), SnapHalf(rect.Right), SnapHalf(rect.Bottom))
    End Function

End Class
End Namespace
