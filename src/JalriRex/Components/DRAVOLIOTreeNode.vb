Namespace JalriRex.Components
    ''' <summary>
    ''' Represents a single node inside a <see cref="DRAVOLIOTree"/>. Nodes form a simple tree structure with
    ''' automatic parent tracking, expansion state and convenient child management helpers so host
    ''' applications can author hierarchical content without manually managing lists.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTreeNode
        Private ReadOnly _children As New List(Of DRAVOLIOTreeNode)
        Private _parent As DRAVOLIOTreeNode = Nothing
        Private _text As String = String.Empty
        ''' <summary>
        ''' New nodes start expanded.
        ''' </summary>
        Private _isExpanded As Boolean = True
        Private _tag As Object = Nothing

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Creates a node with the provided display text.
        ''' </summary>
        Public Sub New(text As String)
            ' Nothing is stored as an empty string, so Text never returns Nothing.
            _text = If(text, String.Empty)
        End Sub

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Arbitrary data associated with the node so consumers can attach identifiers or view models.
        ''' </summary>
        Public Property Tag As Object
            Get
                Return _tag
            End Get
            Set(value As Object)
                _tag = value
            End Set
        End Property

        ''' <summary>
        ''' Indicates whether the node is currently expanded.
        ''' </summary>
        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set(value As Boolean)
                _isExpanded = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the parent node or <c>Nothing</c> when the node is attached directly to the tree.
        ''' </summary>
        Public ReadOnly Property Parent As DRAVOLIOTreeNode
            Get
                Return _parent
            End Get
        End Property

        ''' <summary>
        ''' Returns the immediate children of the node. The collection is read-only to ensure parent
        ''' references stay consistent through the helper APIs.
        ''' </summary>
        Public ReadOnly Property Children As IReadOnlyList(Of DRAVOLIOTreeNode)
            Get
                Return _children
            End Get
        End Property

        ''' <summary>
        ''' Convenience helper indicating whether the node has any children.
        ''' </summary>
        Public ReadOnly Property HasChildren As Boolean
            Get
                Return _children.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Returns the new child rather than this node, so further fluent calls apply to the child.
        ''' </summary>
        Public Function AddChild(text As String) As DRAVOLIOTreeNode
            Dim node As New DRAVOLIOTreeNode(text)
            AddChild(node)
            Return node
        End Function

        ''' <summary>
        ''' Adds a child node, reparenting it when necessary. Attempting to add a node to itself or
        ''' creating a cycle is ignored to avoid corrupting the tree.
        ''' </summary>
        Public Sub AddChild(node As DRAVOLIOTreeNode)
            If node Is Nothing Then Return
            If ReferenceEquals(node, Me) Then Return
            ' Adding this node's own ancestor would make a loop, so such calls are silently
            ' ignored.
            If IsNodeInAncestorChain(node) Then Return

            ' Detaching from the old parent first keeps a node in only one Children list.
            ' Re-adding an existing child removes it and appends it again, moving it to the end
            ' instead of duplicating it.
            If node._parent IsNot Nothing Then
                node._parent.RemoveChild(node)
            End If

            node._parent = Me
            _children.Add(node)
        End Sub

        ''' <summary>
        ''' Removes the specified child when present and clears its parent reference.
        ''' </summary>
        Public Function RemoveChild(node As DRAVOLIOTreeNode) As Boolean
            If node Is Nothing Then Return False

            ' Returns False and leaves the parent untouched when the node is not a direct child of
            ' this node.
            Dim removed As Boolean = _children.Remove(node)
            If removed Then
                node._parent = Nothing
            End If
            Return removed
        End Function

        ''' <summary>
        ''' Removes all children and clears their parent references.
        ''' </summary>
        Public Sub ClearChildren()
            ' Parent references are cleared in a loop that only reads the list. Clear runs
            ' afterwards because changing the list inside For Each would throw.
            For Each child As DRAVOLIOTreeNode In _children
                child._parent = Nothing
            Next
            _children.Clear()
        End Sub

        ''' <summary>
        ''' Walks from this node up to the root. Returns True when the node is this node or any of
        ''' its ancestors.
        ''' </summary>
        Private Function IsNodeInAncestorChain(node As DRAVOLIOTreeNode) As Boolean
            Dim walker As DRAVOLIOTreeNode = Me
            Do While walker IsNot Nothing
                If ReferenceEquals(walker, node) Then Return True
                walker = walker.Parent
            Loop
            Return False
        End Function

        ''' <summary>
        ''' Helper used by configuration code to create a node.
        ''' </summary>
        Public Shared Function Create(text As String) As DRAVOLIOTreeNode
            Return New DRAVOLIOTreeNode(text)
        End Function

        Public Function WithText(text As String) As DRAVOLIOTreeNode
            Me.Text = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithTag(value As Object) As DRAVOLIOTreeNode
            Me.Tag = value
            Return Me
        End Function

        Public Function Expanded(Optional value As Boolean = True) As DRAVOLIOTreeNode
            Me.IsExpanded = value
            Return Me
        End Function

        Public Function Collapsed() As DRAVOLIOTreeNode
            Me.IsExpanded = False
            Return Me
        End Function

        Public Function Add(text As String) As DRAVOLIOTreeNode
            ' Unlike Add(node), which returns this node, this overload returns the newly created
            ' child.
            Return AddChild(text)
        End Function

        Public Function Add(node As DRAVOLIOTreeNode) As DRAVOLIOTreeNode
            AddChild(node)
            Return Me
        End Function

        ''' <summary>
        ''' A Nothing sequence is ignored. Nothing items and items that would form a loop are
        ''' skipped by AddChild.
        ''' </summary>
        Public Function AddChildren(nodes As IEnumerable(Of DRAVOLIOTreeNode)) As DRAVOLIOTreeNode
            If nodes Is Nothing Then Return Me
            For Each item As DRAVOLIOTreeNode In New List(Of DRAVOLIOTreeNode)(nodes)
                AddChild(item)
            Next
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOTreeNode
            ClearChildren()
            Return Me
        End Function
    End Class
End Namespace
