' Lays out cells in a grid inside fixed bounds, row by row, like a cursor that moves across each
' row before going down. Each NextRect call uses up one or more cells from the current position. A
' span that does not fit in what is left of the row moves to the start of the next row. The
' property setters clamp their values, and _currentIndex is the only state that changes between
' calls, so rectangles come out in call order until Reset.
Imports SkiaSharp

Namespace JalriRex.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatPanelGridLayout
        Private ReadOnly _bounds As SKRect
        Private _columns As Integer = 1
        Private _rowHeight As Single = 32.0F
        Private _rowGap As Single = 8.0F
        Private _columnGap As Single = 12.0F
        Private _paddingLeft As Single = 0.0F
        Private _paddingTop As Single = 0.0F
        Private _paddingRight As Single = 0.0F
        Private _paddingBottom As Single = 0.0F
        ''' <summary>
        ''' This counts the cells used so far, row by row, including cells skipped when a span
        ''' wraps. Changing Columns later makes the same count point to a different row and column.
        ''' </summary>
        Private _currentIndex As Integer

        Public Sub New(bounds As SKRect)
            _bounds = bounds
        End Sub

        Public Property Columns As Integer
            Get
                Return _columns
            End Get
            Set(value As Integer)
                ' Keeping at least one column means the Mod and \ in NextRect never divide by
                ' zero.
                _columns = Math.Max(1, value)
            End Set
        End Property

        Public Property RowHeight As Single
            Get
                Return _rowHeight
            End Get
            Set(value As Single)
                ' A row is never less than 8 units tall; the gap and padding setters only stop
                ' values from going below zero.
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

        Public Function NextRect() As SKRect
            Return NextRect(1)
        End Function

        Public Function NextRect(columnSpan As Integer) As SKRect
            ' The span is clamped between 1 and the column count, so a span of 5 in a 3-column
            ' grid fills one full row.
            Dim span As Integer = Math.Max(1, Math.Min(_columns, columnSpan))
            Dim column As Integer = _currentIndex Mod _columns
            Dim row As Integer = _currentIndex \ _columns

            ' Example: with 3 columns, index 2 is row 0, column 2. A span of 2 does not fit, so
            ' the cell moves to row 1, column 0, and the index jumps to 3.
            If column + span > _columns Then
                row += 1
                column = 0
                _currentIndex = row * _columns
            End If

            ' Example: bounds 400 wide, no padding, 2 columns, gap 12. The cells are (400 - 12) /
            ' 2 = 194 wide, and the second column starts 206 units from the left edge.
            Dim availableWidth As Single = Math.Max(1.0F, _bounds.Width - _paddingLeft - _paddingRight)
            Dim totalColumnGap As Single = _columnGap * Math.Max(0, _columns - 1)
            Dim cellWidth As Single = (availableWidth - totalColumnGap) / _columns
            ' A grid too narrow for a cell wider than 1 unit gives an empty rectangle and does not
            ' use up the span.
            If cellWidth <= 1.0F Then Return SKRect.Empty

            Dim left As Single = _bounds.Left + _paddingLeft + column * (cellWidth + _columnGap)
            ' With the default 32-unit rows and 8-unit gaps, row 1 starts 40 units below the top
            ' padding.
            Dim top As Single = _bounds.Top + _paddingTop + row * (_rowHeight + _rowGap)
            ' A multi-column cell also covers the gaps it spans, so spanning 2 of the 194-unit
            ' cells above gives a width of 400.
            Dim width As Single = (cellWidth * span) + (_columnGap * Math.Max(0, span - 1))
            Dim result As New SKRect(left, top, left + width, top + _rowHeight)

            _currentIndex += span
            Return result
        End Function

        ''' <summary>
        ''' Returns the rectangle a one-column NextRect would give, then puts the cursor back, so
        ''' the next NextRect() returns the same rectangle.
        ''' </summary>
        Public Function PeekRect() As SKRect
            Dim oldIndex As Integer = _currentIndex
            Dim rect As SKRect = NextRect()
            _currentIndex = oldIndex
            Return rect
        End Function

        ''' <summary>
        ''' Only the cursor goes back to the first cell; columns, sizes and padding stay as they
        ''' are.
        ''' </summary>
        Public Sub Reset()
            _currentIndex = 0
        End Sub

        ''' <summary>
        ''' These shortcuts only set Columns; every other setting keeps its default.
        ''' </summary>
        Public Shared Function CreateTwoColumns(bounds As SKRect) As DRAVOLIOFloatPanelGridLayout
            Return New DRAVOLIOFloatPanelGridLayout(bounds) With {.Columns = 2}
        End Function

        Public Shared Function CreateThreeColumns(bounds As SKRect) As DRAVOLIOFloatPanelGridLayout
            Return New DRAVOLIOFloatPanelGridLayout(bounds) With {.Columns = 3}
        End Function
    End Class
End Namespace
