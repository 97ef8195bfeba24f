' Adapts the Windows shell image loader to the icon resolver and cache-key interfaces, and wraps
' each loaded image as an icon-role result.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Platform

    Friend NotInheritable Class WindowsShellIconResolver
        Implements JalriRex.Icons.IMASIconResolver
        Implements JalriRex.Icons.IMASIconCacheKeyProvider

        Public Function ResolveIcon(request As JalriRex.Icons.DRAVOLIOIconRequest) As JalriRex.Icons.DRAVOLIOIconResult Implements JalriRex.Icons.IMASIconResolver.ResolveIcon
            ' A Nothing request, and any request the loader cannot satisfy, yields None instead of
            ' Nothing.
            If request Is Nothing Then Return JalriRex.Icons.DRAVOLIOIconResult.None()

            Dim img = WindowsShellImageLoader.LoadIconImage(request)
            If img Is Nothing Then Return JalriRex.Icons.DRAVOLIOIconResult.None()

            Return JalriRex.Icons.DRAVOLIOIconResult.FromImage(img, JalriRex.Icons.DRAVOLIOIconImageRole.Icon)
        End Function

        Public Function BuildCacheKey(request As JalriRex.Icons.DRAVOLIOIconRequest) As String Implements JalriRex.Icons.IMASIconCacheKeyProvider.BuildCacheKey
            ' Key building is delegated unchanged, so the keys match the loader's own scheme.
            Return WindowsShellImageLoader.BuildIconCacheKey(request)
        End Function
    End Class

End Namespace
