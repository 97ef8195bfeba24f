' Gives service code geometry answers without exposing the root host. Surface size, DPI, viewport
' and logical/pixel conversion are forwarded to the root host. SurfaceSizePx falls back to the
' viewport when the host reports no size. Per-control bounds come from the layout slot bounds
' resolver. Each kind of bound has a logical and a pixel form, and the pixel forms pass the Dpi
' value read at the time of the call.
Imports System
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Host
Imports ZenleNor.Layout

Namespace ZenleNor.Application

    ''' <summary>
    ''' High-level window geometry query without allowing service code to resolve raw
    ''' pixel slots manually.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowGeometry
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Friend Sub New(ByVal rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        Public ReadOnly Property SurfaceSizePx As SKSizeI
            Get
                ' The host's own surface size is used only when both sides are positive.
                Dim hostSize As SKSizeI = _rootHost.SurfaceSizePx
                If hostSize.Width > 0 AndAlso hostSize.Height > 0 Then Return hostSize

                Dim viewport As SKRect = _rootHost.GetSurfaceViewportPx()
                If Not viewport.IsEmpty AndAlso viewport.Width > 0.0F AndAlso viewport.Height > 0.0F Then
                    ' The fallback size rounds each viewport side up. For example, a viewport of
                    ' 800.2x600 gives 801x600.
                    Return New SKSizeI(CInt(Math.Ceiling(viewport.Width)), CInt(Math.Ceiling(viewport.Height)))
                End If

                ' If neither the host size nor the viewport has positive sides, the result is an
                ' empty size.
                Return SKSizeI.Empty
            End Get
        End Property

        Public ReadOnly Property Dpi As Single
            Get
                ' DPI is not cached, so pixel results always use the scale the host reports when
                ' they are computed.
                Return _rootHost.GetDpi()
            End Get
        End Property

        Public Function SurfaceViewportPx(Optional ByVal topInsetLogical As Single = 0.0F) As SKRect
            ' The top inset is given in logical units and is passed through to the host unchanged.
            Return _rootHost.GetSurfaceViewportPx(topInsetLogical)
        End Function

        Public Function LogicalToPx(ByVal boundsLogical As SKRect) As SKRect
            Return _rootHost.LogicalToPx(boundsLogical)
        End Function

        Public Function PxToLogical(ByVal boundsPx As SKRect) As SKRect
            Return _rootHost.PxToLogical(boundsPx)
        End Function

        Public Function AnchorLogicalToPx(ByVal anchorRectLogical As SKRect) As SKRect
            ' Same conversion as LogicalToPx. It only gives anchor rectangles a name of their own.
            Return LogicalToPx(anchorRectLogical)
        End Function

        Public Function ControlOuterBoundsLogical(ByVal control As DRAVOLIOControlBase) As SKRect
            ' The logical bound queries differ only in the bounds role they pass to the resolver.
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(control, DRAVOLIOLayoutSlotBoundsRole.Outer)
        End Function

        Public Function ControlVisualBoundsLogical(ByVal control As DRAVOLIOControlBase) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(control, DRAVOLIOLayoutSlotBoundsRole.Visual)
        End Function

        Public Function ControlContentBoundsLogical(ByVal control As DRAVOLIOControlBase) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(control, DRAVOLIOLayoutSlotBoundsRole.Content)
        End Function

        Public Function ControlHitBoundsLogical(ByVal control As DRAVOLIOControlBase) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(control, DRAVOLIOLayoutSlotBoundsRole.Hit)
        End Function

        Public Function ControlFocusBoundsLogical(ByVal control As DRAVOLIOControlBase) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(control, DRAVOLIOLayoutSlotBoundsRole.Focus)
        End Function

        Public Function ControlFloatAnchorBoundsLogical(ByVal control As DRAVOLIOControlBase) As SKRect
            ' The float anchor does not go through a role. It uses a separate resolver entry
            ' point.
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorLogical(control)
        End Function

        Public Function ControlOuterBoundsPx(ByVal control As DRAVOLIOControlBase) As SKRect
            ' Pixel bounds are resolved by the resolver itself, using the current Dpi, rather than
            ' by converting the logical result through the host.
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(control, DRAVOLIOLayoutSlotBoundsRole.Outer, Dpi)
        End Function

        Public Function ControlVisualBoundsPx(ByVal control As DRAVOLIOControlBase) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(control, DRAVOLIOLayoutSlotBoundsRole.Visual, Dpi)
        End Function

        Public Function ControlContentBoundsPx(ByVal control As DRAVOLIOControlBase) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(control, DRAVOLIOLayoutSlotBoundsRole.Content, Dpi)
        End Function

        Public Function ControlHitBoundsPx(ByVal control As DRAVOLIOControlBase) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(control, DRAVOLIOLayoutSlotBoundsRole.Hit, Dpi)
        End Function

        Public Function ControlFocusBoundsPx(ByVal control As DRAVOLIOControlBase) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(control, DRAVOLIOLayoutSlotBoundsRole.Focus, Dpi)
        End Function

        Public Function ControlFloatAnchorBoundsPx(ByVal control As DRAVOLIOControlBase) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorPixel(control, Dpi)
        End Function

        Public Function ControlAnchorPx(ByVal control As DRAVOLIOControlBase) As SKRect
            ' ControlAnchorPx returns the same rectangle as ControlFloatAnchorBoundsPx.
            Return ControlFloatAnchorBoundsPx(control)
        End Function

        Public Function TryGetSurfaceViewportPx(ByRef viewportPx As SKRect,
                                                 Optional ByVal topInsetLogical As Single = 0.0F) As Boolean
            ' viewportPx is always assigned, even when the method returns False, so callers must
            ' check the return value before using it.
            viewportPx = SurfaceViewportPx(topInsetLogical)
            Return IsUsable(viewportPx)
        End Function

        ''' <summary>
        ''' A rectangle is usable when the viewport tools accept it against the minimum sizes, which
        ''' default to 1 px per side.
        ''' </summary>
        Public Function IsUsable(ByVal bounds As SKRect,
                                  Optional ByVal minWidth As Single = 1.0F,
                                  Optional ByVal minHeight As Single = 1.0F) As Boolean
            Return DRAVOLIOSkiaViewportTools.IsUsable(bounds, minWidth, minHeight)
        End Function
    End Class

End Namespace
