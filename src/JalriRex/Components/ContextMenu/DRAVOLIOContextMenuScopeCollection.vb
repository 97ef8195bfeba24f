' Keeps context-menu scopes in insertion order and finds the one under a point.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.Components.DropDownMenu

Namespace JalriRex.Components.ContextMenu

Friend NotInheritable Class DRAVOLIOContextMenuScopeCollection

    Private ReadOnly _items As New List(Of DRAVOLIOContextMenuScope)()

    Public ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Public Sub Clear()
        _items.Clear()
    End Sub

    Public Sub Add(key As String,
                   regionLogical As SKRect,
                   buildMenu As Action(Of DropDownMenuBuilder))

        ' A null key is accepted and becomes empty in the scope, but a scope without a menu
        ' delegate is refused.
        If buildMenu Is Nothing Then Throw New ArgumentNullException(NameOf(buildMenu))
        _items.Add(New DRAVOLIOContextMenuScope(key, regionLogical, buildMenu))
    End Sub

    Public Function AddScope(key As String,
                             regionLogical As SKRect,
                             buildMenu As Action(Of DropDownMenuBuilder)) As DRAVOLIOContextMenuScopeCollection
        Add(key, regionLogical, buildMenu)
        Return Me
    End Function

    Public Function ClearScopes() As DRAVOLIOContextMenuScopeCollection
        Clear()
        Return Me
    End Function

    Public Function TryResolve(clientPt As SKPoint,
                               ByRef scope As DRAVOLIOContextMenuScope) As Boolean
        scope = Nothing

        ' The search runs from the last scope added to the first, so where regions overlap the
        ' newest one wins. With a whole-window scope added before a toolbar scope, a point inside
        ' the toolbar resolves to the toolbar.
        For i = _items.Count - 1 To 0 Step -1
            Dim item = _items(i)
            If item IsNot Nothing AndAlso item.Contains(clientPt) Then
                scope = item
                Return True
            End If
        Next

        Return False
    End Function

End Class

End Namespace
