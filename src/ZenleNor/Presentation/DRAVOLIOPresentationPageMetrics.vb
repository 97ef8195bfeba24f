' Supplies the size intents that DRAVOLIOPresentationPageBuilder passes to the layout builder.
' Header, section, narrative and footer sizes are fixed height offsets on a DRAVOLIOSize base.
' Body surface sizes are instead taken from the application layout policy after the presentation
' surface kind is mapped to an application kind.
Imports ZenleNor.Layout

Namespace ZenleNor.Presentation

''' <summary>
''' Size intents for presentation pages. Each method returns a fresh value built from a DRAVOLIOSize
''' base.
''' </summary>
Friend NotInheritable Class DRAVOLIOPresentationPageMetrics

    Private Sub New()
    End Sub

    Friend Shared Function HeaderTitleSize() As DRAVOLIOSize
        ' At 44 this is the largest header offset; the description below it gets 12.
        Return DRAVOLIOSize.FillWidth.OffsetHeight(44.0F)
    End Function

    Friend Shared Function HeaderDescriptionSize() As DRAVOLIOSize
        Return DRAVOLIOSize.FillWidth.OffsetHeight(12.0F)
    End Function

    Friend Shared Function SectionHeadingSize() As DRAVOLIOSize
        ' The section heading offset of 8 is smaller than the section description's 10, and it
        ' matches the narrative pane offset.
        Return DRAVOLIOSize.FillWidth.OffsetHeight(8.0F)
    End Function

    Friend Shared Function SectionDescriptionSize() As DRAVOLIOSize
        Return DRAVOLIOSize.FillWidth.OffsetHeight(10.0F)
    End Function

    Friend Shared Function BodyFullWidthSize() As DRAVOLIOSize
        Return DRAVOLIOSize.FillWidth
    End Function

    Friend Shared Function NarrativePaneSize() As DRAVOLIOSize
        Return DRAVOLIOSize.FillWidth.OffsetHeight(8.0F)
    End Function

    Friend Shared Function BodySurfaceSize(kind As DRAVOLIOPresentationSurfaceKind) As DRAVOLIOSize
        ' Any kind the mapping below does not list resolves to the policy's Standard size.
        Return ZenleNor.Application.DRAVOLIOApplicationLayoutPolicy.ResolveControlSurfaceSize(ToApplicationSurfaceKind(kind))
    End Function

    Friend Shared Function SurfaceHeaderSize() As DRAVOLIOSize
        ' This is the only intent here built on HugContent rather than FillWidth or Large; it is
        ' used for the first slot of a surface stack.
        Return DRAVOLIOSize.HugContent.OffsetHeight(4.0F)
    End Function

    Private Shared Function ToApplicationSurfaceKind(kind As DRAVOLIOPresentationSurfaceKind) As ZenleNor.Application.DRAVOLIOApplicationControlSurfaceSizeKind
        Select Case kind
            Case DRAVOLIOPresentationSurfaceKind.SelectionList
                Return ZenleNor.Application.DRAVOLIOApplicationControlSurfaceSizeKind.SelectionList
            Case DRAVOLIOPresentationSurfaceKind.CollectionPair
                Return ZenleNor.Application.DRAVOLIOApplicationControlSurfaceSizeKind.CollectionPair
            Case DRAVOLIOPresentationSurfaceKind.Tree
                Return ZenleNor.Application.DRAVOLIOApplicationControlSurfaceSizeKind.TreeSurface
            Case DRAVOLIOPresentationSurfaceKind.TileGallery
                Return ZenleNor.Application.DRAVOLIOApplicationControlSurfaceSizeKind.TileGallery
            Case DRAVOLIOPresentationSurfaceKind.DataGrid
                Return ZenleNor.Application.DRAVOLIOApplicationControlSurfaceSizeKind.DataGrid
            Case DRAVOLIOPresentationSurfaceKind.Document
                Return ZenleNor.Application.DRAVOLIOApplicationControlSurfaceSizeKind.Document
            Case DRAVOLIOPresentationSurfaceKind.Inspector
                Return ZenleNor.Application.DRAVOLIOApplicationControlSurfaceSizeKind.Inspector
            Case Else
                Return ZenleNor.Application.DRAVOLIOApplicationControlSurfaceSizeKind.Standard
        End Select
    End Function

    Friend Shared Function FooterActionSize() As DRAVOLIOSize
        ' Built on Large rather than FillWidth, so footer actions by default do not take the
        ' full-width base the body controls use.
        Return DRAVOLIOSize.Large.OffsetHeight(18.0F)
    End Function

End Class

End Namespace
