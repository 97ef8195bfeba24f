' Turns one key press into a selection or expansion change, using the flattened list of visible
' rows. The result starts as no action with the selection unchanged, and each handled key sets a
' node or action and returns at once. Up, Down, Home and End move by position in the visible list.
' Left, Right and Space act on the node itself and flip IsExpanded directly, so the visible list
' passed in is stale after an ExpansionChanged result.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace JalriRex.Components

    ''' <summary>
    ''' Implements tree keyboard movement against a flattened visible-row snapshot.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeKeyboardNavigator

        Private Sub New()
        End Sub

        Public Shared Function HandleKeyFromFlattened(
            visible As IReadOnlyList(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry),
            currentSelectedNode As DRAVOLIOTreeNode,
            keyCode As Keys) As DRAVOLIOTreeKeyboardResult

            ' Default result. Unhandled keys, and cases that leave the Select without returning,
            ' come back with Action None and the original selection.
            Dim result As New DRAVOLIOTreeKeyboardResult With {
                .Action = DRAVOLIOTreeKeyboardAction.None,
                .SelectedNode = currentSelectedNode
            }

            ' With no visible rows, no key is handled, not even Enter on a selected node.
            If visible Is Nothing OrElse visible.Count = 0 Then
                Return result
            End If

            ' The lookup is by reference. A selection that is null or not in the visible list is
            ' treated as row 0.
            Dim index As Integer = IndexOfNode(visible, currentSelectedNode)
            If index < 0 Then
                index = 0
            End If

            Select Case keyCode
                Case Keys.Up
                    ' Clamped to the ends of the list, so Up on the first row reselects it and
                    ' still reports SelectionChanged. When the selection was not visible, Up picks
                    ' row 0 and Down picks row 1; with three rows, Down gives visible(1).
                    index = Math.Max(0, index - 1)
                    result.SelectedNode = visible(index).Node
                    result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                    Return result

                Case Keys.Down
                    index = Math.Min(visible.Count - 1, index + 1)
                    result.SelectedNode = visible(index).Node
                    result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                    Return result

                ' Left tries three steps in order: collapse an expanded parent, otherwise move to
                ' the parent. A root that is not expanded gets no action.
                Case Keys.Left
                    If currentSelectedNode Is Nothing Then
                        result.SelectedNode = visible(0).Node
                        result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                        Return result
                    End If

                    If currentSelectedNode.HasChildren AndAlso currentSelectedNode.IsExpanded Then
                        currentSelectedNode.IsExpanded = False
                        result.Action = DRAVOLIOTreeKeyboardAction.ExpansionChanged
                        Return result
                    End If

                    If currentSelectedNode.Parent IsNot Nothing Then
                        result.SelectedNode = currentSelectedNode.Parent
                        result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                        Return result
                    End If

                ' Right tries in order: expand a collapsed parent, or, if it is already expanded,
                ' select its first child. A leaf, or an expanded node with an empty Children list,
                ' gets no action.
                Case Keys.Right
                    If currentSelectedNode Is Nothing Then
                        result.SelectedNode = visible(0).Node
                        result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                        Return result
                    End If

                    If currentSelectedNode.HasChildren Then
                        If Not currentSelectedNode.IsExpanded Then
                            currentSelectedNode.IsExpanded = True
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

                ' Enter only reports activation and leaves the selection as it was.
                Case Keys.Enter
                    If currentSelectedNode IsNot Nothing Then
                        result.Action = DRAVOLIOTreeKeyboardAction.Activated
                        Return result
                    End If

                ' Space toggles expansion on a node with children. On a leaf, or with no
                ' selection, it does nothing.
                Case Keys.Space
                    If currentSelectedNode IsNot Nothing AndAlso currentSelectedNode.HasChildren Then
                        currentSelectedNode.IsExpanded = Not currentSelectedNode.IsExpanded
                        result.Action = DRAVOLIOTreeKeyboardAction.ExpansionChanged
                        Return result
                    End If

                ' The page keys are matched but have no steps, so they return the default result.
                Case Keys.PageUp

                Case Keys.PageDown

            End Select

            Return result
        End Function

        ''' <summary>
        ''' Returns the index of the first row holding the same node reference, or -1 for a null
        ''' list or null node.
        ''' </summary>
        Private Shared Function IndexOfNode(items As IReadOnlyList(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry),
                                           node As DRAVOLIOTreeNode) As Integer
            If items Is Nothing OrElse node Is Nothing Then Return -1

            For i As Integer = 0 To items.Count - 1
                If ReferenceEquals(items(i).Node, node) Then Return i
            Next

            Return -1
        End Function

    End Class

End Namespace
