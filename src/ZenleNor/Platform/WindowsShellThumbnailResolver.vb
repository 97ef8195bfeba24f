' Adapts WindowsShellImageLoader to the icon resolver interfaces. It returns None for a Nothing
' request, an unsupported request, or a failed load, and otherwise returns the loaded image in the
' Thumbnail role.
Imports SkiaSharp
Imports ZenleNor.Icons

Namespace ZenleNor.Platform

Friend NotInheritable Class WindowsShellThumbnailResolver
    Implements IMASIconResolver, IMASIconCacheKeyProvider
    Public Function ResolveIcon(ByVal request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon
        If request Is Nothing Then
            Return DRAVOLIOIconResult.None()
        End If

        If Not WindowsShellImageLoader.SupportsThumbnail(request) Then
            Return DRAVOLIOIconResult.None()
        End If

        Dim image As SKImage = WindowsShellImageLoader.LoadThumbnailImage(request)
        If image Is Nothing Then
            Return DRAVOLIOIconResult.None()
        End If

        Return DRAVOLIOIconResult.FromImage(image, DRAVOLIOIconImageRole.Thumbnail)
    End Function
    ''' <summary>
    ''' Delegates key building to the same loader, so cache keys follow the loader's own notion of
    ''' what distinguishes one thumbnail from another.
    ''' </summary>
    Public Function BuildCacheKey(ByVal request As DRAVOLIOIconRequest) As String Implements IMASIconCacheKeyProvider.BuildCacheKey
        Return WindowsShellImageLoader.BuildThumbnailCacheKey(request)
    End Function
End Class

End Namespace
