Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace ZenleNor.Components
    ''' <summary>
    ''' Single-selection state helper for DRAVOLIOTreeView.
    ''' Keeps selected-node logic separated from control-level rendering/input orchestration.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeSelectionState
        ''' <summary>
        ''' Holds at most one node. Comparisons use reference identity, so two distinct nodes with
        ''' equal content never count as the same selection.
        ''' </summary>
        Private _selectedNode As DRAVOLIOTreeNode = Nothing

        ''' <summary>
        ''' Current selected node, or null when selection is empty.
        ''' </summary>
        Friend ReadOnly Property SelectedNode As DRAVOLIOTreeNode
            Get
                Return _selectedNode
            End Get
        End Property

        ''' <summary>
        ''' Returns true when the specified node is currently selected.
        ''' </summary>
        Friend Function IsSelected(ByVal node As DRAVOLIOTreeNode) As Boolean
            ' Nothing is never reported as selected, even when the selection is empty.
            Return node IsNot Nothing AndAlso Object.ReferenceEquals(_selectedNode, node)
        End Function

        ''' <summary>
        ''' Sets selected node in single-selection mode.
        ''' Returns true when selection changed.
        ''' </summary>
        Friend Function SetSingle(ByVal node As DRAVOLIOTreeNode) As Boolean
            ' Passing Nothing clears the selection and returns True only if something was
            ' selected.
            If Object.ReferenceEquals(_selectedNode, node) Then Return False
            _selectedNode = node
            Return True
        End Function

        ''' <summary>
        ''' Clears current selection.
        ''' Returns true when selection changed.
        ''' </summary>
        Friend Function Clear() As Boolean
            If _selectedNode Is Nothing Then Return False
            _selectedNode = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Ensures selected node still exists in current root tree.
        ''' </summary>
        Friend Sub NormalizeAfterNodesChanged(ByVal rootNodes As IReadOnlyList(Of DRAVOLIOTreeNode))
            ' The whole tree is walked, not just visible rows, so a node hidden inside a collapsed
            ' parent stays selected. A Nothing root list clears any selection.
            If _selectedNode Is Nothing Then Return
            If Not ContainsNode(rootNodes, _selectedNode) Then
                _selectedNode = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Depth-first search by reference. Cost grows with the total node count.
        ''' </summary>
        Private Shared Function ContainsNode(ByVal nodes As IReadOnlyList(Of DRAVOLIOTreeNode),
                                             ByVal target As DRAVOLIOTreeNode) As Boolean
            If nodes Is Nothing OrElse target Is Nothing Then Return False
            For Each item In nodes
                If ContainsNodeRecursive(item, target) Then Return True
            Next
            Return False
        End Function

        Private Shared Function ContainsNodeRecursive(ByVal node As DRAVOLIOTreeNode,
                                                      ByVal target As DRAVOLIOTreeNode) As Boolean
            If node Is Nothing OrElse target Is Nothing Then Return False
            If Object.ReferenceEquals(node, target) Then Return True
            For Each child In node.Children
                If ContainsNodeRecursive(child, target) Then Return True
            Next
            Return False
        End Function
    End Class
End Namespace
