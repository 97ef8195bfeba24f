' Produces the rows the tree shows, in depth-first pre-order: each node, followed by its
' descendants only while it is expanded. Depth starts at 0 for roots and grows by one per level,
' and the hit-test geometry uses it for indentation.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace ZenleNor.Components
    ''' <summary>
    ''' Visible-row layout utility for DRAVOLIOTreeView.
    ''' Flattens root/child nodes into visible rows for first-pass rendering.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeLayoutEngine
        Friend Structure VisibleNodeEntry
            Friend Node As DRAVOLIOTreeNode
            Friend Depth As Integer
        End Structure

        ''' <summary>
        ''' Flattens visible nodes in depth-first order.
        ''' </summary>
        Friend Function Flatten(ByVal rootNodes As IReadOnlyList(Of DRAVOLIOTreeNode)) As List(Of VisibleNodeEntry)
            Dim result As New List(Of VisibleNodeEntry)()
            If rootNodes Is Nothing Then Return result

            For Each root In rootNodes
                AppendVisible(result, root, 0)
            Next
            Return result
        End Function

        Private Sub AppendVisible(ByVal result As List(Of VisibleNodeEntry),
                                  ByVal node As DRAVOLIOTreeNode,
                                  ByVal depth As Integer)
            ' A null node is skipped together with everything below it.
            If result Is Nothing OrElse node Is Nothing Then Exit Sub

            result.Add(New VisibleNodeEntry() With {
                       .Node = node,
                       .Depth = depth})

            ' A collapsed node still gets its own row; only its children are left out. For
            ' example, an expanded root with two children, the first collapsed over grandchildren,
            ' yields root at 0, child 1 at 1 and child 2 at 1.
            If Not node.IsExpanded OrElse Not node.HasChildren Then Return
            For Each child In node.Children
                AppendVisible(result, child, depth + 1)
            Next
        End Sub
    End Class
End Namespace
