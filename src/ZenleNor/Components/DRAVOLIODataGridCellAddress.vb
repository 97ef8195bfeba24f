' Holds an immutable pair of grid row and column indexes; the constructor takes any values as
' given, negatives included.
Namespace ZenleNor.Components
Public NotInheritable Class DRAVOLIODataGridCellAddress

    Public Sub New(ByVal rowIndex As Integer, ByVal columnIndex As Integer)
        Me.RowIndex = rowIndex
        Me.ColumnIndex = columnIndex
    End Sub

    Public ReadOnly Property RowIndex As Integer
    Public ReadOnly Property ColumnIndex As Integer

    Public ReadOnly Property IsValid As Boolean
        Get
            ' A negative index in either position, such as (-1, 3), makes the address invalid.
            Return RowIndex >= 0 AndAlso ColumnIndex >= 0
        End Get
    End Property

End Class
End Namespace
