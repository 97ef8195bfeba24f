' Builds a context-menu coordinator tied to one Skia root host, passing it the host's input core,
' float runtime core and two lookups into the host.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp

Namespace ZenleNor.Controls

  Friend NotInheritable Class DRAVOLIOContextMenuService

    Private Sub New()
    End Sub

    Friend Shared Function Create(rootHost As ZenleNor.Host.DRAVOLIOSkiaRootHost, Optional invalidate As Action = Nothing, Optional ownerKey As String = Nothing) As ZenleNor.Components.ContextMenu.DRAVOLIOContextMenuCoordinator
      Return CreateCore(rootHost, invalidate, ownerKey)
    End Function

    ''' <summary>
    ''' Same as Create: forwards its arguments unchanged to CreateCore.
    ''' </summary>
    Friend Shared Function ForRootHost(rootHost As ZenleNor.Host.DRAVOLIOSkiaRootHost, Optional invalidate As Action = Nothing, Optional ownerKey As String = Nothing) As ZenleNor.Components.ContextMenu.DRAVOLIOContextMenuCoordinator
      Return CreateCore(rootHost, invalidate, ownerKey)
    End Function

    Friend Shared Function CreateCore(rootHost As ZenleNor.Host.DRAVOLIOSkiaRootHost, Optional invalidate As Action = Nothing, Optional ownerKey As String = Nothing) As ZenleNor.Components.ContextMenu.DRAVOLIOContextMenuCoordinator
      ' A missing host is rejected up front, before any host member is read.
      If rootHost Is Nothing Then
        Throw New ArgumentNullException(NameOf(rootHost))
      End If
      ' Theme context and surface viewport go in as lambdas, so the coordinator reads them from
      ' the host each time it calls them.
      Return New ZenleNor.Components.ContextMenu.DRAVOLIOContextMenuCoordinator(
        rootHost.InputCore,
        rootHost.FloatRuntimeCore,
        Function() rootHost.ThemeHostCore.TryGetContext(),
        Function() rootHost.GetSurfaceViewportPx(0.0F),
        invalidate,
        ownerKey)
    End Function

  End Class

End Namespace
