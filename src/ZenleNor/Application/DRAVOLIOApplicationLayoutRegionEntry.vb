' Pairs a region's logical bounds with the page builder that fills it, and forwards node building,
' control collection and the vertical-scroll settings to that page. Bounds are stored as given;
' sanitizing happens in the regions builder before construction.
Imports System
Imports System.Collections.Generic
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Application

Friend NotInheritable Class DRAVOLIOApplicationLayoutRegionEntry
    Private ReadOnly _page As DRAVOLIOApplicationLayoutPageBuilder

    Friend ReadOnly Property BoundsLogical As SKRect

    Friend Sub New(boundsLogical As SKRect, page As DRAVOLIOApplicationLayoutPageBuilder)
        Me.BoundsLogical = boundsLogical
        ' A Nothing page is replaced by an empty builder, so BuildNode and CollectControls always
        ' have a page to call.
        _page = If(page, New DRAVOLIOApplicationLayoutPageBuilder())
    End Sub

    Friend ReadOnly Property IsVerticalScrollEnabled As Boolean
        Get
            Return _page IsNot Nothing AndAlso _page.IsVerticalScrollEnabledInternal
        End Get
    End Property

    Friend ReadOnly Property VerticalScrollKey As String
        Get
            Return If(_page Is Nothing, "DRAVOLIOApplicationWindow.Pages.Workspace", _page.VerticalScrollKeyInternal)
        End Get
    End Property

    Friend Function BuildNode(Optional sizeProfile As ZenleNor.Layout.DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
        Return _page.BuildNode(sizeProfile)
    End Function

    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
        ' A Nothing target is ignored here instead of being passed on to the page.
        If target IsNot Nothing Then _page.CollectControls(target)
    End Sub
End Class

End Namespace
