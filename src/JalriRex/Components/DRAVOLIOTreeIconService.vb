' Picks the icon for one tree node by asking an optional resolver first, then falling back to a
' built-in folder or file icon. A null node gets the file icon. An exception from the request
' mapper or the resolver does not reach the caller, and an empty result falls through to the
' fallback.
Option Strict On
Option Explicit On
Option Infer Off

Imports JalriRex.Icons

Namespace JalriRex.Components

    ''' <summary>
    ''' Resolves tree node icons without exposing icon policy to renderer/host code.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeIconService

        Private Sub New()
        End Sub

        Public Shared Function ResolveNodeIcon(node As DRAVOLIOTreeNode,
                                               resolver As IMASIconResolver,
                                               sizeDip As Single,
                                               dpi As Single) As DRAVOLIOIconResult
            If node Is Nothing Then
                Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)
            End If

            Dim result As DRAVOLIOIconResult = Nothing
            If resolver IsNot Nothing Then
                ' Building the request and resolving it both sit inside the Try, so a failure in
                ' either is treated as no icon.
                Try
                    Dim request As DRAVOLIOIconRequest = DRAVOLIOIconRequestMapper.FromTreeNode(node, sizeDip, dpi)
                    result = resolver.ResolveIcon(request)
                Catch
                    result = Nothing
                End Try
            End If

            ' A result that has no icon counts the same as no result.
            If result IsNot Nothing AndAlso result.HasIcon Then
                Return result
            End If

            ' In the fallback, a node with children shows a folder and a leaf shows a file,
            ' whatever its expansion state.
            If node.HasChildren Then
                Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Folder)
            End If

            Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)
        End Function

    End Class

End Namespace
