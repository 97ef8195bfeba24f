' Carries a clicked list-view column's index and a sort direction to event handlers, and both
' values are fixed at construction and exposed read-only.
Namespace JalriRex.Components
    Public NotInheritable Class DRAVOLIOListViewColumnClickEventArgs
        Inherits EventArgs

        Public Sub New(columnIndex As Integer, direction As DRAVOLIOListViewSortDirection)
            _ColumnIndex = columnIndex
            _Direction = direction
        End Sub

#Region "Properties"

        Private _ColumnIndex As Integer
        Public ReadOnly Property ColumnIndex As Integer
            Get
                Return _ColumnIndex
            End Get
        End Property

        Private _Direction As DRAVOLIOListViewSortDirection
        Public ReadOnly Property Direction As DRAVOLIOListViewSortDirection
            Get
                Return _Direction
            End Get
        End Property

#End Region

    End Class

End Namespace
