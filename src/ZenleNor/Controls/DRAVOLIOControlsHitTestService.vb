' Finds the control under a surface point given in pixels. It searches a list of root controls and
' their subtrees from the last entry backwards, so later items take precedence. A subtree is
' entered only if the routing predicate approves its root and the point lies inside that root's
' clip and hit bounds, which are scaled from logical units by the context's Dpi. Inside a subtree,
' the control's child layer is asked first, then its children in reverse order, and only then the
' control's own HitTestPx.
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Controls

    Friend NotInheritable Class DRAVOLIOControlsHitTestService
        Private Sub New()
        End Sub

        Friend Shared Function HitTestTopPointerEnabled(items As IList(Of DRAVOLIOControlBase),
                                                        ctx As JalriRexContext,
                                                        ptSurfacePx As SKPoint,
                                                        canRoutePointerTo As Func(Of DRAVOLIOControlBase, Boolean)) As DRAVOLIOControlBase
            If items Is Nothing Then
                Return Nothing
            End If

            For index = items.Count - 1 To 0 Step -1
                Dim hit = HitTestWithinSubtree(items(index), ctx, ptSurfacePx, canRoutePointerTo)
                If hit IsNot Nothing Then
                    Return hit
                End If
            Next

            Return Nothing
        End Function

        Private Shared Function HitTestWithinSubtree(root As DRAVOLIOControlBase,
                                                     ctx As JalriRexContext,
                                                     ptSurfacePx As SKPoint,
                                                     canRoutePointerTo As Func(Of DRAVOLIOControlBase, Boolean)) As DRAVOLIOControlBase
            If root Is Nothing Then
                Return Nothing
            End If

            ' Without a predicate nothing can be hit, and a rejected root also hides all of its
            ' descendants, even ones the predicate would accept.
            If canRoutePointerTo Is Nothing OrElse Not canRoutePointerTo(root) Then
                Return Nothing
            End If

            If Not PointCanReachSubtree(root, ctx, ptSurfacePx) Then
                Return Nothing
            End If

            ' A child layer takes priority over ordinary children and over the root itself; if it
            ' reports no hit, the search falls through to the children.
            If root.HasChildLayerInternal() Then
                Dim layerHit = root.ChildLayerInternal.HitTestTopPointerEnabledForService(ctx, ptSurfacePx)
                If layerHit IsNot Nothing Then
                    Return layerHit
                End If
            End If

            Dim children = root.GetChildrenSnapshotInternal()
            For index = children.Length - 1 To 0 Step -1
                Dim hit = HitTestWithinSubtree(children(index), ctx, ptSurfacePx, canRoutePointerTo)
                If hit IsNot Nothing Then
                    Return hit
                End If
            Next

            ' Reached only when no child layer or child claimed the point, so a parent counts as
            ' hit only where no descendant does.
            If root.HitTestPx(ctx, ptSurfacePx) Then
                Return root
            End If

            Return Nothing
        End Function

        Private Shared Function PointCanReachSubtree(root As DRAVOLIOControlBase,
                                                     ctx As JalriRexContext,
                                                     ptSurfacePx As SKPoint) As Boolean
            If root Is Nothing OrElse ctx Is Nothing Then
                Return False
            End If

            ' An optional clip rectangle narrows the reachable area; a clip of half a pixel or
            ' less in either direction blocks the whole subtree.
            If root.ClipBoundsLogicalInternal.HasValue Then
                Dim clipBoundsPx = LogicalToPixelRect(root.ClipBoundsLogicalInternal.Value, ctx)
                If clipBoundsPx.Width <= 0.5F OrElse clipBoundsPx.Height <= 0.5F Then
                    Return False
                End If

                If Not clipBoundsPx.Contains(ptSurfacePx.X, ptSurfacePx.Y) Then
                    Return False
                End If
            End If

            ' The layout slot's HitBounds are checked after the clip, so when a clip is set the
            ' point must lie inside both.
            Dim hitBoundsPx = LogicalToPixelRect(root.LastLayoutSlotInternal.HitBounds, ctx)
            If hitBoundsPx.Width <= 0.5F OrElse hitBoundsPx.Height <= 0.5F Then
                Return False
            End If

            Return hitBoundsPx.Contains(ptSurfacePx.X, ptSurfacePx.Y)
        End Function

        Private Shared Function LogicalToPixelRect(boundsLogical As SKRect,
                                                   ctx As JalriRexContext) As SKRect
            ' The context's Dpi acts as a scale factor, with 1 as the fallback for a missing
            ' context or a zero, negative, NaN or infinite value; for example the logical rect
            ' 10,10,110,60 at Dpi 1.5 becomes 15,15,165,90.
            Dim dpi = 1.0F
            If ctx IsNot Nothing Then
                dpi = ctx.Dpi
                If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                    dpi = 1.0F
                End If
            End If

            Return New SKRect(
                boundsLogical.Left * dpi,
                boundsLogical.Top * dpi,
                boundsLogical.Right * dpi,
                boundsLogical.Bottom * dpi)
        End Function
    End Class

End Namespace
