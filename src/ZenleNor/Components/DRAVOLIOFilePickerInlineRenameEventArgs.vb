' Carries event data for inline rename. The committed args hold the entry, old text and new text,
' and let a handler reject the rename through Cancel and leave a message in ErrorMessage. The
' failed args report the attempted name and a message. Both constructors turn null strings into
' empty ones, so handlers can read the text without null checks.
Imports ZenleNor.FileSystem

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOFilePickerInlineRenameCommittedEventArgs
        Inherits EventArgs

        Friend Sub New(entry As FileSystemEntry,
                       originalText As String,
                       newText As String)
            _Entry = entry
            _OriginalText = If(originalText, String.Empty)
            _NewText = If(newText, String.Empty)
            ' Cancel and ErrorMessage are the only writable members and start cleared, so the
            ' rename stands unless a handler sets Cancel.
            Cancel = False
            ErrorMessage = String.Empty
        End Sub

        Friend ReadOnly Property Entry As FileSystemEntry
        Friend ReadOnly Property OriginalText As String
        Friend ReadOnly Property NewText As String
        ' Host may set this to true to reject the rename.
        Friend Property Cancel As Boolean
        ' Optional hook for host-side messaging.
        Friend Property ErrorMessage As String
    End Class

    ''' <summary>
    ''' Every member is read-only, so handlers can only observe a failure, not change it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerInlineRenameFailedEventArgs
        Inherits EventArgs

        Friend Sub New(entry As FileSystemEntry,
                       attemptedName As String,
                       message As String)
            _Entry = entry
            _AttemptedName = If(attemptedName, String.Empty)
            _Message = If(message, String.Empty)
        End Sub

        Friend ReadOnly Property Entry As FileSystemEntry
        Friend ReadOnly Property AttemptedName As String
        Friend ReadOnly Property Message As String
    End Class

End Namespace
