' Holds the changing state of one dropdown: the anchor rectangle, and for each nesting level its
' panel rectangle, rows, content height and scroll offset, plus the hover and open index paths.
' Scroll offsets grow as needed through EnsureScrollLevel. TrimLayoutLevels cuts them back, and
' ResetInteractionState clears them. Reads of an offset never return a negative value.
Option Strict On
Option Explicit On
Imports System.Collections.Generic
Imports SkiaSharp

Namespace ZenleNor.Components.DropDownMenu

    Friend NotInheritable Class DropDownMenuState

        Friend Property AnchorRectPx As SKRect = SKRect.Empty
        Friend ReadOnly Property PanelRects As New List(Of SKRect)()
        Friend ReadOnly Property LevelRows As New List(Of List(Of DRAVOLIODropDownMenuNode))()
        Friend ReadOnly Property LevelContentHeightsPx As New List(Of Single)()
        Friend ReadOnly Property LevelScrollOffsetsPx As New List(Of Single)()

        Friend Property Enabled As Boolean = True
        Friend Property IsOpen As Boolean = False
        Friend Property HoverPath As New List(Of Integer)
        Friend Property OpenPath As New List(Of Integer)
        Friend Property Model As DRAVOLIODropDownMenuModel = Nothing

        ''' <summary>
        ''' Empty rectangles are skipped, so panels that haven't been laid out never count as a hit.
        ''' </summary>
        Friend Function HitTestAnyPanel(ptPx As SKPoint) As Boolean
            If PanelRects Is Nothing OrElse PanelRects.Count = 0 Then Return False

            For Each rc In PanelRects
                If Not rc.IsEmpty AndAlso rc.Contains(ptPx.X, ptPx.Y) Then
                    Return True
                End If
            Next

            Return False
        End Function
        ''' <summary>
        ''' Clears only the paths and scroll offsets. PanelRects, LevelRows, content heights and
        ''' Model are left as they are.
        ''' </summary>
        Friend Sub ResetInteractionState()
            HoverPath.Clear()
            OpenPath.Clear()
            LevelScrollOffsetsPx.Clear()
        End Sub

        ''' <summary>
        ''' Pads the list with zeros. For example, with Count 1 and level 3, three zeros are added
        ''' so that indexes 0 to 3 exist. A negative level does nothing.
        ''' </summary>
        Friend Sub EnsureScrollLevel(level As Integer)
            If level < 0 Then Return

            Do While LevelScrollOffsetsPx.Count <= level
                LevelScrollOffsetsPx.Add(0F)
            Loop
        End Sub

        ''' <summary>
        ''' A level outside the list reads as 0 instead of throwing, and a negative stored value
        ''' also reads as 0.
        ''' </summary>
        Friend Function GetScrollOffsetPx(level As Integer) As Single
            If level < 0 OrElse level >= LevelScrollOffsetsPx.Count Then Return 0F
            Return Math.Max(0F, LevelScrollOffsetsPx(level))
        End Function

        ''' <summary>
        ''' The list is grown first so the index exists, then the value is stored clamped to zero or
        ''' more. A negative level is ignored.
        ''' </summary>
        Friend Sub SetScrollOffsetPx(level As Integer, value As Single)
            If level < 0 Then Return

            EnsureScrollLevel(level)
            LevelScrollOffsetsPx(level) = Math.Max(0F, value)
        End Sub

        ''' <summary>
        ''' Only shrinks the lists and never grows them. It trims content heights and scroll
        ''' offsets, but leaves PanelRects and LevelRows untouched.
        ''' </summary>
        Friend Sub TrimLayoutLevels(levelCount As Integer)
            If levelCount < 0 Then
                levelCount = 0
            End If

            Do While LevelContentHeightsPx.Count > levelCount
                LevelContentHeightsPx.RemoveAt(LevelContentHeightsPx.Count - 1)
            Loop

            Do While LevelScrollOffsetsPx.Count > levelCount
                LevelScrollOffsetsPx.RemoveAt(LevelScrollOffsetsPx.Count - 1)
            Loop
        End Sub

        ''' <summary>
        ''' Returns a new list of the node's visible, non-null direct children. It does not go
        ''' deeper or filter separators, and a null node gives an empty list.
        ''' </summary>
        Friend Function GetRowsForNode(node As DRAVOLIODropDownMenuNode) As List(Of DRAVOLIODropDownMenuNode)
            Dim rows As New List(Of DRAVOLIODropDownMenuNode)()

            If node Is Nothing OrElse node.Children Is Nothing Then
                Return rows
            End If

            For Each child In node.Children
                If child Is Nothing OrElse Not child.Visible Then
                    Continue For
                End If

                rows.Add(child)
            Next

            Return rows
        End Function

    End Class

End Namespace
