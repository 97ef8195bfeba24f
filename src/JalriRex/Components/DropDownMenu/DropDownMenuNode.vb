Option Strict On
Option Explicit On

Namespace JalriRex.Components.DropDownMenu

''' <summary>
''' Immutable except for the child list, which the builder reaches through the Friend
''' MutableChildren.
''' </summary>
Public NotInheritable Class DropDownMenuNode

    ''' <summary>
    ''' Each factory below fixes the kind, and Action and Separator pass no children, so their nodes
    ''' start with an empty child list.
    ''' </summary>
    Public Enum NodeKind As Integer
        Root = 0
        ActionItem = 1
        SubMenu = 2
        Separator = 3
    End Enum

    ''' <summary>
    ''' This list is created for every node and never replaced, so Children and MutableChildren
    ''' always hand out this same instance.
    ''' </summary>
    Private ReadOnly _children As List(Of DropDownMenuNode)

    ''' <summary>
    ''' Callers can build nodes only through the shared factories. Every factory passes True for
    ''' visible, so no node is created hidden.
    ''' </summary>
    Private Sub New(kind As NodeKind,
                    text As String,
                    commandId As String,
                    shortcutText As String,
                    isChecked As Boolean,
                    enabled As Boolean,
                    visible As Boolean,
                    tag As Object,
                    intent As DropDownMenuItemIntent,
                    children As IEnumerable(Of DropDownMenuNode))
        Me.Kind = kind
        ' Null strings are stored as empty strings, so Text, CommandId and ShortcutText never
        ' return Nothing. Tag is kept exactly as given and may be Nothing.
        Me.Text = If(text, "")
        Me.CommandId = If(commandId, "")
        Me.ShortcutText = If(shortcutText, "")
        Me.IsChecked = isChecked
        Me.Enabled = enabled
        Me.Visible = visible
        Me.Tag = tag
        Me.Intent = intent

        _children = New List(Of DropDownMenuNode)()

        ' The sequence is copied and null entries are skipped, so later changes to the source are
        ' not reflected.
        If children IsNot Nothing Then
            For Each child In children
                If child IsNot Nothing Then _children.Add(child)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Because of ParamArray, Root() with no arguments gives a root with an empty child list.
    ''' Root(a, Nothing, b) gives two children, a and b, because the constructor drops the null
    ''' entry.
    ''' </summary>
    Public Shared Function Root(ParamArray children As DropDownMenuNode()) As DropDownMenuNode
        Return New DropDownMenuNode(NodeKind.Root, "", "", "", False, True, True, Nothing, DropDownMenuItemIntent.Default, children)
    End Function

    ''' <summary>
    ''' An action item keeps its check state, enabled flag, shortcut text, tag and intent. It cannot
    ''' be given children through this factory.
    ''' </summary>
    Public Shared Function Action(text As String,
                                  commandId As String,
                                  Optional isChecked As Boolean = False,
                                  Optional enabled As Boolean = True,
                                  Optional shortcutText As String = "",
                                  Optional tag As Object = Nothing,
                                  Optional intent As DropDownMenuItemIntent = DropDownMenuItemIntent.Default) As DropDownMenuNode
        Return New DropDownMenuNode(NodeKind.ActionItem, text, commandId, shortcutText, isChecked, enabled, True, tag, intent, Nothing)
    End Function

    Public Shared Function SubMenu(text As String, ParamArray children As DropDownMenuNode()) As DropDownMenuNode
        ' The Public overload always creates an enabled submenu. Only the Friend overload takes an
        ' enabled flag.
        Return New DropDownMenuNode(NodeKind.SubMenu, text, "", "", False, True, True, Nothing, DropDownMenuItemIntent.Default, children)
    End Function

    ''' <summary>
    ''' This overload takes any enumerable, such as a List being filled elsewhere. The items are
    ''' copied when the node is built, so later changes to that source do not reach the node.
    ''' </summary>
    Friend Shared Function SubMenu(text As String,
                                   enabled As Boolean,
                                   children As IEnumerable(Of DropDownMenuNode)) As DropDownMenuNode
        Return New DropDownMenuNode(NodeKind.SubMenu, text, "", "", False, enabled, True, Nothing, DropDownMenuItemIntent.Default, children)
    End Function

    Public Shared Function Separator() As DropDownMenuNode
        ' Separators are always created disabled.
        Return New DropDownMenuNode(NodeKind.Separator, "", "", "", False, False, True, Nothing, DropDownMenuItemIntent.Default, Nothing)
    End Function

    Public ReadOnly Property Kind As NodeKind
    Public ReadOnly Property Text As String
    Public ReadOnly Property CommandId As String
    Public ReadOnly Property ShortcutText As String
    Public ReadOnly Property IsChecked As Boolean
    Public ReadOnly Property Enabled As Boolean
    Public ReadOnly Property Visible As Boolean
    Public ReadOnly Property Tag As Object
    Public ReadOnly Property Intent As DropDownMenuItemIntent

    ''' <summary>
    ''' The returned object is the live backing list, so any edits made later through
    ''' MutableChildren appear here.
    ''' </summary>
    Public ReadOnly Property Children As IReadOnlyList(Of DropDownMenuNode)
        Get
            Return _children
        End Get
    End Property

    ''' <summary>
    ''' This is the same list that Children exposes, so edits here are visible to every holder of
    ''' Children.
    ''' </summary>
    Friend ReadOnly Property MutableChildren As List(Of DropDownMenuNode)
        Get
            Return _children
        End Get
    End Property

    Public Function HasChildren() As Boolean
        ' This is True only when at least one child is present: either a non-null child kept at
        ' construction, or one added later through MutableChildren.
        Return _children IsNot Nothing AndAlso _children.Count > 0
    End Function

End Class

End Namespace
