' Describes the outcome of one text-input pipeline step: whether the input was handled, what kind
' of effect it had, and whether anything actually changed. Two shared instances cover the
' not-handled case and the consumed-without-change case. The factory methods build handled results
' of the caret, text or visual kind, each with its own change flag.
Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputPipelineResult

        ''' <summary>
        ''' Every property is read-only, so these two shared instances can be handed out repeatedly
        ''' instead of allocating new ones.
        ''' </summary>
        Friend Shared ReadOnly NotHandled As New DRAVOLIOTextInputPipelineResult(False, DRAVOLIOTextInputPipelineResultKind.None, False)
        Friend Shared ReadOnly Consumed As New DRAVOLIOTextInputPipelineResult(True, DRAVOLIOTextInputPipelineResultKind.Consumed, False)

        Friend Sub New(handled As Boolean,
                       kind As DRAVOLIOTextInputPipelineResultKind,
                       changed As Boolean)
            _Handled = handled
            _Kind = kind
            _Changed = changed
        End Sub

        ''' <summary>
        ''' The factories always set Handled to True and pass the change flag through. For example,
        ''' Caret(False) means the input was handled but the caret did not move.
        ''' </summary>
        Friend Shared Function Caret(changed As Boolean) As DRAVOLIOTextInputPipelineResult
            Return New DRAVOLIOTextInputPipelineResult(True, DRAVOLIOTextInputPipelineResultKind.CaretChanged, changed)
        End Function

        Friend Shared Function Text(changed As Boolean) As DRAVOLIOTextInputPipelineResult
            Return New DRAVOLIOTextInputPipelineResult(True, DRAVOLIOTextInputPipelineResultKind.TextChanged, changed)
        End Function

        Friend Shared Function Visual(changed As Boolean) As DRAVOLIOTextInputPipelineResult
            Return New DRAVOLIOTextInputPipelineResult(True, DRAVOLIOTextInputPipelineResultKind.VisualChanged, changed)
        End Function

        ''' <summary>
        ''' These read-only auto-properties are backed by the _Handled, _Kind and _Changed fields
        ''' that the constructor assigns.
        ''' </summary>
        Friend ReadOnly Property Handled As Boolean
        Friend ReadOnly Property Kind As DRAVOLIOTextInputPipelineResultKind
        Friend ReadOnly Property Changed As Boolean

    End Class

End Namespace
