' Keeps a single selected node, by reference, for a tree view. SetSingle and Clear report whether
' the selection actually changed. NormalizeAfterNodesChanged drops the selection once its node can
' no longer be reached from the roots, so SelectedNode is part of the tree after each
' normalization.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace JalriRex.Components

    ''' <summary>
    ''' Own-model single-selection state for the DRAVOLIOTreeView control.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeSelectionState

        Private _selectedNode As DRAVOLIOTreeNode = Nothing

        Public ReadOnly Property SelectedNode As DRAVOLIOTreeNode
            Get
                Return _selectedNode
            End Get
        End Property

        ''' <summary>
        ''' A null node is never reported as selected, even when nothing is selected.
        ''' </summary>
        Public Function IsSelected(node As DRAVOLIOTreeNode) As Boolean
            Return node IsNot Nothing AndAlso ReferenceEquals(_selectedNode, node)
        End Function

        ''' <summary>
        ''' Passing Nothing clears the selection. Returns False when the same reference is already
        ''' selected.
        ''' </summary>
        Public Function SetSingle(node As DRAVOLIOTreeNode) As Boolean
            If ReferenceEquals(_selectedNode, node) Then Return False
            _selectedNode = node
            Return True
        End Function

        Public Function Clear() As Boolean
            If _selectedNode Is Nothing Then Return False
            _selectedNode = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Searches the whole tree, including collapsed branches, so a node hidden by a collapse
        ''' stays selected. A null root list clears any selection.
        ''' </summary>
        Public Sub NormalizeAfterNodesChanged(rootNodes As IReadOnlyList(Of DRAVOLIOTreeNode))
            If _selectedNode Is Nothing Then Return
            If Not ContainsNode(rootNodes, _selectedNode) Then
                _selectedNode = Nothing
            End If
        End Sub

        Private Shared Function ContainsNode(nodes As IReadOnlyList(Of DRAVOLIOTreeNode), target As DRAVOLIOTreeNode) As Boolean
            If nodes Is Nothing OrElse target Is Nothing Then Return False

            For Each candidate As DRAVOLIOTreeNode In nodes
                If ContainsNodeRecursive(candidate, target) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Depth-first search by reference through Children at every level.
        ''' </summary>
        Private Shared Function ContainsNodeRecursive(node As DRAVOLIOTreeNode, target As DRAVOLIOTreeNode) As Boolean
            If node Is Nothing OrElse target Is Nothing Then Return False
            If ReferenceEquals(node, target) Then Return True

            For Each child As DRAVOLIOTreeNode In node.Children
                If ContainsNodeRecursive(child, target) Then
                    Return True
                End If
            Next

            Return False
        End Function

    End Class

End Namespace
