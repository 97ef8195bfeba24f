' Flattens a tree into the rows currently shown, in depth-first pre-order, and tags each row with
' its depth, starting at 0 for the roots. Children are visited only under nodes that are both
' expanded and have children, so collapsed subtrees add no rows.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace JalriRex.Components

    ''' <summary>
    ''' Builds a stable flattened visible-row snapshot from expanded tree nodes.
    ''' This class intentionally separates tree layout from tree rendering.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeLayoutEngine

        ''' <summary>
        ''' One visible row. Depth counts levels below the root list and sets the indentation used
        ''' by the hit-test layout.
        ''' </summary>
        Friend Structure VisibleNodeEntry
            Public Node As DRAVOLIOTreeNode
            Public Depth As Integer
        End Structure

        ''' <summary>
        ''' A null root list gives an empty result, and AppendVisible skips null nodes in the list.
        ''' </summary>
        Public Function Flatten(rootNodes As IReadOnlyList(Of DRAVOLIOTreeNode)) As List(Of VisibleNodeEntry)
            Dim result As New List(Of VisibleNodeEntry)()

            If rootNodes Is Nothing Then
                Return result
            End If

            For Each node As DRAVOLIOTreeNode In rootNodes
                AppendVisible(result, node, 0)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Adds the node before its children, so a parent row always comes before its descendants.
        ''' The recursion goes as deep as the tree.
        ''' </summary>
        Private Sub AppendVisible(result As List(Of VisibleNodeEntry), node As DRAVOLIOTreeNode, depth As Integer)
            If result Is Nothing OrElse node Is Nothing Then Return

            result.Add(New VisibleNodeEntry With {
                .Node = node,
                .Depth = depth
            })

            If node.IsExpanded AndAlso node.HasChildren Then
                For Each child As DRAVOLIOTreeNode In node.Children
                    AppendVisible(result, child, depth + 1)
                Next
            End If
        End Sub

    End Class

End Namespace
