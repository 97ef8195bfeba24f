' Carries the address and the old and new values of a committed cell value change to event
' handlers.
Namespace ZenleNor.Components
''' <summary>
''' Enthaelt einen bestaetigten Wertwechsel einer normalen DRAVOLIODataGrid-Zelle.
''' </summary>
Public NotInheritable Class DRAVOLIODataGridCellValueChangedEventArgs
    Inherits EventArgs

    Private ReadOnly _Address As DRAVOLIODataGridCellAddress

    Friend Sub New(address As DRAVOLIODataGridCellAddress,
                   oldValue As Object,
                   newValue As Object)
        ' A missing address is replaced by (-1, -1), so handlers always get an address object.
        _Address = If(address, New DRAVOLIODataGridCellAddress(-1, -1))
        Me.OldValue = oldValue
        Me.NewValue = newValue
    End Sub

    Public ReadOnly Property Address As DRAVOLIODataGridCellAddress
        Get
            Return _Address
        End Get
    End Property

    Public ReadOnly Property OldValue As Object
    Public ReadOnly Property NewValue As Object

End Class
End Namespace
