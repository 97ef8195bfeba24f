Namespace ZenleNor.Application
    ''' <summary>
    ''' Outcome of the selection panel. Its values are fixed at construction, with no setters.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSelectionPanelResult
        Private ReadOnly _selectedKeys As IReadOnlyList(Of String)
        Private ReadOnly _selectedItems As IReadOnlyList(Of DRAVOLIOSelectionPanelItem)

        Friend Sub New(commandId As String, cancelled As Boolean, selectedKeys As IReadOnlyList(Of String), selectedItems As IReadOnlyList(Of DRAVOLIOSelectionPanelItem), Optional userState As Object = Nothing)
            Me.CommandId = If(commandId, String.Empty)
            Me.Cancelled = cancelled
            ' Null lists become empty, so SelectedKeys and SelectedItems are never Nothing. The
            ' lists given are kept by reference, not copied.
            _selectedKeys = If(selectedKeys, New List(Of String)())
            _selectedItems = If(selectedItems, New List(Of DRAVOLIOSelectionPanelItem)())
            Me.UserState = userState
        End Sub

        Friend Shared Function Cancel(Optional userState As Object = Nothing) As DRAVOLIOSelectionPanelResult
            ' A cancelled result carries no keys and no items, so HasSelection is False and
            ' CommandId is empty.
            Return New DRAVOLIOSelectionPanelResult(String.Empty, True, New List(Of String)(), New List(Of DRAVOLIOSelectionPanelItem)(), userState)
        End Function

        ''' <summary>
        ''' Gets the command id that closed the panel.
        ''' </summary>
        Friend ReadOnly Property CommandId As String

        ''' <summary>
        ''' Gets whether the host was cancelled.
        ''' </summary>
        Friend ReadOnly Property Cancelled As Boolean

        ''' <summary>
        ''' Gets caller data returned to the caller.
        ''' </summary>
        Friend ReadOnly Property UserState As Object

        ''' <summary>
        ''' Gets selected keys in item order.
        ''' </summary>
        Friend ReadOnly Property SelectedKeys As IReadOnlyList(Of String)
            Get
                Return _selectedKeys
            End Get
        End Property

        ''' <summary>
        ''' Gets selected item snapshots in item order.
        ''' </summary>
        Friend ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOSelectionPanelItem)
            Get
                Return _selectedItems
            End Get
        End Property

        ''' <summary>
        ''' Gets whether any selection remains.
        ''' </summary>
        Friend ReadOnly Property HasSelection As Boolean
            Get
                ' This looks at the keys alone. A result built with items but an empty key list
                ' reports False.
                Return _selectedKeys IsNot Nothing AndAlso _selectedKeys.Count > 0
            End Get
        End Property
    End Class
End Namespace
