' Implements the clipboard service on the WinForms Clipboard and keeps every failure from reaching
' callers. The check reports False, the read falls back to an empty string, and the write skips
' null or empty text.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports JalriRex.Diagnostics

Namespace JalriRex.Services

    Friend NotInheritable Class DRAVOLIOWinFormsClipboardService
        Implements IMASClipboardService

        ''' <summary>
        ''' Any exception, such as the one Clipboard raises off an STA thread or while another
        ''' process holds the clipboard, reads as no text.
        ''' </summary>
        Public Function HasText() As Boolean Implements IMASClipboardService.HasText
            Try
                Return System.Windows.Forms.Clipboard.ContainsText()
            Catch
                Return False
            End Try
        End Function

        Public Function GetText() As String Implements IMASClipboardService.GetText
            Try
                If System.Windows.Forms.Clipboard.ContainsText() Then
                    Return System.Windows.Forms.Clipboard.GetText()
                End If
            Catch ex As System.Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "GetText",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\TextInput\Services\Clipboard\DRAVOLIOWinFormsClipboardService.vb", 25)
            End Try
            Return ""
        End Function

        Public Sub SetText(text As String) Implements IMASClipboardService.SetText
            ' Clipboard.SetText throws on null or empty strings, so empty text is skipped and the
            ' clipboard keeps its contents.
            If String.IsNullOrEmpty(text) Then Return

            Try
                System.Windows.Forms.Clipboard.SetText(text)
            Catch ex As System.Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "SetText",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\TextInput\Services\Clipboard\DRAVOLIOWinFormsClipboardService.vb", 37)
            End Try
        End Sub
    End Class

End Namespace
