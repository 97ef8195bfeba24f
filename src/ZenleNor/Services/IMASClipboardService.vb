' Clipboard text interface: HasText checks, GetText reads, SetText writes. It is hidden from
' default editor listings.
Imports System.ComponentModel

Namespace ZenleNor.Services

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASClipboardService
        Function HasText() As Boolean
        Function GetText() As String
        Sub SetText(ByVal text As String)
    End Interface

End Namespace
