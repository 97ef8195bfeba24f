' Helpers shared by the render and input code: lazy creation of the scroll adapter and painters,
' index guards, and the bridge to the linear virtualization coordinator. The coordinator is
' configured with the item count and row height, stamped with the collection revision and viewport
' size, and then asked for the total extent, the visible realization plan, scroll-to-index targets
' and hit-test indices. Wherever _scroll is used for the offset, 0 stands in until the adapter
' exists.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Components.ListRendering
Imports ZenleNor.Theming
Imports ZenleNor.Scroll
Imports ZenleNor.Architecture
Imports ZenleNor.Rendering

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOListBox

        ''' <summary>
        ''' The adapter is created on the first render, with InvalidateVisual as its repaint
        ''' callback, and later frames only refresh its theme context. Until then, input and
        ''' selection code sees _scroll as Nothing.
        ''' </summary>
        Private Sub EnsureRenderResources(ctx As ZenleNor.Theming.JalriRexContext)
            If ctx Is Nothing Then
                Return
            End If

            If Me._scroll Is Nothing Then
                Me._scroll = ScrollFactory.Create(ctx, AddressOf InvalidateVisual, 10.0F, 36.0F)
            Else
                Me._scroll.UpdateThemeContext(ctx)
            End If

            If Me._frameSurface Is Nothing Then
                Me._frameSurface = New DRAVOLIOSurfaceFramePainter()
            End If

            If Me._rowPainter Is Nothing Then
                Me._rowPainter = New ListRowPainter()
            End If
        End Sub

        Private Function NormalizeIndex(value As Integer) As Integer
            If value < 0 OrElse value >= _items.Count Then
                Return -1
            End If

            Return value
        End Function

        Private Function GetItemText(index As Integer) As String
            If index < 0 OrElse index >= _items.Count Then
                Return String.Empty
            End If

            Return If(_items(index), String.Empty)
        End Function

        ''' <summary>
        ''' Does nothing before the first render. Before a host rect is known, the viewport is taken
        ''' as one row tall. The target offset comes from the coordinator using Nearest alignment.
        ''' </summary>
        Private Sub EnsureSelectionVisible()
            If Me._scroll Is Nothing OrElse Me._selectedIndex < 0 OrElse Me._selectedIndex >= Me._items.Count Then
                Return
            End If

            EnsureLinearVirtualizationConfigured(Me._items.Count, System.Math.Max(1.0F, _lastRowH))
            Dim viewportHeight = If(_lastHost.IsEmpty, System.Math.Max(1.0F, _lastRowH), System.Math.Max(1.0F, _lastHost.Height))
            Dim request = _virtualization.CreateScrollToIndexRequest(Me._selectedIndex, _scroll.Offset, viewportHeight, ZenleNor.Virtualization.DRAVOLIOVirtualizationAlignment.Nearest)
            _scroll.ScrollToOffset(request.TargetOffsetPx)
        End Sub

        ''' <summary>
        ''' Reconfigures the coordinator and then stamps the environment, so a changed revision,
        ''' viewport size or context reaches it. Returns the total content height that Render hands
        ''' to the adapter.
        ''' </summary>
        Private Function PrepareLinearVirtualization(ctx As ZenleNor.Theming.JalriRexContext, viewportRect As SkiaSharp.SKRect, itemCount As Integer, rowHeightPx As Single) As Single
            EnsureLinearVirtualizationConfigured(itemCount, rowHeightPx)
            Dim envStamp = ZenleNor.Virtualization.DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(ctx, _itemCollectionRevision, ZenleNor.Virtualization.DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(viewportRect.Width, viewportRect.Height), viewportRect.Height)
            _virtualization.EvaluateEnvironment(envStamp)

            Return _virtualization.ResolveTotalExtent()
        End Function


        Private Function UpdateLinearVirtualizationViewport(viewportRect As SkiaSharp.SKRect) As ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan
            Return _virtualization.UpdateViewport(If(_scroll Is Nothing, 0.0F, _scroll.Offset), System.Math.Max(0.0F, viewportRect.Height))
        End Function

        Private Sub EnsureLinearVirtualizationConfigured(itemCount As Integer, rowHeightPx As Single)
            ' The item count is floored at 0 and the row height at 1 px before configuring.
            _virtualization.Configure(System.Math.Max(0, itemCount), System.Math.Max(1.0F, rowHeightPx), 2, ZenleNor.Virtualization.DRAVOLIOVirtualizationAxis.Vertical, ZenleNor.Virtualization.DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
        End Sub

        Private Function ResolveVirtualizedHitIndex(ptPx As SkiaSharp.SKPoint) As Integer
            ' With no content rect from a previous frame, no point hits a row.
            If _lastContent.IsEmpty Then
                Return -1
            End If

            Return _virtualization.ResolveIndexAtPointY(ptPx.Y, _lastContent.Top, _lastContent.Bottom, If(_scroll Is Nothing, 0.0F, _scroll.Offset))
        End Function

        ''' <summary>
        ''' Wraps to 0 at Integer.MaxValue instead of adding, because Visual Basic's checked integer
        ''' addition would throw OverflowException. The stamp only needs to differ from the previous
        ''' value.
        ''' </summary>
        Private Sub MarkItemCollectionChanged()
            If _itemCollectionRevision = Integer.MaxValue Then
                _itemCollectionRevision = 0
            Else
                _itemCollectionRevision += 1
            End If
        End Sub

        ''' <summary>
        ''' Clears pointer state and cached geometry for frames that draw no rows, and gives the
        ''' adapter an empty viewport with zero extent.
        ''' </summary>
        Private Sub ResetTransientState(dpi As Single)
            dpi = General.PixelSnap.SafeDpi(dpi)
            _hoverIndex = -1
            _pressedIndex = -1
            _isOverScrollbar = False
            _lastHost = SkiaSharp.SKRect.Empty
            _lastContent = SkiaSharp.SKRect.Empty
            _lastVirtualizationPlan = Nothing

            If _scroll IsNot Nothing Then
                _scroll.Update(SkiaSharp.SKRect.Empty, dpi, 0.0F)
            End If
        End Sub

    End Class
End Namespace
