Namespace JalriRex.Overlay

''' <summary>
''' Grid-based layout manager for overlay panels.
''' Distributes children in a grid with configurable columns and rows.
'''
''' Usage:
'''     Dim grid As New DRAVOLIOPanelGridLayout(availableBounds)
'''     grid.Columns = 2
'''     grid.RowHeight = 40
'''     grid.RowGap = 12
'''     grid.ColumnGap = 16
'''     grid.PaddingLeft = 12
'''     grid.PaddingTop = 12
'''
'''     Dim label1 = grid.NextRect()      ' Row 0, Column 0
'''     Dim field1 = grid.NextRect()      ' Row 0, Column 1
'''     Dim label2 = grid.NextRect()      ' Row 1, Column 0
'''     Dim field2 = grid.NextRect()      ' Row 1, Column 1
''' </summary>
Public NotInheritable Class DRAVOLIOPanelGridLayout
    ''' <summary>
    ''' Cells are filled row-major. The cursor counts consumed cells, including cells skipped when a
    ''' span wraps.
    ''' </summary>
    Private ReadOnly _bounds As SkiaSharp.SKRect
    Private _columns As Integer = 1
    Private _rowHeight As Single = 32.0F
    Private _rowGap As Single = 8.0F
    Private _columnGap As Single = 12.0F
    Private _paddingLeft As Single = 0.0F
    Private _paddingTop As Single = 0.0F
    Private _paddingRight As Single = 0.0F
    Private _paddingBottom As Single = 0.0F
    Private _currentIndex As Integer

    Public Sub New(bounds As SkiaSharp.SKRect)
        _bounds = bounds
    End Sub

    Public Property Columns As Integer
        Get
            Return _columns
        End Get
        Set(value As Integer)
            ' At least one column, so the Mod and division in NextRect never divide by zero.
            _columns = Math.Max(1, value)
        End Set
    End Property

    Public Property RowHeight As Single
        Get
            Return _rowHeight
        End Get
        Set(value As Single)
            ' Rows are never shorter than 8.
            _rowHeight = Math.Max(8.0F, value)
        End Set
    End Property

    Public Property RowGap As Single
        Get
            Return _rowGap
        End Get
        Set(value As Single)
            _rowGap = Math.Max(0.0F, value)
        End Set
    End Property

    Public Property ColumnGap As Single
        Get
            Return _columnGap
        End Get
        Set(value As Single)
            _columnGap = Math.Max(0.0F, value)
        End Set
    End Property

    Public Property PaddingLeft As Single
        Get
            Return _paddingLeft
        End Get
        Set(value As Single)
            _paddingLeft = Math.Max(0.0F, value)
        End Set
    End Property

    Public Property PaddingTop As Single
        Get
            Return _paddingTop
        End Get
        Set(value As Single)
            _paddingTop = Math.Max(0.0F, value)
        End Set
    End Property

    Public Property PaddingRight As Single
        Get
            Return _paddingRight
        End Get
        Set(value As Single)
            _paddingRight = Math.Max(0.0F, value)
        End Set
    End Property

    Public Property PaddingBottom As Single
        Get
            Return _paddingBottom
        End Get
        Set(value As Single)
            _paddingBottom = Math.Max(0.0F, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the next grid cell rectangle. Cells fill row-by-row, left-to-right.
    ''' </summary>
    Public Function NextRect() As SkiaSharp.SKRect
        Return NextRect(1)
    End Function

    ''' <summary>
    ''' Gets the next grid cell rectangle with support for column spanning.
    ''' </summary>
    Public Function NextRect(columnSpan As Integer) As SkiaSharp.SKRect
        ' The span is clamped to 1..Columns, so an oversized span takes a full row.
        Dim span = Math.Max(1, Math.Min(_columns, columnSpan))

        Dim col = _currentIndex Mod _columns
        Dim row = _currentIndex \ _columns

        ' Wrap to next row if span exceeds current column count
        If col + span > _columns Then
            ' The cells left at the end of the row stay empty. Example: with 3 columns at index 2,
            ' span 2 moves to index 3 (row 1, column 0).
            row += 1
            col = 0
            _currentIndex = row * _columns
        End If

        ' Calculate column width
        Dim totalContentWidth = Math.Max(1.0F, _bounds.Width - _paddingLeft - _paddingRight)
        Dim totalGapWidth = _columnGap * Math.Max(0, _columns - 1)
        Dim cellWidth = (totalContentWidth - totalGapWidth) / _columns

        ' Returns Empty without advancing the cursor, so every later call also returns Empty.
        If cellWidth <= 1.0F Then
            Return SkiaSharp.SKRect.Empty
        End If

        ' Calculate cell position
        Dim x = _bounds.Left + _paddingLeft + (col * (cellWidth + _columnGap))
        Dim y = _bounds.Top + _paddingTop + (row * (_rowHeight + _rowGap))
        ' A span covers the interior gaps. Span 2 in the example is 2*180 + 16 = 376.
        Dim width = (cellWidth * span) + (_columnGap * Math.Max(0, span - 1))

        Dim rect = New SkiaSharp.SKRect(x, y, x + width, y + _rowHeight)

        _currentIndex += span

        Return rect
    End Function

    ''' <summary>
    ''' Peeks at the next grid cell rectangle without advancing the cursor.
    ''' </summary>
    Public Function PeekRect() As SkiaSharp.SKRect
        ' Restores the index, including any advance made by a wrap.
        Dim savedIndex = _currentIndex
        Dim rect = NextRect()
        _currentIndex = savedIndex
        Return rect
    End Function

    ''' <summary>
    ''' Resets the layout to start filling cells from the beginning.
    ''' </summary>
    Public Sub Reset()
        _currentIndex = 0
    End Sub

    ''' <summary>
    ''' Creates a two-column grid layout with recommended defaults.
    ''' </summary>
    Public Shared Function CreateTwoColumns(bounds As SkiaSharp.SKRect) As DRAVOLIOPanelGridLayout
        Return New DRAVOLIOPanelGridLayout(bounds) With {.Columns = 2}
    End Function

    ''' <summary>
    ''' Creates a three-column grid layout with recommended defaults.
    ''' </summary>
    Public Shared Function CreateThreeColumns(bounds As SkiaSharp.SKRect) As DRAVOLIOPanelGridLayout
        Return New DRAVOLIOPanelGridLayout(bounds) With {.Columns = 3}
    End Function
End Class

End Namespace
