' A mutable tree node that keeps an ordered child list, a link to its parent, and a reference to
' an owning DRAVOLIOTreeView shared by its whole subtree. AddChild, RemoveChild and ClearChildren
' keep parent links and owner references consistent across the moved subtree, then report a
' structure change to the owner. Text and expansion setters notify only when the value actually
' changes. Chaining methods wrap these operations for fluent tree building, and every notification
' is skipped while no owner is attached.
Namespace ZenleNor.Components
    Public NotInheritable Class DRAVOLIOTreeNode
        Private ReadOnly _children As New List(Of DRAVOLIOTreeNode)()
        ''' <summary>
        ''' Read-only wrapper over _children, created once in the constructor; it shows the live
        ''' list, so callers see later edits but cannot add or remove through it.
        ''' </summary>
        Private ReadOnly _childrenView As IReadOnlyList(Of DRAVOLIOTreeNode)
        Private _parent As DRAVOLIOTreeNode = Nothing
        Private _ownerTree As DRAVOLIOTreeView = Nothing
        Private _text As String = String.Empty
        Private _isExpanded As Boolean = True
        Private _tag As Object = Nothing

        ''' <summary>
        ''' The other constructor chains here, so the children view is always created.
        ''' </summary>
        Public Sub New()
            _childrenView = _children.AsReadOnly()
        End Sub

        Public Sub New(text As String)
            Me.New()
            _text = If(text, String.Empty)
        End Sub

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string, so Text never returns Nothing.
                Dim newText = If(value, String.Empty)

                ' The comparison is ordinal, so a change in case alone still notifies; assigning
                ' identical text raises nothing.
                If String.Equals(_text, newText, StringComparison.Ordinal) Then
                    Return
                End If

                _text = newText
                NotifyOwnerVisualChanged()
            End Set
        End Property

        Public Property Tag As Object
            Get
                Return _tag
            End Get
            Set(value As Object)
                _tag = value
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set(value As Boolean)
                ' Public changes notify the owner; the owner uses SetExpandedFromOwner instead,
                ' which changes state silently.
                SetExpandedCore(value, notifyOwner:=True)
            End Set
        End Property

        Public ReadOnly Property Parent As DRAVOLIOTreeNode
            Get
                Return _parent
            End Get
        End Property

        Public ReadOnly Property Children As IReadOnlyList(Of DRAVOLIOTreeNode)
            Get
                Return _childrenView
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return _children.Count > 0
            End Get
        End Property

        Public Function AddChild(text As String) As DRAVOLIOTreeNode
            Dim node As New DRAVOLIOTreeNode(text)
            AddChild(node)
            Return node
        End Function

        Public Sub AddChild(node As DRAVOLIOTreeNode)
            If node Is Nothing Then
                Return
            End If

            ' Self, and any node already above this one (checked next), are rejected silently;
            ' adding either would make a cycle.
            If ReferenceEquals(node, Me) Then
                Return
            End If

            If IsNodeInAncestorChain(node) Then
                Return
            End If

            ' The node leaves its old parent or its owner's root list first. If the old parent is
            ' this node, it is removed and then re-added at the end: with children [X, Y],
            ' AddChild(X) gives [Y, X] and raises two structure notifications.
            If node._parent IsNot Nothing Then
                node._parent.RemoveChild(node)
            ElseIf node._ownerTree IsNot Nothing Then
                node._ownerTree.RemoveRootInternal(node)
            End If

            If _children.Contains(node) Then
                Return
            End If

            node._parent = Me
            _children.Add(node)
            ' The new child's subtree takes this node's owner, which may be Nothing.
            node.AttachTreeOwner(_ownerTree)
            NotifyOwnerStructureChanged()
        End Sub

        Public Function RemoveChild(node As DRAVOLIOTreeNode) As Boolean
            If node Is Nothing Then
                Return False
            End If

            Dim owner = _ownerTree
            ' Only a removal that really happened clears the child's parent and owner and
            ' notifies; the notification names this node, not the removed one.
            Dim removed = _children.Remove(node)

            If removed Then
                node._parent = Nothing
                node.AttachTreeOwner(Nothing)
                If owner IsNot Nothing Then
                    owner.NotifyNodeStructureChanged(Me)
                End If
            End If

            Return removed
        End Function

        Public Sub ClearChildren()
            If _children.Count = 0 Then
                Return
            End If

            Dim owner = _ownerTree

            ' Each child subtree is detached before the list is emptied, and the owner hears a
            ' single notification for the whole batch.
            For Each child In _children
                child._parent = Nothing
                child.AttachTreeOwner(Nothing)
            Next

            _children.Clear()
            If owner IsNot Nothing Then
                owner.NotifyNodeStructureChanged(Me)
            End If
        End Sub

        Private Function IsNodeInAncestorChain(node As DRAVOLIOTreeNode) As Boolean
            ' The walk starts at Me, so the chain includes this node itself: for A > B > C,
            ' C.IsNodeInAncestorChain(A) is True.
            Dim current As DRAVOLIOTreeNode = Me

            While current IsNot Nothing
                If ReferenceEquals(current, node) Then
                    Return True
                End If

                current = current.Parent
            End While

            Return False
        End Function

        Friend ReadOnly Property OwnerTree As DRAVOLIOTreeView
            Get
                Return _ownerTree
            End Get
        End Property

        Friend Sub AttachTreeOwner(owner As DRAVOLIOTreeView)
            ' Even when the owner is unchanged, the recursion continues, so descendants holding a
            ' different owner are brought in line; the cost grows with the size of the subtree.
            If ReferenceEquals(_ownerTree, owner) Then
                For Each child In _children
                    child.AttachTreeOwner(owner)
                Next
                Return
            End If

            _ownerTree = owner

            For Each child In _children
                child.AttachTreeOwner(owner)
            Next
        End Sub

        Friend Function SetExpandedFromOwner(value As Boolean) As Boolean
            ' Returns whether the state changed, without calling back into the owner's expansion
            ' notification.
            Return SetExpandedCore(value, notifyOwner:=False)
        End Function

        Private Function SetExpandedCore(value As Boolean, notifyOwner As Boolean) As Boolean
            If _isExpanded = value Then
                Return False
            End If

            _isExpanded = value
            If notifyOwner Then
                NotifyOwnerExpansionChanged()
            End If
            Return True
        End Function

        Private Sub NotifyOwnerVisualChanged()
            If _ownerTree IsNot Nothing Then
                _ownerTree.NotifyNodeVisualChanged(Me)
            End If
        End Sub

        Private Sub NotifyOwnerStructureChanged()
            If _ownerTree IsNot Nothing Then
                _ownerTree.NotifyNodeStructureChanged(Me)
            End If
        End Sub

        Private Sub NotifyOwnerExpansionChanged()
            If _ownerTree IsNot Nothing Then
                _ownerTree.NotifyNodeExpansionChanged(Me)
            End If
        End Sub

        Public Shared Function Create(text As String) As DRAVOLIOTreeNode
            Return New DRAVOLIOTreeNode(text)
        End Function

        Public Function WithText(text As String) As DRAVOLIOTreeNode
            Me.Text = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithTag(value As Object) As DRAVOLIOTreeNode
            Tag = value
            Return Me
        End Function

        Public Function Expanded(Optional value As Boolean = True) As DRAVOLIOTreeNode
            IsExpanded = value
            Return Me
        End Function

        Public Function Collapsed() As DRAVOLIOTreeNode
            IsExpanded = False
            Return Me
        End Function

        Public Function Add(text As String) As DRAVOLIOTreeNode
            ' Returns the new child, while Add(node) returns Me, so chains continue on different
            ' nodes.
            Return AddChild(text)
        End Function

        Public Function Add(node As DRAVOLIOTreeNode) As DRAVOLIOTreeNode
            AddChild(node)
            Return Me
        End Function

        Public Function AddChildren(nodes As IEnumerable(Of DRAVOLIOTreeNode)) As DRAVOLIOTreeNode
            If nodes Is Nothing Then
                Return Me
            End If

            ' The input is copied first because AddChild detaches each node from its old parent.
            ' With AddChildren(other.Children), that detaching would change the list being
            ' enumerated.
            For Each node In New List(Of DRAVOLIOTreeNode)(nodes)
                AddChild(node)
            Next

            Return Me
        End Function

        Public Function Clear() As DRAVOLIOTreeNode
            ClearChildren()
            Return Me
        End Function
    End Class
End Namespace
