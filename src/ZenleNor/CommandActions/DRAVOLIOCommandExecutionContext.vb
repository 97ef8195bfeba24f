' Records one command invocation as an immutable object: the normalized command ID, the kind and
' name of the surface that raised it, an optional parameter, and a UTC timestamp.
Imports System

Namespace ZenleNor.CommandActions
    ''' <summary>
    ''' Enthält Kontextinformationen einer Kommandoausführung.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandExecutionContext
        Friend Sub New(commandId As String, sourceKind As DRAVOLIOCommandBindingSurfaceKind, sourceName As String, parameter As Object)
            _CommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            _SourceKind = sourceKind
            _SourceName = If(sourceName, String.Empty)
            _Parameter = parameter
            ' The time is taken in the constructor, so it marks when the context was built rather
            ' than when a handler later runs.
            _ExecutedAtUtc = DateTime.UtcNow
        End Sub

        Friend ReadOnly Property CommandId As String

        Friend ReadOnly Property SourceKind As DRAVOLIOCommandBindingSurfaceKind

        Friend ReadOnly Property SourceName As String

        Friend ReadOnly Property Parameter As Object

        Friend ReadOnly Property ExecutedAtUtc As DateTime
    End Class
End Namespace
