' Adapts the Windows shell image loader to the icon resolver and cache-key interfaces, wrapping a
' loaded image as an Icon-role result. It returns an empty result when the request is null or
' nothing loads.
Imports ZenleNor.Icons

Namespace ZenleNor.Platform

    ''' <summary>
    ''' Windows shell-backed icon resolver.
    '''
    ''' Returns rasterized Skia images loaded through the Windows shell image loader.
    ''' </summary>
    Friend NotInheritable Class WindowsShellIconResolver
        Implements IMASIconResolver, IMASIconCacheKeyProvider

        Public Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon
            If request Is Nothing Then Return DRAVOLIOIconResult.None()

            Dim image = WindowsShellImageLoader.LoadIconImage(request)

            If image Is Nothing Then Return DRAVOLIOIconResult.None()

            Return DRAVOLIOIconResult.FromImage(image, DRAVOLIOIconImageRole.Icon)
        End Function

        ''' <summary>
        ''' Delegates keying to the same loader class that loads the images.
        ''' </summary>
        Public Function BuildCacheKey(request As DRAVOLIOIconRequest) As String Implements IMASIconCacheKeyProvider.BuildCacheKey
            Return WindowsShellImageLoader.BuildIconCacheKey(request)
        End Function

    End Class

End Namespace
