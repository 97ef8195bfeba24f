Imports SkiaSharp

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Columns and Sort State "

    ''' <summary>
    ''' Removes all columns and clears header state.
    ''' </summary>
    Public Sub ClearColumns()
        ' Owners are detached before the list is cleared, because DetachAllColumns walks _columns.
        DetachAllColumns()

        _columns.Clear()
        _lastHeaderColumnRectsPx.Clear()

        ' Column indices lose their meaning, so resize state, header double-click memory and the
        ' sort indicator are reset together.
        _columnResize.Reset()
        ResetHeaderResizeClickMemory()
        ClearSortState()
        ResetResizeCursor()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Adds a column and returns the created column model.
    ''' </summary>
    Public Function AddColumn(text As String, widthDip As Single) As DRAVOLIOListViewColumn
        ' Returned already attached and listed, so callers can keep configuring it.
        Dim column As New DRAVOLIOListViewColumn(text, widthDip)

        AttachColumnToThis(column)
        _columns.Add(column)
        InvalidateVisual()

        Return column
    End Function

    ''' <summary>
    ''' Adds an existing column.
    ''' </summary>
    Public Sub AddColumn(column As DRAVOLIOListViewColumn)
        If column Is Nothing Then
            Return
        End If

        AttachColumnToThis(column)
        _columns.Add(column)
        InvalidateVisual()
    End Sub

#End Region

End Class

End Namespace
