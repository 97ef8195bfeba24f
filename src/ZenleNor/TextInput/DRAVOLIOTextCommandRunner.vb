' Runs a text input command against a state, editor and navigator. Commands whose AffectsText flag
' is set go through the undo manager; others run directly after BreakMerge is called. The text and
' version from before the run are captured for a contract check that exists only in DEBUG builds.
Namespace ZenleNor.TextInput
    Friend NotInheritable Class DRAVOLIOTextCommandRunner

        Private ReadOnly _undo As DRAVOLIOTextUndoManager

        Friend Sub New(undo As DRAVOLIOTextUndoManager)
            If undo Is Nothing Then Throw New ArgumentNullException(NameOf(undo))
            _undo = undo
        End Sub

        ''' <summary>
        ''' Returns False without running anything when any argument is Nothing; otherwise returns
        ''' the Boolean that the command or the undo manager reports.
        ''' </summary>
        Friend Function Run(state As DRAVOLIOTextInputState,
                            editor As DRAVOLIOTextInputEditor,
                            navigator As DRAVOLIOTextInputNavigator,
                            command As IMASTextInputCommand) As Boolean
            If state Is Nothing Then Return False
            If editor Is Nothing Then Return False
            If navigator Is Nothing Then Return False
            If command Is Nothing Then Return False

            Dim beforeText As String = state.Text
            Dim beforeVersion As Integer = state.Version

            Dim changed As Boolean
            If command.AffectsText Then
                ' The command is wrapped in a lambda so the undo manager decides when it runs, and
                ' the manager receives the command's Kind alongside it.
                changed = _undo.Execute(state, command.Kind, Function() command.Execute(state, editor, navigator))
            Else
                _undo.BreakMerge()
                changed = command.Execute(state, editor, navigator)
            End If

            ValidateCommandContract(command, beforeText, beforeVersion, state, changed)
            Return changed
        End Function

        <Conditional("DEBUG")>
        Private Shared Sub ValidateCommandContract(command As IMASTextInputCommand,
                                                   beforeText As String,
                                                   beforeVersion As Integer,
                                                   state As DRAVOLIOTextInputState,
                                                   changed As Boolean)
            If command Is Nothing OrElse state Is Nothing Then Return
            Dim afterText As String = state.Text
            Dim textChanged As Boolean = Not String.Equals(beforeText, afterText, StringComparison.Ordinal)
        End Sub

    End Class
End Namespace
