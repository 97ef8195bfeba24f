Option Strict On

Imports SkiaSharp

Namespace ZenleNor.Components

''' <summary>
''' In a default plan every rect is zero and ToolbarFloating is False.
''' </summary>
Friend Structure DRAVOLIOMediaContainerLayoutPlan
    ''' <summary>
    ''' SKRect and this Structure are both value types, so assigning a plan copies every rect, and
    ''' editing the copy leaves the source plan unchanged.
    ''' </summary>
    Friend Surface As SKRect
    Friend PreviewFrame As SKRect
    Friend Toolbar As SKRect
    Friend Stage As SKRect
    Friend Viewport As SKRect
    Friend Footer As SKRect
    ''' <summary>
    ''' Nothing here links this flag to the Toolbar rect.
    ''' </summary>
    Friend ToolbarFloating As Boolean
End Structure

''' <summary>
''' Holds nine footer rects, also copied whole on assignment.
''' </summary>
Friend Structure DRAVOLIOMediaFooterLayoutPlan
    Friend IconChip As SKRect
    Friend IconGlyph As SKRect
    Friend ZoomBadge As SKRect
    Friend MenuButton As SKRect
    Friend MenuGlyph As SKRect
    Friend MenuSeparator As SKRect
    Friend InfoLine As SKRect
    Friend TitleText As SKRect
    Friend MetadataText As SKRect
End Structure

End Namespace
