Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Icons
''' <summary>
''' Cache keys are strings built from a DRAVOLIOIconRequest.
''' </summary>
Public Interface IMASIconCacheKeyProvider
    Function BuildCacheKey(request As DRAVOLIOIconRequest) As String
End Interface
End Namespace
