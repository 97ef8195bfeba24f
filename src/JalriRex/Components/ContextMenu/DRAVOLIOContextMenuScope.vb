' Describes one context-menu target: a key, a rectangle in logical client coordinates, and the
' delegate that fills a DropDownMenuBuilder. Contains decides hits for the collection's search.
' WithRegion and WithMenu change this same instance and return it for chaining.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.Components.DropDownMenu

Namespace JalriRex.Components.ContextMenu

Public NotInheritable Class DRAVOLIOContextMenuScope

    Public Sub New(key As String,
                   regionLogical As SKRect,
                   buildMenu As Action(Of DropDownMenuBuilder))
        ' A null key is stored as an empty string, and Key cannot change afterwards.
        _Key = If(key, "")
        Me.RegionLogical = regionLogical
        Me.BuildMenu = buildMenu
    End Sub

    Public ReadOnly Property [Key] As String
    Public Property RegionLogical As SKRect
    Public Property BuildMenu As Action(Of DropDownMenuBuilder)

    Public Function Contains(clientPt As SKPoint) As Boolean
        If RegionLogical.IsEmpty Then Return False
        ' Regions 1 unit wide or high, or smaller, never match, so a 0.5 × 20 rectangle is ignored
        ' even when the point lies inside it.
        If RegionLogical.Width <= 1 OrElse RegionLogical.Height <= 1 Then Return False
        Return RegionLogical.Contains(clientPt.X, clientPt.Y)
    End Function

    Public Shared Function Create(key As String,
                                  regionLogical As SKRect,
                                  buildMenu As Action(Of DropDownMenuBuilder)) As DRAVOLIOContextMenuScope
        Return New DRAVOLIOContextMenuScope(key, regionLogical, buildMenu)
    End Function

    Public Function WithRegion(regionLogical As SKRect) As DRAVOLIOContextMenuScope
        Me.RegionLogical = regionLogical
        Return Me
    End Function

    Public Function WithMenu(buildMenu As Action(Of DropDownMenuBuilder)) As DRAVOLIOContextMenuScope
        Me.BuildMenu = buildMenu
        Return Me
    End Function

End Class

End Namespace
