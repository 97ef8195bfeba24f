' Provides menu tree nodes with read-only properties, built through shared factories, and a pass
' that makes a cleaned copy of a tree. Root, Action, SubMenu and Separator all go through one
' private constructor. That constructor turns null strings into empty ones and drops null
' children. NormalizeForModel runs NormalizeNode and NormalizeChildren, which call each other
' recursively. Together they drop invisible nodes, blank actions, empty submenus and extra
' separators, and the result is always a Root. Children is a read-only view, while the Friend
' MutableChildren gives direct access to the same list.
Option Strict On
Option Explicit On
Imports System.Collections.Generic

Namespace ZenleNor.Components.DropDownMenu

    Public NotInheritable Class DRAVOLIODropDownMenuNode

        Public ReadOnly Property Kind As DRAVOLIODropDownMenuNodeKind
        Public ReadOnly Property Text As String
        Public ReadOnly Property CommandId As String
        Public ReadOnly Property ShortcutText As String
        Public ReadOnly Property IsChecked As Boolean
        Public ReadOnly Property Enabled As Boolean
        Public ReadOnly Property Visible As Boolean
        Public ReadOnly Property Tag As Object
        Public ReadOnly Property Intent As DRAVOLIODropDownMenuItemIntent

        ''' <summary>
        ''' The view is made once in the constructor by AsReadOnly, which wraps the list rather than
        ''' copying it, so edits made through MutableChildren show up here.
        ''' </summary>
        Public ReadOnly Property Children As IReadOnlyList(Of DRAVOLIODropDownMenuNode)
            Get
                Return _childrenView
            End Get
        End Property

        Private ReadOnly _children As List(Of DRAVOLIODropDownMenuNode)
        Private ReadOnly _childrenView As IReadOnlyList(Of DRAVOLIODropDownMenuNode)

        Friend ReadOnly Property MutableChildren As List(Of DRAVOLIODropDownMenuNode)
            Get
                Return _children
            End Get
        End Property

        ''' <summary>
        ''' Every factory and the normalizer build nodes here. Null strings become empty, so readers
        ''' can use Text, CommandId and ShortcutText without null checks. The children sequence is
        ''' copied into a new list and null entries are skipped, so later changes to the caller's
        ''' array don't affect the node.
        ''' </summary>
        Private Sub New(kind As DRAVOLIODropDownMenuNodeKind,
                        text As String,
                        commandId As String,
                        shortcutText As String,
                        isChecked As Boolean,
                        enabled As Boolean,
                        visible As Boolean,
                        tag As Object,
                        intent As DRAVOLIODropDownMenuItemIntent,
                        children As IEnumerable(Of DRAVOLIODropDownMenuNode))

            Me._Kind = kind
            Me._Text = If(text, String.Empty)
            Me._CommandId = If(commandId, String.Empty)
            Me._ShortcutText = If(shortcutText, String.Empty)
            Me._IsChecked = isChecked
            Me._Enabled = enabled
            Me._Visible = visible
            Me._Tag = tag
            Me._Intent = intent

            _children = New List(Of DRAVOLIODropDownMenuNode)()
            If children IsNot Nothing Then
                For Each child In children
                    If child IsNot Nothing Then
                        _children.Add(child)
                    End If
                Next
            End If

            _childrenView = _children.AsReadOnly()
        End Sub

        ''' <summary>
        ''' Calling this with no arguments gives an empty root, which NormalizeForModel returns when
        ''' nothing survives normalization.
        ''' </summary>
        Public Shared Function Root(ParamArray children() As DRAVOLIODropDownMenuNode) As DRAVOLIODropDownMenuNode
            Return New DRAVOLIODropDownMenuNode(
                DRAVOLIODropDownMenuNodeKind.Root,
                String.Empty,
                String.Empty,
                String.Empty,
                False,
                True,
                True,
                Nothing,
                DRAVOLIODropDownMenuItemIntent.Default,
                children)
        End Function

        ''' <summary>
        ''' Action items are always visible and have no children. An empty or null shortcutText both
        ''' end up as an empty string.
        ''' </summary>
        Public Shared Function Action(text As String,
                                      commandId As String,
                                      Optional isChecked As Boolean = False,
                                      Optional enabled As Boolean = True,
                                      Optional shortcutText As String = "",
                                      Optional tag As Object = Nothing,
                                      Optional intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default) As DRAVOLIODropDownMenuNode
            Return New DRAVOLIODropDownMenuNode(
                DRAVOLIODropDownMenuNodeKind.ActionItem,
                text,
                commandId,
                shortcutText,
                isChecked,
                enabled,
                True,
                tag,
                intent,
                Nothing)
        End Function

        ''' <summary>
        ''' The public overload always creates an enabled submenu. The Friend overload below lets
        ''' the caller set Enabled and pass any IEnumerable.
        ''' </summary>
        Public Shared Function SubMenu(text As String, ParamArray children() As DRAVOLIODropDownMenuNode) As DRAVOLIODropDownMenuNode
            Return New DRAVOLIODropDownMenuNode(
                DRAVOLIODropDownMenuNodeKind.SubMenu,
                text,
                String.Empty,
                String.Empty,
                False,
                True,
                True,
                Nothing,
                DRAVOLIODropDownMenuItemIntent.Default,
                children)
        End Function

        Friend Shared Function SubMenu(text As String, enabled As Boolean, children As IEnumerable(Of DRAVOLIODropDownMenuNode)) As DRAVOLIODropDownMenuNode
            Return New DRAVOLIODropDownMenuNode(
                DRAVOLIODropDownMenuNodeKind.SubMenu,
                text,
                String.Empty,
                String.Empty,
                False,
                enabled,
                True,
                Nothing,
                DRAVOLIODropDownMenuItemIntent.Default,
                children)
        End Function

        ''' <summary>
        ''' Separators are built disabled and without children. NormalizeNode rebuilds every
        ''' separator through this factory, so fields of the input separator, such as Visible or
        ''' Tag, are not carried over beyond the visibility check.
        ''' </summary>
        Public Shared Function Separator() As DRAVOLIODropDownMenuNode
            Return New DRAVOLIODropDownMenuNode(
                DRAVOLIODropDownMenuNodeKind.Separator,
                String.Empty,
                String.Empty,
                String.Empty,
                False,
                False,
                True,
                Nothing,
                DRAVOLIODropDownMenuItemIntent.Default,
                Nothing)
        End Function

        ''' <summary>
        ''' The result always has a Root at the top. For example, passing an ActionItem "Open" gives
        ''' a Root with that one action as its child. Passing Nothing, an invisible node, or a
        ''' submenu whose children all normalize away gives an empty Root.
        ''' </summary>
        Friend Shared Function NormalizeForModel(node As DRAVOLIODropDownMenuNode) As DRAVOLIODropDownMenuNode
            Dim normalizedNode = NormalizeNode(node)
            If normalizedNode Is Nothing Then
                Return Root()
            End If

            If normalizedNode.Kind = DRAVOLIODropDownMenuNodeKind.Root Then
                Return normalizedNode
            End If

            Return Root(normalizedNode)
        End Function

        ''' <summary>
        ''' Returns a new node or Nothing and never returns the input instance. An invisible node is
        ''' dropped together with its whole subtree. Every node it returns has Visible set to True.
        ''' </summary>
        Private Shared Function NormalizeNode(node As DRAVOLIODropDownMenuNode) As DRAVOLIODropDownMenuNode
            If node Is Nothing Then
                Return Nothing
            End If

            If Not node.Visible Then
                Return Nothing
            End If

            Select Case node.Kind
                ' allowEmpty is True for the root, so a root with no surviving children is still
                ' kept. Its text, tag and intent are reset.
                Case DRAVOLIODropDownMenuNodeKind.Root
                    Return New DRAVOLIODropDownMenuNode(
                        DRAVOLIODropDownMenuNodeKind.Root,
                        String.Empty,
                        String.Empty,
                        String.Empty,
                        False,
                        True,
                        True,
                        Nothing,
                        DRAVOLIODropDownMenuItemIntent.Default,
                        NormalizeChildren(node.Children, True))

                Case DRAVOLIODropDownMenuNodeKind.ActionItem
                    ' An action is dropped only when both its text and its command id are blank.
                    ' Either one is enough to keep it.
                    If String.IsNullOrWhiteSpace(node.Text) AndAlso String.IsNullOrWhiteSpace(node.CommandId) Then
                        Return Nothing
                    End If

                    Return New DRAVOLIODropDownMenuNode(
                        DRAVOLIODropDownMenuNodeKind.ActionItem,
                        node.Text,
                        node.CommandId,
                        node.ShortcutText,
                        node.IsChecked,
                        node.Enabled,
                        True,
                        node.Tag,
                        node.Intent,
                        Nothing)

                Case DRAVOLIODropDownMenuNodeKind.SubMenu
                    ' With allowEmpty False, an empty result comes back as Nothing. A submenu that
                    ' holds only separators or hidden items therefore disappears, and this can
                    ' spread up to parent submenus that end up empty as well. The rebuilt submenu
                    ' keeps Text, Enabled and Tag, and resets intent.
                    Dim children = NormalizeChildren(node.Children, False)
                    If children Is Nothing OrElse children.Count = 0 Then
                        Return Nothing
                    End If

                    Return New DRAVOLIODropDownMenuNode(
                        DRAVOLIODropDownMenuNodeKind.SubMenu,
                        node.Text,
                        String.Empty,
                        String.Empty,
                        False,
                        node.Enabled,
                        True,
                        node.Tag,
                        DRAVOLIODropDownMenuItemIntent.Default,
                        children)

                Case DRAVOLIODropDownMenuNodeKind.Separator
                    Return Separator()

                ' Kinds not handled above are removed from the tree.
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Collapses separators while copying. Example: [Sep, A, Sep, Sep, B, Sep]. The first Sep
        ''' is skipped because the list is still empty. A is added, then a Sep. The next Sep is
        ''' skipped because the last item is already a Sep. B is added, then the final Sep, which
        ''' the trailing loop removes. The result is [A, Sep, B].
        ''' </summary>
        Private Shared Function NormalizeChildren(children As IEnumerable(Of DRAVOLIODropDownMenuNode), allowEmpty As Boolean) As List(Of DRAVOLIODropDownMenuNode)
            Dim normalized As New List(Of DRAVOLIODropDownMenuNode)()

            If children IsNot Nothing Then
                For Each child In children
                    Dim normalizedChild = NormalizeNode(child)
                    If normalizedChild Is Nothing Then
                        Continue For
                    End If

                    If normalizedChild.Kind = DRAVOLIODropDownMenuNodeKind.Separator AndAlso
                       (normalized.Count = 0 OrElse normalized(normalized.Count - 1).Kind = DRAVOLIODropDownMenuNodeKind.Separator) Then
                        Continue For
                    End If

                    normalized.Add(normalizedChild)
                Next
            End If

            ' Trailing separators can't be blocked inside the loop, because a later item may still
            ' be dropped. For example, [A, Sep, hidden B] leaves [A, Sep] before this trim runs.
            Do While normalized.Count > 0 AndAlso normalized(normalized.Count - 1).Kind = DRAVOLIODropDownMenuNodeKind.Separator
                normalized.RemoveAt(normalized.Count - 1)
            Loop

            ' For submenus an empty list becomes Nothing, so the caller can drop the node. The
            ' root passes allowEmpty True and always gets a list.
            If Not allowEmpty AndAlso normalized.Count = 0 Then
                Return Nothing
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' The check reads the backing list directly, so it also counts children added through
        ''' MutableChildren.
        ''' </summary>
        Public Function HasChildren() As Boolean
            Return _children IsNot Nothing AndAlso _children.Count > 0
        End Function

    End Class

End Namespace
