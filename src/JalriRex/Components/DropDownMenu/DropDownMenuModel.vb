' Holds the root node of a built menu. A null root argument becomes an empty root, and IsEmpty is
' true when the root has no children.
Option Strict On
Option Explicit On

Namespace JalriRex.Components.DropDownMenu

Public NotInheritable Class DropDownMenuModel

    Public ReadOnly Property Root As DropDownMenuNode

    Public Sub New()
        Root = DropDownMenuNode.Root()
    End Sub

    Public Sub New(rootNode As DropDownMenuNode)
        Root = If(rootNode, DropDownMenuNode.Root())
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return Root Is Nothing OrElse Root.Children Is Nothing OrElse Root.Children.Count = 0
        End Get
    End Property

End Class

End Namespace
