' Presentation surface kinds. The numbers run 0 to 8 but 5 has no name, so a cast of 5 prints as
' 5.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Presentation
Friend Enum DRAVOLIOPresentationSurfaceKind
    Standard = 0
    SelectionList = 1
    CollectionPair = 2
    Tree = 3
    TileGallery = 4
    DataGrid = 6
    Document = 7
    Inspector = 8
End Enum
End Namespace
