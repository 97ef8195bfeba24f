' Maps one key press to a selection move, an expansion change or an activation over the flattened
' visible rows. The result starts as Action None with the current selection, and each handled key
' overwrites it. Up, Down, Home and End move by index within the visible list. Left collapses the
' node or moves to its parent, Right expands it or moves to its first child, and Enter activates
' it. Expansion is changed directly on the node, so the caller must re-flatten before the next
' call for the indices to match the rows on screen.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace ZenleNor.Components
    ''' <summary>
    ''' Minimum keyboard-navigation helper for DRAVOLIOTreeView.
    ''' Works on the latest visible flatten projection to keep navigation aligned with rendered rows.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeKeyboardNavigator
        Private Sub New()
        End Sub

        Friend Shared Function HandleKeyFromFlattened(
            ByVal visible As IReadOnlyList(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry),
            ByVal currentSelectedNode As DRAVOLIOTreeNode,
            ByVal keyCode As Keys) _
            As DRAVOLIOTreeKeyboardResult

            Dim result As New DRAVOLIOTreeKeyboardResult()
            result.Action = DRAVOLIOTreeKeyboardAction.None
            result.SelectedNode = currentSelectedNode

            ' With no visible rows, no key does anything and the selection is returned unchanged.
            If visible Is Nothing OrElse visible.Count = 0 Then Return result

            Dim currentIndex = IndexOfNode(visible, currentSelectedNode)
            ' A selection that is not in the visible list is treated as row 0. This covers a null
            ' selection and one hidden under a collapsed ancestor. Down then selects row 1, and Up
            ' selects row 0.
            If currentIndex < 0 Then currentIndex = 0

            Select Case keyCode
                Case Keys.Up
                    ' The index is clamped at the top, so Up on the first row re-selects that row
                    ' and still reports SelectionChanged. Down behaves the same way on the last
                    ' row.
                    currentIndex = Math.Max(0, currentIndex - 1)
                    result.SelectedNode = visible(currentIndex).Node
                    result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                    Return result

                Case Keys.Down
                    currentIndex = Math.Min(visible.Count - 1, currentIndex + 1)
                    result.SelectedNode = visible(currentIndex).Node
                    result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                    Return result

                Case Keys.Left
                    If currentSelectedNode Is Nothing Then
                        result.SelectedNode = visible(0).Node
                        result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                        Return result
                    End If

                    ' An expanded parent is collapsed first. If SetExpandedFromOwner reports no
                    ' change, control falls through to the move-to-parent step.
                    If currentSelectedNode.HasChildren AndAlso currentSelectedNode.IsExpanded Then
                        If currentSelectedNode.SetExpandedFromOwner(False) Then
                            result.Action = DRAVOLIOTreeKeyboardAction.ExpansionChanged
                            Return result
                        End If
                    End If

                    ' A root has no parent, so Left on a collapsed root or a leaf root leaves the
                    ' Select block and returns Action None.
                    If currentSelectedNode.Parent IsNot Nothing Then
                        result.SelectedNode = currentSelectedNode.Parent
                        result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                        Return result
                    End If

                Case Keys.Right
                    If currentSelectedNode Is Nothing Then
                        result.SelectedNode = visible(0).Node
                        result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                        Return result
                    End If

                    ' A first Right press expands a collapsed parent. A second press selects
                    ' Children(0), which is read from the node itself and not from the visible
                    ' list.
                    If currentSelectedNode.HasChildren Then
                        If Not currentSelectedNode.IsExpanded AndAlso currentSelectedNode.SetExpandedFromOwner(True) Then
                            result.Action = DRAVOLIOTreeKeyboardAction.ExpansionChanged
                            Return result
                        End If
                        If currentSelectedNode.Children.Count > 0 Then
                            result.SelectedNode = currentSelectedNode.Children(0)
                            result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                            Return result
                        End If
                    End If

                Case Keys.Home
                    result.SelectedNode = visible(0).Node
                    result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                    Return result

                Case Keys.End
                    result.SelectedNode = visible(visible.Count - 1).Node
                    result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                    Return result

                Case Keys.Enter
                    ' Enter with nothing selected falls out with Action None.
                    If currentSelectedNode IsNot Nothing Then
                        result.Action = DRAVOLIOTreeKeyboardAction.Activated
                        Return result
                    End If

                ' Space, PageUp and PageDown are recognized but deliberately produce no action.
                Case Keys.Space
                    Return result

                Case Keys.PageUp, Keys.PageDown
                    Return result
            End Select

            Return result
        End Function

        Private Shared Function IndexOfNode(
            ByVal items As IReadOnlyList(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry),
            ByVal node As DRAVOLIOTreeNode) As Integer
            If items Is Nothing OrElse node Is Nothing Then Return -1
            For i As Integer = 0 To items.Count - 1
                If Object.ReferenceEquals(items(i).Node, node) Then Return i
            Next
            Return -1
        End Function
    End Class
End Namespace
