Option Strict On
Option Explicit On

Imports System.Collections
Imports System.Collections.Generic

Namespace ZenleNor.Components
    ''' <summary>
    ''' Read-only root-node collection exposed by <see cref="DRAVOLIOTreeView"/>.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTreeNodeCollection
        Implements IReadOnlyList(Of DRAVOLIOTreeNode)

        ''' <summary>
        ''' Mutations go through the owner so it can keep its own state in step; reads go straight
        ''' to the list.
        ''' </summary>
        Private ReadOnly _owner As DRAVOLIOTreeView
        Private ReadOnly _items As List(Of DRAVOLIOTreeNode)

        ''' <summary>
        ''' The list is stored as passed, not copied. Changes the owner makes to it show up here at
        ''' once.
        ''' </summary>
        Friend Sub New(ByVal owner As DRAVOLIOTreeView, ByVal items As List(Of DRAVOLIOTreeNode))
            _owner = owner
            _items = items
        End Sub

        ''' <summary>
        ''' Gets a root node by index.
        ''' </summary>
        Public ReadOnly Property Item(ByVal index As Integer) As DRAVOLIOTreeNode Implements IReadOnlyList(Of DRAVOLIOTreeNode).Item
            Get
                ' Out-of-range indexes throw ArgumentOutOfRangeException from List(Of T).
                Return _items(index)
            End Get
        End Property

        ''' <summary>
        ''' Gets the root node count.
        ''' </summary>
        Public ReadOnly Property Count As Integer Implements IReadOnlyCollection(Of DRAVOLIOTreeNode).Count
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' Creates and appends a root node using the supplied text.
        ''' </summary>
        Public Function Add(ByVal text As String) As DRAVOLIOTreeNode
            ' Returns the new node so the caller can set it up after it is in the tree.
            Dim node As New DRAVOLIOTreeNode(text)
            Me.Add(node)
            Return node
        End Function

        ''' <summary>
        ''' Appends an existing node to the tree root collection.
        ''' </summary>
        Public Sub Add(ByVal node As DRAVOLIOTreeNode)
            ' A Nothing node is silently ignored rather than raising an error.
            If node Is Nothing Then Exit Sub
            _owner.AddRootInternal(node)
        End Sub

        ''' <summary>
        ''' Removes a root node from the tree.
        ''' </summary>
        Public Function Remove(ByVal node As DRAVOLIOTreeNode) As Boolean
            ' Returns False for Nothing without asking the owner.
            If node Is Nothing Then Return False
            Return _owner.RemoveRootInternal(node)
        End Function

        ''' <summary>
        ''' Removes all root nodes from the tree.
        ''' </summary>
        Public Sub Clear()
            _owner.ClearNodesInternal()
        End Sub

        ''' <summary>
        ''' Returns whether the root collection contains the supplied node.
        ''' </summary>
        Public Function Contains(ByVal node As DRAVOLIOTreeNode) As Boolean
            Return _items.Contains(node)
        End Function

        ''' <summary>
        ''' Returns the root-node index of the supplied node.
        ''' </summary>
        Public Function IndexOf(ByVal node As DRAVOLIOTreeNode) As Integer
            Return _items.IndexOf(node)
        End Function

        ''' <summary>Returns an enumerator over root nodes.</summary>
        Public Function GetEnumerator() As IEnumerator(Of DRAVOLIOTreeNode) _
            Implements IEnumerable(Of DRAVOLIOTreeNode).GetEnumerator
            ' Uses the List(Of T) enumerator, which throws InvalidOperationException if the owner
            ' changes the list during enumeration.
            Return _items.GetEnumerator()
        End Function

        ''' <summary>
        ''' Non-generic form, kept private so callers see only the typed enumerator.
        ''' </summary>
        Private Function GetEnumerator2() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class
End Namespace
