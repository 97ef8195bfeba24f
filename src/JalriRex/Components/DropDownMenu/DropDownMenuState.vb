' Holds the runtime state of one drop-down menu read by the interaction resolver: the anchor
' rectangle, panel rectangles, per-level row lists, and hover and open paths whose entry n is a
' row index at level n.
Imports SkiaSharp

Namespace JalriRex.Components.DropDownMenu

    Friend NotInheritable Class DropDownMenuState

        Property AnchorRectPx As SKRect = SKRect.Empty

        Friend ReadOnly Property PanelRects As New List(Of SKRect)
        Friend ReadOnly Property LevelRows As New List(Of List(Of DropDownMenuNode))

        Property Enabled As Boolean = True
        Property IsOpen As Boolean = False

        Property HoverPath As New List(Of Integer)
        Property OpenPath As New List(Of Integer)

        Property Model As DropDownMenuModel = Nothing

        ''' <summary>
        ''' True when the point lies in any non-empty panel rectangle; empty entries are skipped.
        ''' </summary>
        Friend Function HitTestAnyPanel(ptPx As SKPoint) As Boolean

            If PanelRects Is Nothing OrElse PanelRects.Count = 0 Then Return False

            For Each r In PanelRects

                If Not r.IsEmpty AndAlso r.Contains(ptPx.X, ptPx.Y) Then Return True

            Next

            Return False

        End Function

        ''' <summary>
        ''' Returns a new list of the node's non-null visible children, empty for a null node or no
        ''' children.
        ''' </summary>
        Friend Function GetRowsForNode(node As DropDownMenuNode) As List(Of DropDownMenuNode)

            Dim rows As New List(Of DropDownMenuNode)

            If node Is Nothing OrElse node.Children Is Nothing Then Return rows

            For Each c In node.Children

                If c IsNot Nothing AndAlso c.Visible Then rows.Add(c)

            Next

            Return rows

        End Function

    End Class

End Namespace
