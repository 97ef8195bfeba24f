Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Icons
''' <summary>
''' This maps one DRAVOLIOIconRequest to one DRAVOLIOIconResult.
''' </summary>
Public Interface IMASIconResolver
    Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult
End Interface
End Namespace
