' Holds the string identifiers of the explorer's context menu commands, plus the event data raised
' when a menu is requested over empty space rather than over an item.
Option Strict On
Option Explicit On
Option Infer On

Imports System

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOFileExplorerContextMenuCommands

        ''' <summary>
        ''' Paste alone uses the fileExplorer.folder prefix, while every other command here uses
        ''' fileExplorer.item.
        ''' </summary>
        Friend Const Open As String = "fileExplorer.item.open"
        Friend Const OpenInWindows As String = "fileExplorer.item.openInWindows"
        Friend Const Cut As String = "fileExplorer.item.cut"
        Friend Const Copy As String = "fileExplorer.item.copy"
        Friend Const CopyPath As String = "fileExplorer.item.copyPath"
        Friend Const Rename As String = "fileExplorer.item.rename"
        Friend Const Delete As String = "fileExplorer.item.delete"
        Friend Const Properties As String = "fileExplorer.item.properties"
        Friend Const Paste As String = "fileExplorer.folder.paste"

        ''' <summary>
        ''' The private constructor keeps the class from being created, so it only serves as a
        ''' holder of constants.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOFileExplorerEmptySpaceContextMenuRequestedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Both values are stored unchanged; unlike the item context menu event, this one carries
        ''' no item.
        ''' </summary>
        Friend Sub New(ByVal anchorRectPx As SkiaSharp.SKRect, ByVal pointPx As SkiaSharp.SKPoint)

            Me.AnchorRectPx = anchorRectPx
            Me.PointPx = pointPx

        End Sub

        Friend ReadOnly Property AnchorRectPx As SkiaSharp.SKRect

        Friend ReadOnly Property PointPx As SkiaSharp.SKPoint
    End Class
End Namespace
