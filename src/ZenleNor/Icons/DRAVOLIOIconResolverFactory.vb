' Builds the default resolver chain: a composite over a shell thumbnail resolver, then a shell
' icon resolver, then the built-in resolver, passed in that array order. Each shell resolver gets
' its own async cache, 512 entries for thumbnails and 1024 for icons, each with two concurrent
' loads.
Option Strict On
Option Explicit On

Imports ZenleNor

Namespace ZenleNor.Icons

    Friend NotInheritable Class DRAVOLIOIconResolverFactory

        Private Sub New()
        End Sub

        Friend Shared Function CreateDefault() As IMASIconResolver

            Return New CompositeDRAVOLIOIconResolver(New IMASIconResolver() {
                New DRAVOLIOAsyncCachedIconResolver(
                    New Platform.WindowsShellThumbnailResolver(),
                    maxCacheCount:=512,
                    maxConcurrentLoads:=2),
                New DRAVOLIOAsyncCachedIconResolver(
                    New Platform.WindowsShellIconResolver(),
                    maxCacheCount:=1024,
                    maxConcurrentLoads:=2),
                New DRAVOLIOBuiltInIconResolver()
            })

        End Function

    End Class

End Namespace
