' Wraps one file-system entry as event data. It rejects Nothing at construction, so handlers can
' read Entry without checking it.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components

    ''' <summary>
    ''' FileSystemEntryEventArgs
    ''' 
    ''' Responsibility
    ''' - Carry one file-system entry as event data.
    ''' </summary>
    Friend NotInheritable Class FileSystemEntryEventArgs
        Inherits EventArgs

        Friend ReadOnly Property Entry As ZenleNor.FileSystem.FileSystemEntry

        Friend Sub New(entry As ZenleNor.FileSystem.FileSystemEntry)
            ' Throws ArgumentNullException immediately rather than letting a null entry reach
            ' handlers.
            If entry Is Nothing Then
                Throw New ArgumentNullException(NameOf(entry))
            End If
            Me.Entry = entry
        End Sub

    End Class

End Namespace
