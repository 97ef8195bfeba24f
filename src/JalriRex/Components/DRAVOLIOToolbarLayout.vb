' Toolbar vocabulary: item kinds, sizing and alignment, tool identifiers, and the layout result
' that pairs the bar rectangle with one rectangle per item slot.
Option Strict On
Option Explicit On

Imports JalriRex.Graphics.SurfaceRenderer
Imports JalriRex.UI

Namespace JalriRex.Components
    Public Enum DRAVOLIOToolbarItemKind
        Control = 0
        Separator = 1
        FlexibleSpace = 2
    End Enum

    Public Enum DRAVOLIOToolbarItemSizing
        Fixed = 0
        Fill = 1
    End Enum

    Public Enum DRAVOLIOToolbarItemAlignment
        Left = 0
        Right = 1
    End Enum

    ''' <summary>
    ''' Tool ids use explicit bands of twenty: navigation from 10, view tools from 30, common
    ''' actions from 50, editing from 70 and view modes from 90. This leaves unused numbers inside
    ''' each band.
    ''' </summary>
    Public Enum DRAVOLIOToolbarToolKind
        None = 0

        ' Navigation
        Back = 10
        Forward = 11
        Up = 12
        Home = 13
        Refresh = 14
        StopAction = 15

        ' View / tools
        Search = 30
        Filter = 31
        Sort = 32
        More = 33
        Settings = 34

        ' Common actions
        NewFolder = 50
        OpenFolder = 51
        Save = 52
        SaveAs = 53
        Upload = 54
        Export = 55

        ' Edit / selection
        Edit = 70
        Rename = 71
        Delete = 72
        Copy = 73
        Cut = 74
        Paste = 75
        Check = 76
        Clear = 77

        ' View mode
        GridView = 90
        ListView = 91
        DetailsView = 92
    End Enum

    Friend Structure DRAVOLIOToolbarLayoutSlot
        Public ItemIndex As Integer
        Public RectPx As SkiaSharp.SKRect
    End Structure

    Friend Structure DRAVOLIOToolbarLayout
        Public BarRectPx As SkiaSharp.SKRect
        ''' <summary>
        ''' Slots is Nothing in a default layout, so check it before indexing; each slot names its
        ''' item through ItemIndex.
        ''' </summary>
        Public Slots() As DRAVOLIOToolbarLayoutSlot
    End Structure


End Namespace
