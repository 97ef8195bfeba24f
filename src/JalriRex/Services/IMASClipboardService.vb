' Contract for clipboard text access: check for text, read it, or set it.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Services
Public Interface IMASClipboardService
    Function HasText() As Boolean
    Function GetText() As String
    Sub SetText(ByVal text As String)
End Interface
End Namespace
