' Draws the visible rows of a list popup onto a Skia canvas and then draws the boundaries between
' them. RenderRows is the single entry point. It checks its inputs, then either follows a
' virtualization realization plan that gives each item its own offset and extent, or uses a
' uniform row height with the scroll adapter's visible range. Both paths resolve each row's
' interaction state, build its metrics through ListRowLayout, fetch its text through a guarded
' callback and pass drawing to the supplied row painter. ListSeparatorRenderer then draws the
' boundaries, and the same hover, selected and pressed indices decide which of them are
' highlighted.
Imports System.Collections.Generic
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.SkiaScroll
Imports ZenleNor.Theming
Imports ZenleNor.Virtualization

Namespace ZenleNor.Components.ListPopup
    ''' <summary>
    ''' Dedicated List core rendering path.
    ''' This engine owns the primary repeatable body rendering loop.
    ''' </summary>
    Friend NotInheritable Class ListRenderEngine
        ''' <summary>
        ''' The private constructor prevents instances, since every member is shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Renders one frame of rows. Missing drawing inputs make it return silently, but a missing
        ''' contract throws, because it is checked only after the canvas and context are known to
        ''' exist.
        ''' </summary>
        Friend Shared Sub RenderRows(contract As DRAVOLIOResolvedComponentContract,
                                     canvas As SKCanvas,
                                     ctx As JalriRexContext,
                                     itemCount As Integer,
                                     getText As Func(Of Integer, String),
                                     contentRect As SKRect,
                                     rowPainter As ListRowPainter,
                                     scroll As SkiaScrollAdapter,
                                     dpi As Single,
                                     rowHeight As Single,
                                     hoverIndex As Integer,
                                     selectedIndex As Integer,
                                     pressedIndex As Integer,
                                     Optional realizationPlan As DRAVOLIOVirtualizationRealizationPlan = Nothing)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' A content rectangle 1 pixel or less in either dimension has no room for a row, so
            ' nothing is drawn.
            If rowPainter Is Nothing OrElse scroll Is Nothing OrElse getText Is Nothing OrElse
               contentRect.Width <= 1F OrElse contentRect.Height <= 1F Then
                Return
            End If

            ' The contract is asserted only after the cheap early exits, so frames that draw
            ' nothing skip that check.
            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)
            ' Clamping keeps the row step positive: a height of 0 or -5 becomes 1, so rows never
            ' collapse onto the same Y.
            rowHeight = Math.Max(1F, rowHeight)

            ' A negative count is treated as an empty list, which ends rendering here.
            Dim safeCount As Integer = Math.Max(0, itemCount)
            If safeCount <= 0 Then Return

            ' A plan with requests takes precedence over the uniform layout. A plan that is
            ' Nothing or empty falls through to the fixed-height path.
            If realizationPlan IsNot Nothing AndAlso Not realizationPlan.IsEmpty Then
                RenderVirtualizedRows(contract, canvas, ctx, safeCount, getText, contentRect, rowPainter, scroll, dpi, rowHeight, hoverIndex, selectedIndex, pressedIndex, realizationPlan)
                Return
            End If

            Dim visibleRange As SkiaScrollAdapter.VisibleRange =
                scroll.GetVisibleRange(rowHeight, safeCount)
            ' A missing range, a negative first index or a last index before the first means there
            ' is nothing to draw.
            If visibleRange Is Nothing OrElse visibleRange.FirstIndex < 0 OrElse
               visibleRange.LastIndex < visibleRange.FirstIndex Then
                Return
            End If

            ' Rows are stacked at a fixed step from the range's start: with StartY -8 and
            ' rowHeight 24, the rows sit at -8, 16 and 40.
            Dim rowY As Single = visibleRange.StartY
            For i As Integer = visibleRange.FirstIndex To visibleRange.LastIndex
                Dim state As MelneZaState =
                    ResolveRowState(i, hoverIndex, selectedIndex, pressedIndex)
                Dim metrics As ListRowLayout.RowMetrics =
                    ListRowLayout.BuildRowMetrics(contract, contentRect, rowY, rowHeight, dpi, i, safeCount)
                Dim text As String = SafeGetText(getText, i)

                rowPainter.DrawRow(canvas, ctx, metrics, dpi, text, state, contract)

                rowY += rowHeight
            Next

            ' Boundaries are drawn once after all rows, covering the whole drawn span, so they
            ' land on top of the row bodies. The predicate flags any row in an interaction state.
            ListSeparatorRenderer.DrawBoundaries(canvas, ctx, contentRect,
                                                 visibleRange.FirstIndex,
                                                 visibleRange.RowsToDraw,
                                                 visibleRange.StartY,
                                                 rowHeight,
                                                 safeCount,
                                                 dpi,
                                                 Function(index As Integer) index = hoverIndex OrElse
                                                                       index = selectedIndex OrElse
                                                                       index = pressedIndex)
        End Sub

        ''' <summary>
        ''' Positions each requested item by its own offset, shifted by the scroll offset, and uses
        ''' its own extent as its height. A non-positive extent falls back to the uniform row
        ''' height.
        ''' </summary>
        Private Shared Sub RenderVirtualizedRows(contract As DRAVOLIOResolvedComponentContract,
                                                 canvas As SKCanvas,
                                                 ctx As JalriRexContext,
                                                 itemCount As Integer,
                                                 getText As Func(Of Integer, String),
                                                 contentRect As SKRect,
                                                 rowPainter As ListRowPainter,
                                                 scroll As SkiaScrollAdapter,
                                                 dpi As Single,
                                                 fallbackRowHeight As Single,
                                                 hoverIndex As Integer,
                                                 selectedIndex As Integer,
                                                 pressedIndex As Integer,
                                                 realizationPlan As DRAVOLIOVirtualizationRealizationPlan)
            ' firstIndex stays -1 until a row is actually drawn. drawnRows keeps each drawn row's
            ' index, top and height so boundaries can be placed afterwards.
            Dim firstIndex As Integer = -1
            Dim firstY As Single = contentRect.Top
            Dim drawn As Integer = 0
            Dim drawnRows As New List(Of Tuple(Of Integer, Single, Single))()

            For Each request As DRAVOLIOVirtualizationItemRequest In realizationPlan.Requests
                ' Null or out-of-range requests are skipped. A repeated index is not filtered out,
                ' so it would be drawn once per request.
                If request Is Nothing OrElse request.Index < 0 OrElse request.Index >= itemCount Then
                    Continue For
                End If

                ' With ExtentPx 0 and a fallback of 28 the height is 28. With ExtentPx 0.5 it is
                ' raised to 1.
                Dim itemHeight As Single = Math.Max(1F, If(request.ExtentPx > 0F, request.ExtentPx, fallbackRowHeight))
                ' With contentRect.Top 10, OffsetPx 120 and a scroll offset of 100, the row top is
                ' 30.
                Dim rowTop As Single = contentRect.Top + request.OffsetPx - scroll.Offset
                ' Culls rows wholly outside the content area, with a 1-pixel margin. With Top 10,
                ' a row at -20 with height 28 ends at 8, which is below 9, so it is skipped.
                If rowTop + itemHeight < contentRect.Top - 1F OrElse rowTop > contentRect.Bottom + 1F Then
                    Continue For
                End If

                If firstIndex < 0 Then
                    firstIndex = request.Index
                    firstY = rowTop
                End If

                Dim state As MelneZaState = ResolveRowState(request.Index, hoverIndex, selectedIndex, pressedIndex)
                Dim metrics As ListRowLayout.RowMetrics =
                    ListRowLayout.BuildRowMetrics(contract, contentRect, rowTop, itemHeight, dpi, request.Index, itemCount)
                Dim text As String = SafeGetText(getText, request.Index)
                rowPainter.DrawRow(canvas, ctx, metrics, dpi, text, state, contract)
                drawn += 1
                drawnRows.Add(Tuple.Create(request.Index, rowTop, itemHeight))
            Next

            ' Boundaries are drawn row by row with a count of 1, using each row's own top and
            ' height, because items can differ in height.
            If firstIndex >= 0 AndAlso drawn > 0 Then
                For Each row As Tuple(Of Integer, Single, Single) In drawnRows
                    ListSeparatorRenderer.DrawBoundaries(canvas, ctx, contentRect, row.Item1, 1, row.Item2,
                                                         row.Item3, itemCount, dpi,
                                                         Function(index As Integer) index = hoverIndex OrElse index = selectedIndex OrElse index = pressedIndex)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Pressed outranks selected, which outranks hovered. An index that is both hovered and
        ''' selected resolves to Selected.
        ''' </summary>
        Private Shared Function ResolveRowState(index As Integer,
                                                hoverIndex As Integer,
                                                selectedIndex As Integer,
                                                pressedIndex As Integer) As MelneZaState
            If index = pressedIndex Then Return MelneZaState.Pressed
            If index = selectedIndex Then Return MelneZaState.Selected
            If index = hoverIndex Then Return MelneZaState.Hovered
            Return MelneZaState.None
        End Function

        ''' <summary>
        ''' A null result becomes an empty string. An exception is handed to the silencer and an
        ''' empty string is returned, so one failing item does not stop the rest of the frame from
        ''' drawing.
        ''' </summary>
        Private Shared Function SafeGetText(getText As Func(Of Integer, String),
                                            index As Integer) As String
            Try
                Return If(getText.Invoke(index), String.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(SafeGetText))
                Return String.Empty
            End Try
        End Function
    End Class
End Namespace
