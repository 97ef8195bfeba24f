' Snapshot of an explorer's selection and location, passed to the float session when it is
' accepted. The constructor replaces a null list or strings with empty ones, leaving only
' SelectedItem and CurrentFolder possibly Nothing. FromExplorer copies the explorer's selected
' items into a new list and skips null entries, so the result's list is separate from the view's
' own collection.
Option Strict On
Option Explicit On

Imports JalriRex.Components

Namespace JalriRex.FloatRuntime

    Public NotInheritable Class DRAVOLIOFileExplorerFloatResult

        Public ReadOnly Property SelectedItem As DRAVOLIOFileExplorerItem

        Public ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem)

        Public ReadOnly Property CurrentFolder As DRAVOLIOFileExplorerItem

        Public ReadOnly Property CurrentPath As String

        Public ReadOnly Property CurrentDisplayPath As String

        Public Sub New(selectedItem As DRAVOLIOFileExplorerItem,
                   selectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem),
                   currentFolder As DRAVOLIOFileExplorerItem,
                   currentPath As String,
                   currentDisplayPath As String)
            Me.SelectedItem = selectedItem
            ' A non-null list passed in is stored as is, not copied.
            Me.SelectedItems = If(selectedItems, New List(Of DRAVOLIOFileExplorerItem)())
            Me.CurrentFolder = currentFolder
            Me.CurrentPath = If(currentPath, String.Empty)
            Me.CurrentDisplayPath = If(currentDisplayPath, String.Empty)
        End Sub

        Public Shared Function FromExplorer(explorer As DRAVOLIOFileExplorerView) As DRAVOLIOFileExplorerFloatResult
            If explorer Is Nothing Then
                ' A null explorer yields an empty result rather than an exception.
                Return New DRAVOLIOFileExplorerFloatResult(Nothing, New List(Of DRAVOLIOFileExplorerItem)(), Nothing, String.Empty, String.Empty)
            End If

            Dim selectedItems As New List(Of DRAVOLIOFileExplorerItem)()
            Dim explorerSelectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem) = explorer.SelectedItems

            If explorerSelectedItems IsNot Nothing Then

                Dim selectedItem As DRAVOLIOFileExplorerItem

                ' For example, a selection of [a, Nothing, b] becomes [a, b].
                For Each selectedItem In explorerSelectedItems
                    If selectedItem IsNot Nothing Then
                        selectedItems.Add(selectedItem)
                    End If
                Next selectedItem

            End If

            ' SelectedItem is read straight from the explorer and is not checked against the
            ' filtered list.
            Return New DRAVOLIOFileExplorerFloatResult(
            selectedItem:=explorer.SelectedItem,
            selectedItems:=selectedItems,
            currentFolder:=explorer.CurrentFolder,
            currentPath:=explorer.CurrentPath,
            currentDisplayPath:=explorer.CurrentDisplayPath)
        End Function
    End Class

End Namespace
