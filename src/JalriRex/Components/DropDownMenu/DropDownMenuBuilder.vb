' Builds a menu tree of DropDownMenuNode items under a root node and records a handler for each
' command id. Each action gets an id, either the trimmed one given or one derived from its text.
' Submenu builders share the parent's case-insensitive handler dictionary. Because of that, an
' executor from CreateCommandExecutor on the top builder also finds handlers registered inside
' submenus. Build wraps the root in a DropDownMenuModel.
Option Strict On
Option Explicit On

Namespace JalriRex.Components.DropDownMenu

Public NotInheritable Class DropDownMenuBuilder

    Private ReadOnly _root As DropDownMenuNode
    ''' <summary>
    ''' Keys ignore case, so "Copy" and "copy" share one handler slot, and the later registration
    ''' replaces the earlier one.
    ''' </summary>
    Private ReadOnly _commandHandlers As New Dictionary(Of String, Action)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        _root = DropDownMenuNode.Root()
    End Sub

    ''' <summary>
    ''' Used only by SubMenu. The handlers argument is the parent's dictionary object itself, and it
    ''' replaces the one made by the field initializer.
    ''' </summary>
    Private Sub New(root As DropDownMenuNode,
                    handlers As Dictionary(Of String, Action))
        _root = If(root, DropDownMenuNode.Root())
        _commandHandlers = If(handlers, New Dictionary(Of String, Action)(StringComparer.OrdinalIgnoreCase))
    End Sub

    Public Function Action(text As String,
                            commandId As String,
                            Optional handler As Action = Nothing,
                            Optional isChecked As Boolean = False,
                            Optional enabled As Boolean = True,
                            Optional shortcutText As String = "",
                            Optional intent As DropDownMenuItemIntent = DropDownMenuItemIntent.Default) As DropDownMenuBuilder

        Dim commandValue = NormalizeCommandId(commandId)

        ' A blank id is replaced by one made from the text, so two items with the same text, such
        ' as two "Open" entries, get the same id.
        If commandValue.Length = 0 Then
            commandValue = CreateAutoCommandId(text)
        End If

        _root.MutableChildren.Add(DropDownMenuNode.Action(text, commandValue, isChecked, enabled, shortcutText, Nothing, intent))

        ' Without a handler nothing is stored here. The executor then uses any handler already
        ' stored under this id, or else its fallback.
        If handler IsNot Nothing Then _commandHandlers(commandValue) = handler

        Return Me
    End Function

    Public Function Separator() As DropDownMenuBuilder
        _root.MutableChildren.Add(DropDownMenuNode.Separator())
        Return Me
    End Function

    Public Shared Function Create() As DropDownMenuBuilder
        Return New DropDownMenuBuilder()
    End Function

    Public Shared Function [Default]() As DropDownMenuBuilder
        Return Create()
    End Function

    Public Function AddAction(text As String,
                               commandId As String,
                               Optional handler As Action = Nothing,
                               Optional enabled As Boolean = True,
                               Optional shortcutText As String = "",
                               Optional intent As DropDownMenuItemIntent = DropDownMenuItemIntent.Default) As DropDownMenuBuilder
        Return Action(text, commandId, handler, False, enabled, shortcutText, intent)
    End Function

    Public Function AddCheckedAction(text As String,
                                      commandId As String,
                                      Optional handler As Action = Nothing,
                                      Optional isChecked As Boolean = True,
                                      Optional enabled As Boolean = True,
                                      Optional shortcutText As String = "") As DropDownMenuBuilder
        Return Action(text, commandId, handler, isChecked, enabled, shortcutText, DropDownMenuItemIntent.Default)
    End Function

    Public Function AddDangerAction(text As String,
                                     commandId As String,
                                     Optional handler As Action = Nothing,
                                     Optional enabled As Boolean = True,
                                     Optional shortcutText As String = "") As DropDownMenuBuilder
        Return Action(text, commandId, handler, False, enabled, shortcutText, DropDownMenuItemIntent.Danger)
    End Function

    Public Function AddSeparator() As DropDownMenuBuilder
        Return Separator()
    End Function

    Public Function AddSubMenu(text As String, configure As Action(Of DropDownMenuBuilder), Optional enabled As Boolean = True) As DropDownMenuBuilder
        Return SubMenu(text, configure, enabled)
    End Function

    Public Function SubMenu(text As String,
                            configure As Action(Of DropDownMenuBuilder),
                            Optional enabled As Boolean = True) As DropDownMenuBuilder

        ' configure fills subRoot's children before the submenu node is created from them. The
        ' node is added to this level only after configure returns, and a null configure gives an
        ' empty submenu.
        Dim subRoot = DropDownMenuNode.Root()
        Dim subBuilder As New DropDownMenuBuilder(subRoot, _commandHandlers)

        If configure IsNot Nothing Then configure(subBuilder)

        Dim subItem = DropDownMenuNode.SubMenu(text, enabled, subRoot.MutableChildren)

        _root.MutableChildren.Add(subItem)

        Return Me
    End Function

    Public Function Build() As DropDownMenuModel
        Return New DropDownMenuModel(_root)
    End Function

    Public Function CreateCommandExecutor(Optional fallback As Action(Of String) = Nothing) As Action(Of String)
        ' The dictionary is read when a command runs, not when the executor is made, so handlers
        ' added later are found too. Blank ids are dropped without calling the fallback. An id
        ' with no stored handler goes to the fallback in trimmed form.
        Return Sub(commandId)
                   Dim commandValue = NormalizeCommandId(commandId)
                   If commandValue.Length = 0 Then Return

                   Dim handler As Action = Nothing

                   If _commandHandlers.TryGetValue(commandValue, handler) AndAlso handler IsNot Nothing Then
                       handler()
                       Return
                   End If

                   fallback?.Invoke(commandValue)
               End Sub
    End Function

    Private Shared Function NormalizeCommandId(value As String) As String
        Return If(value, "").Trim()
    End Function

    Private Shared Function CreateAutoCommandId(text As String) As String
        ' For example, "  Save As... " becomes "save_as___": it is trimmed and lowercased, and
        ' every character that is not a letter or digit becomes an underscore. Empty text gets a
        ' fresh GUID in "N" form, which is 32 hex digits without hyphens.
        Dim value = If(text, "").Trim().ToLowerInvariant()
        If value.Length = 0 Then Return Guid.NewGuid().ToString("N")

        Dim chars = value.ToCharArray()

        For i = 0 To chars.Length - 1
            If Not Char.IsLetterOrDigit(chars(i)) Then chars(i) = "_"c
        Next

        Return New String(chars)
    End Function

End Class

End Namespace
