' Collects a tree of menu nodes plus a case-insensitive map from command id to handler. Build
' turns the tree into a DRAVOLIODropDownMenuModel, and CreateCommandExecutor turns the map into an
' Action(Of String) dispatcher. Every Add helper goes through Action, which resolves the command
' id and records the handler. Submenus are filled by child builders that share the parent's
' handler map, so one executor from the top-level builder dispatches commands from any depth.
Imports System
Imports System.Collections.Generic

Namespace ZenleNor.Components.DropDownMenu

    Public NotInheritable Class DRAVOLIODropDownMenuBuilder
        Private ReadOnly _root As DRAVOLIODropDownMenuNode
        ''' <summary>
        ''' Ids are compared without case, so "Copy" and "COPY" share one entry, and a later handler
        ''' for the same id replaces the earlier one.
        ''' </summary>
        Private ReadOnly _commandHandlers As New Dictionary(Of String, System.Action)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            _root = DRAVOLIODropDownMenuNode.Root()
        End Sub

        Private Sub New(root As DRAVOLIODropDownMenuNode, handlers As Dictionary(Of String, System.Action))
            _root = If(root, DRAVOLIODropDownMenuNode.Root())
            ' The parent's dictionary is used as is, not copied into a new one; this is how
            ' submenu builders share handlers with their parent.
            _commandHandlers = If(handlers, New Dictionary(Of String, System.Action)(StringComparer.OrdinalIgnoreCase))
        End Sub

        Public Function Action(text As String,
                               commandId As String,
                               Optional handler As System.Action = Nothing,
                               Optional isChecked As Boolean = False,
                               Optional enabled As Boolean = True,
                               Optional shortcutText As String = "",
                               Optional intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default) As DRAVOLIODropDownMenuBuilder
            Dim resolvedCommandId = NormalizeCommandId(commandId)
            ' A blank id falls back to one derived from the text. Two items both labelled "Copy"
            ' get the same id, "copy", so the second handler replaces the first.
            If resolvedCommandId.Length = 0 Then resolvedCommandId = CreateAutoCommandId(text)
            _root.MutableChildren.Add(DRAVOLIODropDownMenuNode.Action(text, resolvedCommandId, isChecked, enabled, shortcutText, Nothing, intent))
            ' Items without a handler are still added, and their commands reach only the
            ' executor's fallback.
            If handler IsNot Nothing Then _commandHandlers(resolvedCommandId) = handler
            Return Me
        End Function

        Public Function Separator() As DRAVOLIODropDownMenuBuilder
            _root.MutableChildren.Add(DRAVOLIODropDownMenuNode.Separator())
            Return Me
        End Function

        Public Shared Function Create() As DRAVOLIODropDownMenuBuilder
            Return New DRAVOLIODropDownMenuBuilder()
        End Function

        Friend Shared Function [Default]() As DRAVOLIODropDownMenuBuilder
            Return Create()
        End Function

        Public Function AddAction(text As String,
                                  commandId As String,
                                  Optional handler As System.Action = Nothing,
                                  Optional enabled As Boolean = True,
                                  Optional shortcutText As String = "",
                                  Optional intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default) As DRAVOLIODropDownMenuBuilder
            Return Action(text, commandId, handler, False, enabled, shortcutText, intent)
        End Function

        Public Function AddCheckedAction(text As String,
                                         commandId As String,
                                         Optional handler As System.Action = Nothing,
                                         Optional isChecked As Boolean = True,
                                         Optional enabled As Boolean = True,
                                         Optional shortcutText As String = "") As DRAVOLIODropDownMenuBuilder
            Return Action(text, commandId, handler, isChecked, enabled, shortcutText, DRAVOLIODropDownMenuItemIntent.Default)
        End Function

        Public Function AddDangerAction(text As String,
                                        commandId As String,
                                        Optional handler As System.Action = Nothing,
                                        Optional enabled As Boolean = True,
                                        Optional shortcutText As String = "") As DRAVOLIODropDownMenuBuilder
            Return Action(text, commandId, handler, False, enabled, shortcutText, DRAVOLIODropDownMenuItemIntent.Danger)
        End Function

        Public Function AddSeparator() As DRAVOLIODropDownMenuBuilder
            Return Separator()
        End Function

        Public Function AddSubMenu(text As String,
                                   configure As Action(Of DRAVOLIODropDownMenuBuilder),
                                   Optional enabled As Boolean = True) As DRAVOLIODropDownMenuBuilder
            Return SubMenu(text, configure, enabled)
        End Function

        Public Function SubMenu(text As String,
                                configure As Action(Of DRAVOLIODropDownMenuBuilder),
                                Optional enabled As Boolean = True) As DRAVOLIODropDownMenuBuilder
            Dim childRoot = DRAVOLIODropDownMenuNode.Root()
            ' The child builder writes nodes into its own root but handlers into the shared map.
            Dim childBuilder As New DRAVOLIODropDownMenuBuilder(childRoot, _commandHandlers)

            ' configure runs before the submenu node is created, so the node receives the finished
            ' child list; with configure Nothing, the submenu has no children.
            If configure IsNot Nothing Then configure(childBuilder)

            Dim menu = DRAVOLIODropDownMenuNode.SubMenu(text, enabled, childRoot.MutableChildren)
            _root.MutableChildren.Add(menu)
            Return Me
        End Function

        Public Function Build() As DRAVOLIODropDownMenuModel
            Return New DRAVOLIODropDownMenuModel(_root)
        End Function

        Public Function CreateCommandExecutor(Optional fallback As Action(Of String) = Nothing) As Action(Of String)
            ' The closure looks up _commandHandlers only when invoked, so actions registered after
            ' the executor was created are still dispatched.
            Return Sub(commandId As String)
                       Dim resolved = NormalizeCommandId(commandId)
                       If resolved.Length = 0 Then Return

                       Dim handler As System.Action = Nothing
                       ' A registered handler takes precedence; the fallback sees only ids with no
                       ' handler, already trimmed.
                       If _commandHandlers.TryGetValue(resolved, handler) AndAlso handler IsNot Nothing Then
                           handler()
                       ElseIf fallback IsNot Nothing Then
                           fallback(resolved)
                       End If
                   End Sub
        End Function

        Private Shared Function NormalizeCommandId(value As String) As String
            ' Only trims: case is kept, and lookups ignore it through the dictionary comparer.
            Return (If(value, String.Empty)).Trim()
        End Function

        Private Shared Function CreateAutoCommandId(text As String) As String
            ' Each character that is not a letter or digit becomes an underscore, so " Copy All! "
            ' gives "copy_all_". Nothing or whitespace-only text gets a fresh 32-character GUID
            ' without hyphens, so such items never share an id.
            Dim value = (If(text, String.Empty)).Trim().ToLowerInvariant()
            If value.Length = 0 Then Return Guid.NewGuid().ToString("N")

            Dim chars = value.ToCharArray()
            For i = 0 To chars.Length - 1
                If Not Char.IsLetterOrDigit(chars(i)) Then chars(i) = "_"c
            Next
            Return New String(chars)
        End Function
    End Class

End Namespace
