' Shared helpers for the other parts of the class. They clamp the selected index into the item
' range, resolve the theme context, create or rethemed the scroll adapter, convert pointer points
' into popup-local space and build the widened scrollbar hit area. They read the rectangles and
' metrics stored by the last render, so hit testing always follows the most recently drawn layout.
Option Strict On
Option Explicit On

Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components.ListPopup

    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent

        ''' <summary>
        ''' Clamps instead of rejecting. With 5 items, 7 becomes 4 and -3 becomes -1 (no selection).
        ''' With no items, every input gives -1.
        ''' </summary>
        Private Function NormalizeSelectedIndex(index As Integer) As Integer
            Dim itemCount As Integer = Me.ItemCount()
            If itemCount <= 0 Then Return -1
            If index < 0 Then Return -1
            If index >= itemCount Then Return itemCount - 1
            Return index
        End Function

        Private Function ItemCount() As Integer
            If _items IsNot Nothing Then Return _items.Count
            Return 0
        End Function

        ''' <summary>
        ''' The live provider is asked on every call. If it returns Nothing or throws, the context
        ''' given to the constructor is used instead.
        ''' </summary>
        Private Function ResolveContext() As JalriRexContext
            If _contextProvider IsNot Nothing Then
                Try
                    Dim liveCtx = _contextProvider.Invoke()
                    If liveCtx IsNot Nothing Then Return liveCtx
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "ResolveContext")
                End Try
            End If
            Return _fallbackCtx
        End Function

        ''' <summary>
        ''' The adapter is given RequestInvalidate as its repaint hook. _scrollCtx records the
        ''' context the adapter was built for, and it is cleared on failure so it never names a
        ''' context without an adapter.
        ''' </summary>
        Private Function CreateScroll(ctx As JalriRexContext) As ZenleNor.SkiaScroll.SkiaScrollAdapter
            If ctx Is Nothing Then Return Nothing

            Try
                _scrollCtx = ctx
                Return ZenleNor.Scroll.ScrollFactory.Create(ctx, AddressOf RequestInvalidate, 10.0F, 36.0F)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "CreateScroll")
                _scrollCtx = Nothing
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' An existing adapter is only rethemed, so its offset and drag state survive a context
        ''' change. A new adapter is created only when none exists, for example when creation failed
        ''' in the constructor.
        ''' </summary>
        Private Sub EnsureScrollForContext(ctx As JalriRexContext)
            If ctx Is Nothing Then Return
            If _scroll IsNot Nothing Then
                _scroll.UpdateThemeContext(ctx)
                _scrollCtx = ctx
                Return
            End If
            _scroll = CreateScroll(ctx)
        End Sub

        ''' <summary>
        ''' Out-of-range indices and null entries both read as the empty string, so painting and the
        ''' choose callback never receive Nothing.
        ''' </summary>
        Private Function GetItemTextSafe(index As Integer) As String
            If _items Is Nothing Then Return ""
            If index < 0 OrElse index >= _items.Count Then Return ""
            Return If(_items(index), "")
        End Function

        ''' <summary>
        ''' _lastBounds holds the bounds of the last RenderFloat call, and the stored layout
        ''' rectangles are relative to its top-left corner.
        ''' </summary>
        Private Function ToLocalPoint(ptPx As SKPoint) As SKPoint
            Return New SKPoint(
            ptPx.X - _lastBounds.Left,
            ptPx.Y - _lastBounds.Top)
        End Function

        ''' <summary>
        ''' Widens the track sideways by 4 times the DPI value from SafeDpi, with a minimum of 1 px,
        ''' so a thin bar is easier to hit. If SafeDpi yields 1.5, the rectangle gains 6 px on each
        ''' side.
        ''' </summary>
        Private Function GetScrollbarHitRect() As SKRect
            If _scrollTrack.IsEmpty Then Return SKRect.Empty

            Dim rect As SKRect = _scrollTrack
            Dim padPx As Single = Math.Max(
            1.0F,
            4.0F * ZenleNor.General.PixelSnap.SafeDpi(_metrics.Dpi))

            rect.Inflate(padPx, 0.0F)
            Return ZenleNor.General.PixelSnap.SnapRectHalf(rect)
        End Function

        Private Function ResolveScrollHostRect() As SKRect
            If Not _scrollTrack.IsEmpty Then Return _scrollTrack
            Return _rowsHost
        End Function

        ''' <summary>
        ''' Points inside the widened hit area are clamped half a pixel inside the real track, so
        ''' the adapter always sees them on the track. For a track spanning X 100 to 108, a pointer
        ''' at X 96 becomes 100.5. A track 1 px wide or narrower collapses X to its centre.
        ''' </summary>
        Private Function ProjectScrollbarInputPoint(localPt As SKPoint) As SKPoint
            If _scrollTrack.IsEmpty Then Return localPt
            If _scrollTrack.Width <= 1.0F Then Return New SKPoint(_scrollTrack.MidX, localPt.Y)
            Dim leftBound As Single = _scrollTrack.Left + 0.5F
            Dim rightBound As Single = _scrollTrack.Right - 0.5F
            If rightBound < leftBound Then Return New SKPoint(_scrollTrack.MidX, localPt.Y)

            Dim clampedX As Single = localPt.X
            If clampedX < leftBound Then
                clampedX = leftBound
            ElseIf clampedX > rightBound Then
                clampedX = rightBound
            End If

            Return New SKPoint(clampedX, localPt.Y)
        End Function

        Private Sub RequestInvalidate()
            If _disposed Then Return

            ' The session is read once into a local, so the value checked is the same value
            ' called.
            Dim session As ZenleNor.FloatRuntime.IMASFloatSession = _session
            If session Is Nothing Then Return

            Try
                session.RequestInvalidate()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIODropDownListFloatContent.RequestInvalidate", "RequestInvalidate")
            End Try
        End Sub

        ''' <summary>
        ''' Used when the list is empty, so rectangles left over from an earlier frame cannot be
        ''' hovered or clicked.
        ''' </summary>
        Private Sub ClearRuntimeRects()
            _rowsHost = SKRect.Empty
            _itemsArea = SKRect.Empty
            _scrollTrack = SKRect.Empty
            _lastVirtualizationPlan = Nothing
        End Sub

    End Class

End Namespace
