' Holds the computed horizontal geometry of the grid columns for one layout pass: a slot rectangle
' per column, logical left and right edges, the viewport, the width of the pinned leading columns
' and the realization plan that names which columns were prepared. Scrolling uses
' TryGetScrollableLogicalBounds, and drawing and hit testing use ResolveViewportClippedRect, which
' HitTestColumn applies to each realized column in turn. All inputs are copied into read-only
' collections and negative widths and counts are clamped to zero, so an instance does not change
' after construction.
Imports System.Collections.ObjectModel
Imports SkiaSharp

Namespace ZenleNor.Components
''' <summary>
''' Interne Spaltenmetriken des DataGrid; die Darstellung bleibt logisch,
''' waehrend die Renderpipeline physische Pixelslots verarbeitet.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridColumnLayout

    Private ReadOnly _columnRects As IReadOnlyList(Of SKRect)
    Private ReadOnly _columnLogicalLeftsPx As IReadOnlyList(Of Single)
    Private ReadOnly _columnLogicalRightsPx As IReadOnlyList(Of Single)
    Private ReadOnly _realizationPlan As DRAVOLIODataGridColumnRealizationPlan

    ''' <summary>
    ''' The three per-column sequences are indexed by column index; Nothing becomes an empty list,
    ''' and the methods below check each index against the list they read.
    ''' </summary>
    Friend Sub New(columnRects As IEnumerable(Of SKRect),
                   columnLogicalLeftsPx As IEnumerable(Of Single),
                   columnLogicalRightsPx As IEnumerable(Of Single),
                   totalWidthPx As Single,
                   viewportRectPx As SKRect,
                   pinnedLeadingColumnCount As Integer,
                   pinnedWidthPx As Single,
                   realizationPlan As DRAVOLIODataGridColumnRealizationPlan)
        _columnRects = New ReadOnlyCollection(Of SKRect)(New List(Of SKRect)(If(columnRects, Array.Empty(Of SKRect)())))
        _columnLogicalLeftsPx = New ReadOnlyCollection(Of Single)(New List(Of Single)(If(columnLogicalLeftsPx, Array.Empty(Of Single)())))
        _columnLogicalRightsPx = New ReadOnlyCollection(Of Single)(New List(Of Single)(If(columnLogicalRightsPx, Array.Empty(Of Single)())))
        _realizationPlan = If(realizationPlan, DRAVOLIODataGridColumnRealizationPlan.Empty)
        Me.TotalWidthPx = Math.Max(0F, totalWidthPx)
        Me.ViewportRectPx = viewportRectPx
        Me.PinnedLeadingColumnCount = Math.Max(0, pinnedLeadingColumnCount)
        Me.PinnedWidthPx = Math.Max(0F, pinnedWidthPx)
    End Sub

    Friend ReadOnly Property ColumnRects As IReadOnlyList(Of SKRect)
        Get
            Return _columnRects
        End Get
    End Property

    Friend ReadOnly Property RealizedColumnIndexes As IReadOnlyList(Of Integer)
        Get
            Return _realizationPlan.RealizedColumnIndexes
        End Get
    End Property

    Friend ReadOnly Property RealizationPlan As DRAVOLIODataGridColumnRealizationPlan
        Get
            Return _realizationPlan
        End Get
    End Property

    Friend ReadOnly Property TotalWidthPx As Single
    Friend ReadOnly Property ViewportRectPx As SKRect

    Friend ReadOnly Property PinnedLeadingColumnCount As Integer
    Friend ReadOnly Property PinnedWidthPx As Single

    ''' <summary>
    ''' Both a positive count and a positive width are needed, so a pinned count with zero width
    ''' behaves as if nothing were pinned.
    ''' </summary>
    Friend ReadOnly Property HasPinnedColumns As Boolean
        Get
            Return PinnedLeadingColumnCount > 0 AndAlso PinnedWidthPx > 0.0F
        End Get
    End Property

    Friend Function IsPinnedColumn(columnIndex As Integer) As Boolean
        Return HasPinnedColumns AndAlso columnIndex >= 0 AndAlso columnIndex < PinnedLeadingColumnCount
    End Function

    ''' <summary>
    ''' Prueft, ob diese physische Spalte im aktuellen Realisierungsplan enthalten ist.
    ''' </summary>
    Friend Function IsColumnRealized(columnIndex As Integer) As Boolean
        Return _realizationPlan.ContainsColumn(columnIndex)
    End Function

    ''' <summary>
    ''' Liefert die logischen Layout-X-Koordinaten einer scrollbaren Spalte in Device-Pixeln.
    ''' Pinned-Spalten bleiben bewusst ausgeschlossen, da sie nicht ueber programmatische Scrollpositionen
    ''' gesteuert werden.
    ''' </summary>
    Friend Function TryGetScrollableLogicalBounds(columnIndex As Integer,
                                                  ByRef logicalLeftPx As Single,
                                                  ByRef logicalRightPx As Single) As Boolean
        ' The out values are zeroed first, so they are defined on every False path.
        logicalLeftPx = 0.0F
        logicalRightPx = 0.0F

        If columnIndex < 0 Then
            Return False
        End If

        If columnIndex >= _columnLogicalLeftsPx.Count OrElse columnIndex >= _columnLogicalRightsPx.Count Then
            Return False
        End If

        If IsPinnedColumn(columnIndex) Then
            Return False
        End If

        Dim leftPx As Single = _columnLogicalLeftsPx(columnIndex)
        Dim rightPx As Single = _columnLogicalRightsPx(columnIndex)
        ' Columns with a negative left edge or no positive width count as not laid out.
        If leftPx < 0.0F OrElse rightPx <= leftPx Then
            Return False
        End If

        ' Shifts the edges by the pinned width into the scrollable coordinate space; with a pinned
        ' width of 120, edges 300 and 420 become 180 and 300, and any part under the pinned area
        ' is clamped at 0.
        logicalLeftPx = Math.Max(0.0F, leftPx - PinnedWidthPx)
        logicalRightPx = Math.Max(logicalLeftPx, rightPx - PinnedWidthPx)
        Return logicalRightPx > logicalLeftPx
    End Function

    ''' <summary>
    ''' Cuts a column slot to the horizontal extent of the viewport; only Left and Right are
    ''' clipped, and the top and bottom are kept from the slot.
    ''' </summary>
    Friend Function ResolveViewportClippedRect(columnIndex As Integer,
                                               slotRect As SKRect,
                                               viewportRect As SKRect) As SKRect
        If slotRect.Width <= 0.0F OrElse slotRect.Height <= 0.0F Then
            Return SKRect.Empty
        End If

        Dim clipped As SKRect = slotRect
        clipped.Left = Math.Max(clipped.Left, viewportRect.Left)
        clipped.Right = Math.Min(clipped.Right, viewportRect.Right)

        ' Scrollable columns are also cut at the right edge of the pinned area, so they never draw
        ' over or hit test under the pinned columns; with viewport left 0 and pinned width 120, a
        ' slot from 80 to 200 becomes 120 to 200.
        If HasPinnedColumns AndAlso Not IsPinnedColumn(columnIndex) Then
            clipped.Left = Math.Max(clipped.Left, viewportRect.Left + PinnedWidthPx)
        End If

        If clipped.Right <= clipped.Left OrElse clipped.Bottom <= clipped.Top Then
            Return SKRect.Empty
        End If

        Return clipped
    End Function

    ''' <summary>
    ''' Returns the first realized column, in plan order, whose clipped rectangle contains x; both
    ''' edges are inclusive, so on a shared border the column listed earlier wins, and -1 means no
    ''' column.
    ''' </summary>
    Friend Function HitTestColumn(xPx As Single) As Integer
        For Each colIndex As Integer In _realizationPlan.RealizedColumnIndexes
            If colIndex < 0 OrElse colIndex >= _columnRects.Count Then
                Continue For
            End If

            Dim columnRect As SKRect = ResolveViewportClippedRect(colIndex, _columnRects(colIndex), ViewportRectPx)
            If columnRect.Width <= 0.0F OrElse columnRect.Height <= 0.0F Then
                Continue For
            End If

            If xPx >= columnRect.Left AndAlso xPx <= columnRect.Right Then
                Return colIndex
            End If
        Next

        Return -1
    End Function

End Class
End Namespace
