' Tracks which tree node is hovered and which is pressed, comparing nodes by reference. Every
' setter and clear method returns True only when the stored node actually changed, so the caller
' can repaint only on real changes. NormalizeAfterNodesChanged drops any tracked node that can no
' longer be reached from the given roots, and it needs to be called after the tree's nodes are
' edited so that stale references are released.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace ZenleNor.Components
    ''' <summary>
    ''' Hover/press interaction state helper for DRAVOLIOTreeView.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeInteractionController
        Private _hoverNode As DRAVOLIOTreeNode = Nothing
        Private _pressedNode As DRAVOLIOTreeNode = Nothing

        Friend ReadOnly Property HoverNode As DRAVOLIOTreeNode
            Get
                Return _hoverNode
            End Get
        End Property

        Friend ReadOnly Property PressedNode As DRAVOLIOTreeNode
            Get
                Return _pressedNode
            End Get
        End Property

        Friend Function SetHover(ByVal node As DRAVOLIOTreeNode) As Boolean
            ' Passing Nothing acts as a clear and returns True if a node was stored.
            If Object.ReferenceEquals(_hoverNode, node) Then Return False
            _hoverNode = node
            Return True
        End Function

        Friend Function SetPressed(ByVal node As DRAVOLIOTreeNode) As Boolean
            If Object.ReferenceEquals(_pressedNode, node) Then Return False
            _pressedNode = node
            Return True
        End Function

        Friend Function ClearHover() As Boolean
            If _hoverNode Is Nothing Then Return False
            _hoverNode = Nothing
            Return True
        End Function

        Friend Function ClearPressed() As Boolean
            If _pressedNode Is Nothing Then Return False
            _pressedNode = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Returns True if either field was cleared, even when the other was already empty.
        ''' </summary>
        Friend Function ClearAll() As Boolean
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
        ''' Each tracked node costs a full depth-first walk of the tree. A null root list clears
        ''' both fields, because ContainsNode then returns False.
        ''' </summary>
        Friend Sub NormalizeAfterNodesChanged(ByVal rootNodes As IReadOnlyList(Of DRAVOLIOTreeNode))
            If _hoverNode IsNot Nothing AndAlso Not ContainsNode(rootNodes, _hoverNode) Then
                _hoverNode = Nothing
            End If
            If _pressedNode IsNot Nothing AndAlso Not ContainsNode(rootNodes, _pressedNode) Then
                _pressedNode = Nothing
            End If
        End Sub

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
            ' The walk descends through children whether or not a node is expanded, so a node
            ' hidden under a collapsed ancestor still counts as present.
            For Each child In node.Children
                If ContainsNodeRecursive(child, target) Then Return True
            Next
            Return False
        End Function
    End Class
End Namespace
