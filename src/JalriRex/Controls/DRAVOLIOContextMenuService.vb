' Builds context-menu coordinators bound to a Skia root host. Create and ForRootHost are identical
' entry points that both forward to CreateCore. CreateCore rejects a null host, then wires the
' host's input core, float runtime, theme context and surface viewport into a new
' DRAVOLIOContextMenuCoordinator. Each call returns a separate coordinator.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.Components.ContextMenu
Imports JalriRex.Host
Imports JalriRex.Theming

Namespace JalriRex.Controls
    Friend NotInheritable Class DRAVOLIOContextMenuService

        ''' <summary>
        ''' The private constructor means the class is only reached through its shared factory
        ''' methods.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Create(rootHost As DRAVOLIOSkiaRootHost,
                                      Optional invalidate As Action = Nothing,
                                      Optional ownerKey As String = Nothing) As DRAVOLIOContextMenuCoordinator
            Return CreateCore(rootHost, invalidate, ownerKey)
        End Function

        Friend Shared Function ForRootHost(rootHost As DRAVOLIOSkiaRootHost,
                                           Optional invalidate As Action = Nothing,
                                           Optional ownerKey As String = Nothing) As DRAVOLIOContextMenuCoordinator
            Return CreateCore(rootHost, invalidate, ownerKey)
        End Function

        Friend Shared Function CreateCore(rootHost As DRAVOLIOSkiaRootHost,
                                          Optional invalidate As Action = Nothing,
                                          Optional ownerKey As String = Nothing) As DRAVOLIOContextMenuCoordinator

            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            ' Theme context and viewport are passed as lambdas, so each invocation reads the
            ' host's current values rather than a snapshot taken here.
            Return New DRAVOLIOContextMenuCoordinator(
                rootHost.InputCore,
                rootHost.FloatRuntimeCore,
                Function() rootHost.ThemeHostCore.TryGetContext(),
                Function() rootHost.GetSurfaceViewportPx(0.0F),
                invalidate,
                ownerKey)
        End Function

    End Class
End Namespace
