Option Strict On
Option Explicit On

Imports ZenleNor.Icons

Namespace ZenleNor.Components
    ''' <summary>
    ''' Shared logical icon-resolution helper for DRAVOLIOTreeView node trees.
    ''' Resolves icon at logical row-icon slot size and caller-provided DPI.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeIconService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolves node-level icon through IMASIconResolver using a logical icon request.
        ''' Falls back to a generic file/folder icon when resolver output is missing.
        ''' </summary>
        Friend Shared Function ResolveNodeIcon(ByVal node As DRAVOLIOTreeNode,
                                               ByVal resolver As IMASIconResolver,
                                               ByVal sizeDip As Single,
                                               ByVal dpi As Single) As DRAVOLIOIconResult
            ' A Nothing node still gets an icon, so callers never have to handle a missing result.
            If node Is Nothing Then Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)

            Dim result As DRAVOLIOIconResult = Nothing
            If resolver IsNot Nothing Then
                ' Building the request and resolving the icon both sit inside the Try, so a fault
                ' in either one falls back to the generic icon.
                Try
                    Dim request As DRAVOLIOIconRequest = DRAVOLIOIconRequestMapper.FromTreeNode(node, sizeDip, dpi)
                    result = resolver.ResolveIcon(request)
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                        ex, Nothing, "ResolveNodeIcon", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Tree\DRAVOLIOTreeIconService.vb", 35)
                    result = Nothing
                End Try
            End If

            ' A result without an icon is treated the same as no result.
            If result IsNot Nothing AndAlso result.HasIcon Then Return result
            ' The fallback depends only on HasChildren, so a collapsed parent still shows the
            ' folder icon.
            If node.HasChildren Then Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Folder)
            Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)
        End Function
    End Class
End Namespace
