' Draws the control, merges repaint requests and tears the control down. RenderInternal skips
' controls that are disposed, hidden, near-empty or entirely clipped. It counts nested Render
' calls per thread, so bounds set during a render request no further frame. Dispose detaches
' first, then marks the control disposed, runs the overridable hook and the child layer's Dispose,
' and clears every reference.
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming
Imports System.Windows.Forms
Imports SkiaSharp

Namespace ZenleNor.Controls
    Partial Public MustInherit Class DRAVOLIOControlBase

        Friend Sub RenderInternal(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If _disposed OrElse Not _visible OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Bounds of 0.5 px or less in either dimension are skipped.
            If pixelBounds.Width <= 0.5F OrElse pixelBounds.Height <= 0.5F Then Return

            'Rendering previews the same final visual route mapped from the logical layout slot before the pixel clip is applied.
            Dim renderBounds As SKRect = pixelBounds
            ' The clip test uses the slot's visual bounds when a slot exists, yet Render still
            ' receives pixelBounds. Example: a clip of (0,0,100,100) and visual bounds of
            ' (120,0,200,40) at DPI 1 do not overlap, so nothing is drawn.
            If _lastLayoutSlot IsNot Nothing Then renderBounds = LogicalToPixelRect(_lastLayoutSlot.VisualBounds, ctx)
            If _clipBoundsL.HasValue Then
                Dim clipPx As SKRect = LogicalToPixelRect(_clipBoundsL.Value, ctx)
                If clipPx.Width <= 0.5F OrElse clipPx.Height <= 0.5F OrElse Not RectsIntersect(renderBounds, clipPx) Then Return
            End If

            ' Finally restores the depth even when Render throws.
            s_renderDepth += 1
            Try
                Render(canvas, ctx, pixelBounds)
            Finally
                s_renderDepth -= 1
            End Try
        End Sub

        ''' <summary>How many Render calls are running on this thread; see SetLocalLayoutBoundsInternal.</summary>
        <ThreadStatic> Private Shared s_renderDepth As Integer

        Protected Sub InvalidateVisual()
            'Consumer invalidation is now merged into one pending invalidate action so bursts avoid repeated node traversal.
            If _disposed OrElse _invalidate Is Nothing OrElse _invalidatePending Then Return
            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInvalidation(
                ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.Control,
                "DRAVOLIOControlBase.InvalidateVisual")
            _invalidatePending = True
            Try
                _invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            Finally
                _invalidatePending = False
            End Try
        End Sub

        Protected Overridable Sub OnAttached()
        End Sub

        Protected Overridable Sub OnDetached()
        End Sub

        Protected Overridable Sub OnBoundsChanged()
        End Sub

        Protected Overridable Sub OnEnabledChanged()
        End Sub

        Protected Overridable Sub OnVisibleChanged()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Detach must run before _disposed is set, because Detach returns at once once the
            ' control is disposed.
            Detach()
            _disposed = True

            Try
                ' The hook runs after Detach, so OnDetached has already been called by the time it
                ' runs.
                Dispose(True)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            If _childLayer IsNot Nothing Then
                Try
                    _childLayer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
                End Try

                _childLayer = Nothing
            End If

            _childrenSnapshotDirty = True
            _childrenSnapshotCache = Array.Empty(Of DRAVOLIOControlBase)()
            _nativeHostContainmentDirty = True
            _mayContainNativeControlHost = False
            _host = Nothing
            _invalidate = Nothing
            _requestFocus = Nothing
            _runtimeServices = Nothing
            _hasKeyboardFocus = False
            _isAttached = False
            _parentControl = Nothing
            ' The children were detached by Detach above; this only empties the list.
            _children.Clear()
        End Sub

        Protected Overridable Sub Dispose(disposing As Boolean)
        End Sub

        Private Shared Function LogicalToPixelRect(boundsLogical As SKRect, ctx As JalriRexContext) As SKRect
            Dim dpi As Single = 1.0F
            If ctx IsNot Nothing Then
                dpi = ctx.Dpi
                If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            End If

            Return New SKRect(
            boundsLogical.Left * dpi,
            boundsLogical.Top * dpi,
            boundsLogical.Right * dpi,
            boundsLogical.Bottom * dpi)
        End Function

        Private Shared Function RectsIntersect(a As SKRect, b As SKRect) As Boolean
            ' Rectangles that only touch edges do not intersect; for example, a.Right equal to
            ' b.Left returns False.
            If a.Right <= b.Left OrElse b.Right <= a.Left Then Return False
            If a.Bottom <= b.Top OrElse b.Bottom <= a.Top Then Return False
            Return True
        End Function
    End Class
End Namespace
