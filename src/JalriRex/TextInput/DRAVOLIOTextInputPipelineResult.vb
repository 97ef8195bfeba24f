' An immutable result made of a handled flag, a change kind and a changed flag. Two shared
' instances cover the not-handled and consumed-without-change cases, and the three factories build
' handled results for caret, text and visual changes.
Namespace JalriRex.TextInput
''' <summary>
''' Describes the kind of changes produced by the input pipeline. TextBox and
''' TextArea use this before falling back to shared text-control behavior.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextInputPipelineResult

    ''' <summary>
    ''' Shared instances are reused for every call, which is safe because the class has no setters.
    ''' </summary>
    Public Shared ReadOnly NotHandled As New DRAVOLIOTextInputPipelineResult(False, DRAVOLIOTextInputPipelineResultKind.None, False)
    Public Shared ReadOnly Consumed As New DRAVOLIOTextInputPipelineResult(True, DRAVOLIOTextInputPipelineResultKind.Consumed, False)

    Public Sub New(handled As Boolean, kind As DRAVOLIOTextInputPipelineResultKind, changed As Boolean)
        Me.Handled = handled
        Me.Kind = kind
        Me.Changed = changed
    End Sub

    Public ReadOnly Property Handled As Boolean
    Public ReadOnly Property Kind As DRAVOLIOTextInputPipelineResultKind
    Public ReadOnly Property Changed As Boolean

    ''' <summary>
    ''' Every factory sets Handled to True, so only NotHandled reports False.
    ''' </summary>
    Public Shared Function Caret(changed As Boolean) As DRAVOLIOTextInputPipelineResult
        Return New DRAVOLIOTextInputPipelineResult(True, DRAVOLIOTextInputPipelineResultKind.CaretChanged, changed)
    End Function

    Public Shared Function Text(changed As Boolean) As DRAVOLIOTextInputPipelineResult
        Return New DRAVOLIOTextInputPipelineResult(True, DRAVOLIOTextInputPipelineResultKind.TextChanged, changed)
    End Function

    Public Shared Function Visual(changed As Boolean) As DRAVOLIOTextInputPipelineResult
        Return New DRAVOLIOTextInputPipelineResult(True, DRAVOLIOTextInputPipelineResultKind.VisualChanged, changed)
    End Function

End Class
End Namespace
