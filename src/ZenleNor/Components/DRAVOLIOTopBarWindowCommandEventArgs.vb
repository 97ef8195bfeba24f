' Holds one window command as event data; only code in the same assembly can create it, and the
' command is exposed through a read-only property.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIOTopBarWindowCommandEventArgs
        Inherits EventArgs

        Private _Command As DRAVOLIOTopBarWindowCommand

        Friend Sub New(command As DRAVOLIOTopBarWindowCommand)
            _Command = command
        End Sub

        Public ReadOnly Property Command As DRAVOLIOTopBarWindowCommand
            Get
                Return _Command
            End Get
        End Property

    End Class

End Namespace
