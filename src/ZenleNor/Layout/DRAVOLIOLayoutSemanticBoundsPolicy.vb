' Builds the semantic bounds reported for interactive controls and for input popup triggers from a
' control's layout slot. Both public entry points pick one owned rectangle and return it as both
' arguments of DRAVOLIOLayoutSemanticBounds.FromBounds. A missing slot, or a slot with no usable
' rectangle, yields DRAVOLIOLayoutSemanticBounds.Empty. Each candidate rectangle is normalized
' before it is tested and before it is returned.
Imports SkiaSharp
Imports ZenleNor.Controls

Namespace ZenleNor.Layout

    ''' <summary>
    ''' Controller-level semantic-bounds policy.
    ''' Interactive/control surfaces describe the outer control-owned bounds.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSemanticBoundsPolicy
        Private Sub New()
        End Sub

        Friend Shared Function ForInteractiveControlSurface(defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds
            If defaultSlot Is Nothing Then
                Return DRAVOLIOLayoutSemanticBounds.Empty
            End If

            Dim controlBounds As SKRect = ResolveOwnedSurfaceBounds(defaultSlot)

            If Not IsUsable(controlBounds) Then
                Return DRAVOLIOLayoutSemanticBounds.Empty
            End If

            Return DRAVOLIOLayoutSemanticBounds.FromBounds(controlBounds, controlBounds)
        End Function

        ''' <summary>
        ''' Applies the same rule as ForInteractiveControlSurface. Popup triggers describe the same
        ''' outer control-owned rectangle.
        ''' </summary>
        Friend Shared Function ForInputPopupTriggerSurface(defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds
            If defaultSlot Is Nothing Then
                Return DRAVOLIOLayoutSemanticBounds.Empty
            End If

            Dim controlBounds As SKRect = ResolveOwnedSurfaceBounds(defaultSlot)

            If Not IsUsable(controlBounds) Then
                Return DRAVOLIOLayoutSemanticBounds.Empty
            End If

            Return DRAVOLIOLayoutSemanticBounds.FromBounds(controlBounds, controlBounds)
        End Function

        ''' <summary>
        ''' Tries OuterBounds, then VisualBounds, then HitBounds, and returns the first one that
        ''' normalizes to a positive area. Content, focus and anchor rectangles are never used here.
        ''' </summary>
        Private Shared Function ResolveOwnedSurfaceBounds(slot As DRAVOLIOLayoutSlot) As SKRect
            If slot Is Nothing Then
                Return SKRect.Empty
            End If

            If IsUsable(slot.OuterBounds) Then
                Return NormalizeRect(slot.OuterBounds)
            End If

            If IsUsable(slot.VisualBounds) Then
                Return NormalizeRect(slot.VisualBounds)
            End If

            If IsUsable(slot.HitBounds) Then
                Return NormalizeRect(slot.HitBounds)
            End If

            Return SKRect.Empty
        End Function

        ''' <summary>
        ''' Reorders swapped edges; for example, Left 50 and Right 10 become 10..50. Rectangles with
        ''' NaN or infinite edges, or with zero width or height, become SKRect.Empty.
        ''' </summary>
        Private Shared Function NormalizeRect(rect As SKRect) As SKRect
            If rect.IsEmpty Then
                Return SKRect.Empty
            End If

            If Single.IsNaN(rect.Left) OrElse Single.IsNaN(rect.Top) OrElse Single.IsNaN(rect.Right) OrElse Single.IsNaN(rect.Bottom) Then
                Return SKRect.Empty
            End If

            If Single.IsInfinity(rect.Left) OrElse Single.IsInfinity(rect.Top) OrElse Single.IsInfinity(rect.Right) OrElse Single.IsInfinity(rect.Bottom) Then
                Return SKRect.Empty
            End If

            Dim left As Single = Math.Min(rect.Left, rect.Right)
            Dim top As Single = Math.Min(rect.Top, rect.Bottom)
            Dim right As Single = Math.Max(rect.Left, rect.Right)
            Dim bottom As Single = Math.Max(rect.Top, rect.Bottom)

            If right <= left OrElse bottom <= top Then
                Return SKRect.Empty
            End If

            Return New SKRect(left, top, right, bottom)
        End Function

        ''' <summary>
        ''' Normalizes first, so a rectangle with reversed edges still counts as usable when it has
        ''' area.
        ''' </summary>
        Private Shared Function IsUsable(rect As SKRect) As Boolean
            Dim normalized As SKRect = NormalizeRect(rect)

            Return Not normalized.IsEmpty AndAlso normalized.Width > 0.0F AndAlso normalized.Height > 0.0F
        End Function
    End Class

End Namespace
