' Three icon contracts: a public resolver that maps a request to a result, an internal builder of
' a string cache key from the same request type, and an internal source that raises IconChanged as
' a plain EventHandler event.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel

Namespace ZenleNor.Icons
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Interface IMASIconResolver
        Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASIconCacheKeyProvider
        Function BuildCacheKey(request As DRAVOLIOIconRequest) As String
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASIconInvalidationSource
        Event IconChanged As EventHandler
    End Interface
End Namespace
