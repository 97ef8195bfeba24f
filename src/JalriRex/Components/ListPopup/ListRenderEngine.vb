' Draws the visible rows of a list popup and then the separator lines between them. RenderRows
' checks its inputs and asks the scroll adapter which index range is visible. For each index in
' that range it resolves an interaction state, builds row metrics through ListRowLayout, fetches
' the text, and hands the row to ListRowPainter.DrawRow, moving a y cursor down by one row height
' each time. After the rows it passes the same range to ListSeparatorRenderer.DrawBoundaries, so
' the lines are painted on top of the row fills.
Imports System.Runtime.CompilerServices
Imports SkiaSharp
Imports JalriRex.SkiaScroll
Imports JalriRex.General
Imports JalriRex.Architecture
Imports JalriRex.Theming


Namespace JalriRex.Components.ListPopup

    Friend NotInheritable Class ListRenderEngine

        Private Sub New()
        End Sub

        Public Shared Sub RenderRows(contract As DRAVOLIOResolvedComponentContract,
                                 canvas As SKCanvas,
                                 ctx As ThemeContext,
                                 itemCount As Integer,
                                 getText As Func(Of Integer, String),
                                 contentRect As SKRect,
                                 rowPainter As ListRowPainter,
                                 scroll As SkiaScrollAdapter,
                                 dpi As Single,
                                 rowHeight As Single,
                                 hoverIndex As Integer,
                                 selectedIndex As Integer,
                                 pressedIndex As Integer)

            ' A missing canvas, context, painter, scroll adapter or text callback makes the call
            ' draw nothing, but a missing contract is a caller error and throws.
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If rowPainter Is Nothing Then Return
            If scroll Is Nothing Then Return
            If getText Is Nothing Then Return
            If contentRect.Width <= 1.0F Then Return
            If contentRect.Height <= 1.0F Then Return

            contract.AssertConsumable()
            ' Row height is kept at 1 or more so the y cursor always moves forward between rows.
            dpi = PixelSnap.SafeDpi(dpi)
            rowHeight = Math.Max(1.0F, rowHeight)

            ' A negative itemCount is treated as an empty list.
            Dim count = Math.Max(0, itemCount)
            If count <= 0 Then Return

            ' A missing range, a negative first index or a last index before the first means no
            ' rows are visible.
            Dim range = scroll.GetVisibleRange(rowHeight, count)
            If range Is Nothing Then Return
            If range.FirstIndex < 0 Then Return
            If range.LastIndex < range.FirstIndex Then Return

            ' y is the top of the current row. For example, with StartY 4 and rowHeight 28, rows
            ' are drawn at 4, 32 and 60.
            Dim y = range.StartY

            For i = range.FirstIndex To range.LastIndex
                Dim state = ResolveRowState(i, hoverIndex, selectedIndex, pressedIndex)
                Dim metrics = ListRowLayout.BuildRowMetrics(contract, contentRect, y, rowHeight, dpi, i, count)
                ' The text goes through SafeGetText so that a failing callback blanks this row
                ' instead of stopping the loop.
                Dim text = SafeGetText(getText, i)

                rowPainter.DrawRow(canvas, ctx, metrics, dpi, text, state, contract)
                y += rowHeight
            Next

            ' The predicate treats a boundary index as active when it equals the hover, selected
            ' or pressed index, which makes the lines next to those rows fainter.
            ListSeparatorRenderer.DrawBoundaries(
            canvas,
            ctx,
            contentRect,
            range.FirstIndex,
            range.RowsToDraw,
            range.StartY,
            rowHeight,
            count,
            dpi,
            Function(boundaryIndex As Integer) boundaryIndex = hoverIndex OrElse
                                               boundaryIndex = selectedIndex OrElse
                                               boundaryIndex = pressedIndex)
        End Sub

        ''' <summary>
        ''' Pressed takes priority over Selected, and Selected over Hovered. For example, index 3
        ''' that is both selected and hovered resolves to Selected. This method never returns any
        ''' other state.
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
        ''' A Nothing result and an exception from the callback both become an empty string.
        ''' </summary>
        Private Shared Function SafeGetText(getText As Func(Of Integer, String), index As Integer) As String
            Try
                Return If(getText(index), String.Empty)
            Catch
                Return String.Empty
            End Try
        End Function

    End Class

End Namespace
