' Wraps a menu root normalized through NormalizeForModel, as returned by Build; IsEmpty reports no
' root, no child list or zero children.
Imports System

Namespace ZenleNor.Components.DropDownMenu

    Public NotInheritable Class DRAVOLIODropDownMenuModel

        Public ReadOnly Property Root As DRAVOLIODropDownMenuNode

        Public Sub New()
            Root = DRAVOLIODropDownMenuNode.Root()
        End Sub

        Public Sub New(rootNode As DRAVOLIODropDownMenuNode)
            Root = DRAVOLIODropDownMenuNode.NormalizeForModel(rootNode)
        End Sub

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Root Is Nothing OrElse Root.Children Is Nothing OrElse Root.Children.Count = 0
            End Get
        End Property
    End Class
End Namespace
