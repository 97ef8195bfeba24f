' Event data that carries one TopBarWindowCommand, set in the constructor and read-only
' afterwards.
Namespace JalriRex.Components

    Public NotInheritable Class TopBarWindowCommandEventArgs
        Inherits EventArgs

        Public Sub New(command As TopBarWindowCommand)
            _Command = command
        End Sub

        Public ReadOnly Property Command As TopBarWindowCommand

    End Class

End Namespace
