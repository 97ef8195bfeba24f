' Stores one binding's description as an immutable record whose text fields are trimmed and never
' Nothing, so IsReady can test lengths directly.
Namespace ZenleNor.DataBinding

    Friend NotInheritable Class DRAVOLIOViewModelBindingRecord

        Friend Sub New(kind As DRAVOLIOViewModelBindingKind,
                       sourcePath As String,
                       targetName As String,
                       mode As DRAVOLIOViewModelBindingMode,
                       status As DRAVOLIOViewModelBindingStatus,
                       message As String)
            Me.Kind = kind
            Me.SourcePath = Normalize(sourcePath)
            Me.TargetName = Normalize(targetName)
            Me.Mode = mode
            Me.Status = status
            Me.Message = Normalize(message)
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOViewModelBindingKind
        Friend ReadOnly Property SourcePath As String
        Friend ReadOnly Property TargetName As String
        Friend ReadOnly Property Mode As DRAVOLIOViewModelBindingMode
        Friend ReadOnly Property Status As DRAVOLIOViewModelBindingStatus
        Friend ReadOnly Property Message As String

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Text that is only whitespace trims to empty. A Ready record whose TargetName was
                ' "  " therefore still reports False.
                Return Status = DRAVOLIOViewModelBindingStatus.Ready AndAlso
                       SourcePath.Length > 0 AndAlso
                       TargetName.Length > 0
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            ' Nothing becomes an empty string before trimming, so SourcePath, TargetName and
            ' Message never hold Nothing.
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
