' Holds the hovered and pressed nodes of a tree as object references. Each setter and clear method
' reports whether anything changed, so the caller can skip a repaint when it returns False. After
' the node set changes, NormalizeAfterNodesChanged drops either reference if that node can no
' longer be reached by walking from the roots. This keeps a removed node from staying highlighted.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace JalriRex.Components

    ''' <summary>
    ''' Tracks transient tree interaction state (hover and pressed nodes).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeInteractionController

        ''' <summary>
        ''' Nothing means no node. The two fields are independent, so the same node can be hovered
        ''' and pressed at once.
        ''' </summary>
        Private _hoverNode As DRAVOLIOTreeNode = Nothing
        Private _pressedNode As DRAVOLIOTreeNode = Nothing

        Public ReadOnly Property HoverNode As DRAVOLIOTreeNode
            Get
                Return _hoverNode
            End Get
        End Property

        Public ReadOnly Property PressedNode As DRAVOLIOTreeNode
            Get
                Return _pressedNode
            End Get
        End Property

        ''' <summary>
        ''' Compares by reference. Passing Nothing clears the hover and returns True if a node was
        ''' hovered.
        ''' </summary>
        Public Function SetHover(node As DRAVOLIOTreeNode) As Boolean
            If ReferenceEquals(_hoverNode, node) Then Return False
            _hoverNode = node
            Return True
        End Function

        Public Function SetPressed(node As DRAVOLIOTreeNode) As Boolean
            If ReferenceEquals(_pressedNode, node) Then Return False
            _pressedNode = node
            Return True
        End Function

        Public Function ClearHover() As Boolean
            If _hoverNode Is Nothing Then Return False
            _hoverNode = Nothing
            Return True
        End Function

        Public Function ClearPressed() As Boolean
            If _pressedNode Is Nothing Then Return False
            _pressedNode = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Clears both fields and returns True if at least one of them was set.
        ''' </summary>
        Public Function ClearAll() As Boolean
            Dim changed As Boolean = False
            If _hoverNode IsNot Nothing Then
                _hoverNode = Nothing
                changed = True
            End If

            If _pressedNode IsNot Nothing Then
                _pressedNode = Nothing
                changed = True
            End If

            Return changed
        End Function

        ''' <summary>
        ''' Each field is searched for separately through the whole tree, including collapsed
        ''' branches. A null root list clears both fields.
        ''' </summary>
        Public Sub NormalizeAfterNodesChanged(rootNodes As IReadOnlyList(Of DRAVOLIOTreeNode))
            If _hoverNode IsNot Nothing AndAlso Not ContainsNode(rootNodes, _hoverNode) Then
                _hoverNode = Nothing
            End If

            If _pressedNode IsNot Nothing AndAlso Not ContainsNode(rootNodes, _pressedNode) Then
                _pressedNode = Nothing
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
        ''' Depth-first search by reference; its cost grows with the number of nodes under the
        ''' roots.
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
