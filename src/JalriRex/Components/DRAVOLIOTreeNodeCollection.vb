' Exposes a tree's root nodes as a read-only list that also offers Add, Remove and Clear. Reads go
' straight to a list shared with the owning view, while every change goes through the owner's
' internal methods. Add ignores null nodes, and Remove returns False for them.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections
Imports System.Collections.Generic

Namespace JalriRex.Components

    ''' <summary>
    ''' Small controlled public collection wrapper for root tree nodes.
    ''' Mutation methods forward to DRAVOLIOTreeView.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTreeNodeCollection
        Implements IReadOnlyList(Of DRAVOLIOTreeNode)

        ''' <summary>
        ''' _items holds the list reference passed in by the owner, so reads always reflect the
        ''' owner's current root set.
        ''' </summary>
        Private ReadOnly _owner As DRAVOLIOTreeView
        Private ReadOnly _items As List(Of DRAVOLIOTreeNode)

        Friend Sub New(owner As DRAVOLIOTreeView, items As List(Of DRAVOLIOTreeNode))
            _owner = owner
            _items = items
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As DRAVOLIOTreeNode Implements IReadOnlyList(Of DRAVOLIOTreeNode).Item
            Get
                Return _items(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements IReadOnlyCollection(Of DRAVOLIOTreeNode).Count
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' Creates a node with the given text, adds it through the owner and returns the created
        ''' node.
        ''' </summary>
        Public Function Add(text As String) As DRAVOLIOTreeNode
            Dim node As New DRAVOLIOTreeNode(text)
            Add(node)
            Return node
        End Function

        ''' <summary>
        ''' Does not change _items itself; whether the node appears in the list is up to
        ''' AddRootInternal.
        ''' </summary>
        Public Sub Add(node As DRAVOLIOTreeNode)
            If node Is Nothing Then Return
            _owner.AddRootInternal(node)
        End Sub

        Public Function Remove(node As DRAVOLIOTreeNode) As Boolean
            If node Is Nothing Then Return False
            Return _owner.RemoveRootInternal(node)
        End Function

        Public Sub Clear()
            _owner.ClearNodesInternal()
        End Sub

        ''' <summary>
        ''' Contains and IndexOf search only the root list, so a nested child is not found.
        ''' </summary>
        Public Function Contains(node As DRAVOLIOTreeNode) As Boolean
            Return _items.Contains(node)
        End Function

        Public Function IndexOf(node As DRAVOLIOTreeNode) As Integer
            Return _items.IndexOf(node)
        End Function

        ''' <summary>
        ''' As with any List enumerator, enumerating while the owner changes the list throws.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of DRAVOLIOTreeNode) Implements IEnumerable(Of DRAVOLIOTreeNode).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function

    End Class

End Namespace
