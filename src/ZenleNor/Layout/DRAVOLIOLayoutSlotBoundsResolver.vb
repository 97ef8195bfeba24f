' Maps a control's layout slot and a requested role to logical or pixel rectangles. There are two
' paths. The lenient ResolveLogical/ResolvePixel path uses the control's last slot and falls back
' to its BoundsLogical. The strict TryResolveLogical path, used by ResolveLogicalStrict,
' ResolvePixelStrict and the float-anchor helpers, requires a current slot and can report why it
' failed to a diagnostic bag. Both paths choose a rectangle in SelectRoleBounds, and the pixel
' variants convert only non-empty logical results through DRAVOLIOLayoutDpiResolver.
Imports SkiaSharp
Imports ZenleNor.Controls

Namespace ZenleNor.Layout

    Friend NotInheritable Class DRAVOLIOLayoutSlotBoundsResolver
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Lenient path: it uses LastLayoutSlotInternal with no check on whether the slot is
        ''' current, and BoundsLogical acts as the fallback outer rectangle.
        ''' </summary>
        Friend Shared Function ResolveLogical(control As DRAVOLIOControlBase, role As DRAVOLIOLayoutSlotBoundsRole) As SKRect
            If control Is Nothing Then Return SKRect.Empty

            Return ResolveLogical(control.LastLayoutSlotInternal, control.BoundsLogical, role)
        End Function

        ''' <summary>
        ''' Strict path: it returns True only when a current slot exists and the role rectangle
        ''' normalizes to a positive area. Each failure adds its own error code when a diagnostic
        ''' bag is supplied, and the bag is optional.
        ''' </summary>
        Friend Shared Function TryResolveLogical(control As DRAVOLIOControlBase, role As DRAVOLIOLayoutSlotBoundsRole, ByRef bounds As SKRect, Optional diagnostics As DRAVOLIOSizeLayoutDiagnosticBag = Nothing) As Boolean
            ' Cleared at the start and again on the invalid-role failure, so a caller that ignores
            ' the return value reads Empty rather than a partial rectangle.
            bounds = SKRect.Empty
            If control Is Nothing Then
                If diagnostics IsNot Nothing Then
                    diagnostics.AddError("DRAVOLIOLayout.SlotBounds.MissingControl", "Cannot resolve layout slot bounds because the control is missing.", "")
                End If
                Return False
            End If

            Dim slot As DRAVOLIOLayoutSlot = Nothing
            ' Unlike the lenient path, this path has no fallback to BoundsLogical; without a live
            ' slot the call fails.
            If Not control.TryGetCurrentLayoutSlotInternal(slot) Then
                If diagnostics IsNot Nothing Then
                    diagnostics.AddError("DRAVOLIOLayout.SlotBounds.MissingLiveSlot", "Cannot resolve strict layout slot bounds because the control has no current layout slot.", "Retained runtime consumers must receive a slot from DRAVOLIOLayout before opening popups, tooltips, or focus visuals.")
                End If
                Return False
            End If

            Dim roleBounds = SelectRoleBounds(slot, role)
            bounds = NormalizeRect(roleBounds)
            If IsUsable(bounds) Then Return True

            If diagnostics IsNot Nothing Then
                diagnostics.AddError("DRAVOLIOLayout.SlotBounds.InvalidRoleBounds", "Cannot resolve strict layout slot bounds because the requested role produced an invalid rectangle.", role.ToString())
            End If
            bounds = SKRect.Empty
            Return False
        End Function

        Friend Shared Function ResolveLogicalStrict(control As DRAVOLIOControlBase, role As DRAVOLIOLayoutSlotBoundsRole, Optional diagnostics As DRAVOLIOSizeLayoutDiagnosticBag = Nothing) As SKRect
            Dim bounds As SKRect = SKRect.Empty
            If TryResolveLogical(control, role, bounds, diagnostics) Then Return bounds
            Return SKRect.Empty
        End Function

        ''' <summary>
        ''' When slot is Nothing, a fallback slot is built from the normalized fallback bounds with
        ''' navigation order 0 and queried for the role. If the role rectangle is unusable, the
        ''' normalized fallback is returned, which may itself be Empty.
        ''' </summary>
        Friend Shared Function ResolveLogical(slot As DRAVOLIOLayoutSlot, fallbackOuterBounds As SKRect, role As DRAVOLIOLayoutSlotBoundsRole) As SKRect
            Dim normalizedFallback = NormalizeRect(fallbackOuterBounds)
            Return NormalizeOrFallback(SelectRoleBounds(If(slot, DRAVOLIOLayoutSlotFactory.CreateFallbackForOuterBounds(normalizedFallback, 0)), role), normalizedFallback)
        End Function

        Friend Shared Function ResolvePixel(control As DRAVOLIOControlBase, role As DRAVOLIOLayoutSlotBoundsRole, dpiScale As Single) As SKRect
            Dim logicalBounds = ResolveLogical(control, role)
            ' An empty logical result is returned as Empty directly, without a DPI conversion.
            If logicalBounds.IsEmpty Then Return SKRect.Empty

            Return DRAVOLIOLayoutDpiResolver.LogicalToPixel(logicalBounds, DRAVOLIOLayoutDpiResolver.NormalizeScale(dpiScale, Nothing))
        End Function

        Friend Shared Function ResolvePixelStrict(control As DRAVOLIOControlBase, role As DRAVOLIOLayoutSlotBoundsRole, dpiScale As Single, Optional diagnostics As DRAVOLIOSizeLayoutDiagnosticBag = Nothing) As SKRect
            Dim logicalBounds = ResolveLogicalStrict(control, role, diagnostics)
            If logicalBounds.IsEmpty Then Return SKRect.Empty

            Return DRAVOLIOLayoutDpiResolver.LogicalToPixel(logicalBounds, DRAVOLIOLayoutDpiResolver.NormalizeScale(dpiScale, Nothing))
        End Function

        Friend Shared Function ResolvePixel(slot As DRAVOLIOLayoutSlot, fallbackOuterBounds As SKRect, role As DRAVOLIOLayoutSlotBoundsRole, dpiScale As Single) As SKRect
            Dim logicalBounds = ResolveLogical(slot, fallbackOuterBounds, role)
            If logicalBounds.IsEmpty Then Return SKRect.Empty
            Return DRAVOLIOLayoutDpiResolver.LogicalToPixel(logicalBounds, DRAVOLIOLayoutDpiResolver.NormalizeScale(dpiScale, Nothing))
        End Function

        ''' <summary>
        ''' Float anchors always use the strict path with no diagnostics, so a control without a
        ''' current slot yields Empty.
        ''' </summary>
        Friend Shared Function ResolveFloatAnchorLogical(control As DRAVOLIOControlBase) As SKRect
            Return ResolveLogicalStrict(control, DRAVOLIOLayoutSlotBoundsRole.FloatAnchor, Nothing)
        End Function

        Friend Shared Function ResolveFloatAnchorPixel(control As DRAVOLIOControlBase, dpiScale As Single) As SKRect
            Return ResolvePixelStrict(control, DRAVOLIOLayoutSlotBoundsRole.FloatAnchor, dpiScale, Nothing)
        End Function

        ''' <summary>
        ''' Roles not listed here, including any undefined enum value, resolve to OuterBounds.
        ''' </summary>
        Private Shared Function SelectRoleBounds(slot As DRAVOLIOLayoutSlot, role As DRAVOLIOLayoutSlotBoundsRole) As SKRect
            If slot Is Nothing Then Return SKRect.Empty
            Select Case role
                Case DRAVOLIOLayoutSlotBoundsRole.Visual : Return slot.VisualBounds
                Case DRAVOLIOLayoutSlotBoundsRole.Content : Return slot.ContentBounds
                Case DRAVOLIOLayoutSlotBoundsRole.Hit : Return slot.HitBounds
                Case DRAVOLIOLayoutSlotBoundsRole.Focus : Return slot.FocusBounds
                Case DRAVOLIOLayoutSlotBoundsRole.FloatAnchor : Return slot.FloatAnchorBounds
                Case Else : Return slot.OuterBounds
            End Select
        End Function

        Private Shared Function NormalizeOrFallback(rect As SKRect, fallback As SKRect) As SKRect
            Dim normalized = NormalizeRect(rect)
            If IsUsable(normalized) Then Return normalized
            Return fallback
        End Function

        Private Shared Function NormalizeRect(rect As SKRect) As SKRect
            If rect.IsEmpty Then Return SKRect.Empty
            If Single.IsNaN(rect.Left) OrElse Single.IsNaN(rect.Top) OrElse Single.IsNaN(rect.Right) OrElse Single.IsNaN(rect.Bottom) Then Return SKRect.Empty
            If Single.IsInfinity(rect.Left) OrElse Single.IsInfinity(rect.Top) OrElse Single.IsInfinity(rect.Right) OrElse Single.IsInfinity(rect.Bottom) Then Return SKRect.Empty
            Dim left = Math.Min(rect.Left, rect.Right)
            Dim top = Math.Min(rect.Top, rect.Bottom)
            Dim right = Math.Max(rect.Left, rect.Right)
            Dim bottom = Math.Max(rect.Top, rect.Bottom)
            If right <= left OrElse bottom <= top Then Return SKRect.Empty
            Return New SKRect(left, top, right, bottom)
        End Function

        ''' <summary>
        ''' Does not normalize by itself; every caller in this class passes a rectangle that
        ''' NormalizeRect has already produced.
        ''' </summary>
        Private Shared Function IsUsable(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso rect.Width > 0.0F AndAlso rect.Height > 0.0F
        End Function
    End Class

End Namespace
