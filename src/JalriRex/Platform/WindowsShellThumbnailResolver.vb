' Connects WindowsShellImageLoader to the icon-resolver and cache-key interfaces. ResolveIcon
' returns an image result with the Thumbnail role only when the loader supports the request and
' actually produces an image; every other case returns None. BuildCacheKey hands key construction
' to the loader.
Imports JalriRex.Icons
Imports SkiaSharp

Namespace JalriRex.Platform
    Friend NotInheritable Class WindowsShellThumbnailResolver
        Implements IMASIconResolver
        Implements IMASIconCacheKeyProvider

        Public Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon
            If request Is Nothing Then
                Return DRAVOLIOIconResult.None()
            End If

            ' The support check comes first, so unsupported requests never reach the load step.
            If Not WindowsShellImageLoader.SupportsThumbnail(request) Then
                Return DRAVOLIOIconResult.None()
            End If

            Dim thumbnail As SKImage = WindowsShellImageLoader.LoadThumbnailImage(request)
            If thumbnail Is Nothing Then
                Return DRAVOLIOIconResult.None()
            End If

            Return DRAVOLIOIconResult.FromImage(thumbnail, DRAVOLIOIconImageRole.Thumbnail)
        End Function

        ''' <summary>
        ''' The request goes to the loader as given, including Nothing.
        ''' </summary>
        Public Function BuildCacheKey(request As DRAVOLIOIconRequest) As String Implements IMASIconCacheKeyProvider.BuildCacheKey
            Return WindowsShellImageLoader.BuildThumbnailCacheKey(request)
        End Function
    End Class
End Namespace
