' Enums for list view presentation mode, chrome, sort direction, item kind and column text
' alignment, plus a column-resize hit record. Each enum starts at zero, so an unset field means
' Details, Standalone, None, Normal or Left.
Option Strict On
Option Explicit On

Imports JalriRex.General
Imports JalriRex.Graphics.SurfaceRenderer

Namespace JalriRex.Components
#Region "DRAVOLIOListView"

#Region "Enums"
    Public Enum DRAVOLIOListViewMode
        Details = 0
        List = 1
        LargeIcon = 2
        Tiles = 3
    End Enum

    Public Enum DRAVOLIOListViewChromeMode
        Standalone = 0
        Embedded = 1
        Transparent = 2
    End Enum

    Public Enum DRAVOLIOListViewSortDirection
        None = 0
        Ascending = 1
        Descending = 2
    End Enum

    Public Enum DRAVOLIOListViewItemKind
        Normal = 0
        GroupHeader = 1
    End Enum

    Public Enum DRAVOLIOListViewColumnTextAlign
        Left = 0
        Center = 1
        Right = 2
    End Enum
#End Region

#Region "Layout types"
    ''' <summary>
    ''' Check IsValid first. A default value reports False with column 0 and an empty grip rect,
    ''' which would otherwise look like a hit on the first column.
    ''' </summary>
    Friend Structure DRAVOLIOListViewColumnResizeHit
        Public ColumnIndex As Integer
        Public GripRectPx As SkiaSharp.SKRect
        Public IsValid As Boolean
    End Structure
#End Region

#Region "Collections"
#End Region

#End Region
End Namespace
