' Carries the item, the attempted name and a message when an inline rename fails; a Nothing name
' or message is stored as an empty string, so handlers need no null checks.
Option Strict On
Option Explicit On
Option Infer On

Imports System

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOFileExplorerInlineRenameFailedEventArgs
        Inherits EventArgs

        Friend Sub New(ByVal item As DRAVOLIOFileExplorerItem,
                       ByVal attemptedName As String,
                       ByVal message As String)

            Me.Item = item
            Me.AttemptedName = If(attemptedName, String.Empty)
            Me.Message = If(message, String.Empty)

        End Sub

        Friend ReadOnly Property Item As DRAVOLIOFileExplorerItem

        Friend ReadOnly Property AttemptedName As String

        Friend ReadOnly Property Message As String
    End Class
End Namespace
