' Implements the clipboard service over the WinForms Clipboard class, turning every clipboard
' exception into a quiet default. Reads return False or an empty string, and writes do nothing. A
' failure is therefore indistinguishable from an empty clipboard.
Imports System.Windows.Forms
Imports ZenleNor.Services

Namespace ZenleNor.Services
Friend NotInheritable Class DRAVOLIOWinFormsClipboardService
    Implements IMASClipboardService

    Public Sub New()
    End Sub

    Public Function HasText() As Boolean Implements IMASClipboardService.HasText
        Try
            Return Clipboard.ContainsText()
        Catch ex As Exception
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex)
            Return False
        End Try
    End Function

    Public Function GetText() As String Implements IMASClipboardService.GetText
        Try
            ' ContainsText is checked first, so non-text clipboard content yields "" rather than a
            ' call to GetText.
            If Clipboard.ContainsText() Then Return Clipboard.GetText()
        Catch ex As Exception
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex)
        End Try

        Return ""
    End Function

    Public Sub SetText(ByVal text As String) Implements IMASClipboardService.SetText
        ' Clipboard.SetText rejects null or empty text, so such calls return early and leave the
        ' current clipboard content in place.
        If String.IsNullOrEmpty(text) Then Return

        Try
            Clipboard.SetText(text)
        Catch ex As Exception
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex)
        End Try
    End Sub
End Class
End Namespace
