Imports SkiaSharp

Namespace ZenleNor.Layout

''' <summary>
''' Neutral final placement packet for a control, group, or layout container.
''' Sizes answer "how big can this be?" Slots answer "where did layout put it?"
''' </summary>
Friend NotInheritable Class DRAVOLIOLayoutSlot
    Friend ReadOnly Property OuterBounds As SKRect
    Friend ReadOnly Property VisualBounds As SKRect
    Friend ReadOnly Property ContentBounds As SKRect
    Friend ReadOnly Property HitBounds As SKRect
    Friend ReadOnly Property FocusBounds As SKRect
    Friend ReadOnly Property FloatAnchorBounds As SKRect
    Friend ReadOnly Property Baseline As Single
    Friend ReadOnly Property ZOrderHint As Integer
    Friend ReadOnly Property NavigationOrder As Integer

    ''' <summary>
    ''' Creates a layout slot from already-resolved bounds/insets.
    ''' This constructor is exact: it does not derive hit/focus/visual/content bounds from a size result.
    ''' - outerBounds: full logical layout slot.
    ''' - visualBounds: drawn bleed including glow, shadow, stroke, or animated lift. If empty, falls back to outerBounds.
    ''' - contentBounds: control content private space. If empty, falls back to visualBounds.
    ''' - hitBounds: logical pointer/touch ownership. If empty, falls back to outerBounds.
    ''' - focusBounds: semantic focus/keyboard/screen-reader bounds. If empty, falls back to hitBounds.
    ''' - floatAnchorBounds: logical geometry used to anchor dropdowns, flyouts, tooltips, etc. If empty, falls back to outerBounds.
    ''' - baseline: authoritative baseline offset from OuterBounds.Top. ZOrderHint/NavigationOrder are advisory event traversal hints.
    ''' </summary>
    Friend Sub New(outerBounds As SKRect,
                   visualBounds As SKRect,
                   contentBounds As SKRect,
                   hitBounds As SKRect,
                   focusBounds As SKRect,
                   floatAnchorBounds As SKRect,
                   Optional baseline As Single = 0.0F,
                   Optional zOrderHint As Integer = 0,
                   Optional navigationOrder As Integer = 0)
        ' Assignment order is a dependency chain. Outer is resolved first because Visual, Hit and
        ' FloatAnchor fall back to it. Content falls back to the already resolved Visual, and
        ' Focus to the resolved Hit. If visual and content are both empty, content ends up equal
        ' to outer through visual.
        Me.OuterBounds = SafeRect(outerBounds)
        Me.VisualBounds = SafeRectOrFallback(visualBounds, Me.OuterBounds)
        Me.ContentBounds = SafeRectOrFallback(contentBounds, Me.VisualBounds)
        Me.HitBounds = SafeRectOrFallback(hitBounds, Me.OuterBounds)
        Me.FocusBounds = SafeRectOrFallback(focusBounds, Me.HitBounds)
        Me.FloatAnchorBounds = SafeRectOrFallback(floatAnchorBounds, Me.OuterBounds)
        Me.Baseline = SanitizeBaseline(baseline)
        Me.ZOrderHint = zOrderHint
        Me.NavigationOrder = navigationOrder
    End Sub

    ''' <summary>
    ''' All six bounds are the same sanitized rect, and baseline and z-order are zero. Only the
    ''' navigation order is taken from the caller.
    ''' </summary>
    Friend Shared Function FromOuterBounds(outerBounds As SKRect,
                                           Optional navigationOrder As Integer = 0) As DRAVOLIOLayoutSlot
        Dim bounds As SKRect = SafeRect(outerBounds)
        Return New DRAVOLIOLayoutSlot(bounds,
                                 bounds,
                                 bounds,
                                 bounds,
                                 bounds,
                                 bounds,
                                 0.0F,
                                 0,
                                 navigationOrder)
    End Function

    Friend Shared Function FromSizeResult(outerBounds As SKRect,
                                          sizeResult As DRAVOLIOSizeResult,
                                          Optional baseline As Single = 0.0F,
                                          Optional zOrderHint As Integer = 0,
                                          Optional navigationOrder As Integer = 0) As DRAVOLIOLayoutSlot
        Dim outer As SKRect = SafeRect(outerBounds)
        ' Without a size result, every bound equals the outer rect. The caller's baseline and
        ' hints are still kept.
        If sizeResult Is Nothing Then Return New DRAVOLIOLayoutSlot(outer, outer, outer, outer, outer, outer, baseline, zOrderHint, navigationOrder)

        ' Visual and hit grow outward from the outer rect by their overflow insets, while content
        ' shrinks inward. Focus copies hit, and the float anchor stays on the outer rect.
        Dim visual As SKRect = DRAVOLIOLayoutInset.ApplyOutside(outer, sizeResult.VisualOverflowInset)
        Dim content As SKRect = DRAVOLIOLayoutInset.ApplyInside(outer, sizeResult.ContentInset)
        Dim hit As SKRect = DRAVOLIOLayoutInset.ApplyOutside(outer, sizeResult.HitOverflowInset)
        Return New DRAVOLIOLayoutSlot(outer,
                                 visual,
                                 content,
                                 hit,
                                 hit,
                                 outer,
                                 baseline,
                                 zOrderHint,
                                 navigationOrder)
    End Function

    Friend Function WithSemanticBounds(semanticBounds As DRAVOLIOLayoutSemanticBounds) As DRAVOLIOLayoutSlot
        ' The same instance is returned when there is nothing to override. Otherwise only focus
        ' and anchor can change. Both go back through the constructor, so an empty override falls
        ' back to hit or outer again.
        If semanticBounds Is Nothing OrElse Not semanticBounds.HasAny Then Return Me
        Dim focusBounds As SKRect = Me.FocusBounds
        If semanticBounds.HasFocusBounds Then focusBounds = semanticBounds.FocusBounds
        Dim anchorBounds As SKRect = Me.FloatAnchorBounds
        If semanticBounds.HasFloatAnchorBounds Then anchorBounds = semanticBounds.FloatAnchorBounds
        Return New DRAVOLIOLayoutSlot(Me.OuterBounds,
                                 Me.VisualBounds,
                                 Me.ContentBounds,
                                 Me.HitBounds,
                                 focusBounds,
                                 anchorBounds,
                                 Me.Baseline,
                                 Me.ZOrderHint,
                                 Me.NavigationOrder)
    End Function

    Private Shared Function SafeRect(rect As SKRect) As SKRect
        If rect.IsEmpty Then Return SKRect.Empty
        If Single.IsNaN(rect.Left) OrElse Single.IsNaN(rect.Top) OrElse Single.IsNaN(rect.Right) OrElse Single.IsNaN(rect.Bottom) Then Return SKRect.Empty
        If rect.Width < 0F OrElse rect.Height < 0F Then Return SKRect.Empty
        Return rect
    End Function
    Private Shared Function SafeRectOrFallback(rect As SKRect, fallback As SKRect) As SKRect
        Dim normalized As SKRect = SafeRect(rect)
        ' An empty fallback is never substituted, so the result can still be Empty when both rects
        ' are unusable.
        If normalized.IsEmpty AndAlso Not fallback.IsEmpty Then Return fallback
        Return normalized
    End Function

    Private Shared Function SanitizeBaseline(value As Single) As Single
        ' A NaN or infinite baseline becomes 0, keeping later offset arithmetic finite.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        Return value
    End Function

End Class

End Namespace
