' Forwards key, text and composition input to a single pipeline instance that this controller
' owns. Each call returns the pipeline's result unchanged.
Imports System.Windows.Forms

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputEditingController

        ''' <summary>
        ''' One pipeline per controller, so any state the pipeline keeps is shared by all three
        ''' entry points.
        ''' </summary>
        Private ReadOnly _pipeline As New DRAVOLIOTextInputPipeline

        Friend Function ProcessKey(ctx As DRAVOLIOTextInputContext,
                                   keyCode As Keys,
                                   modifiers As Keys) As DRAVOLIOTextInputPipelineResult

            Return _pipeline.ProcessKey(ctx, keyCode, modifiers)

        End Function

        Friend Function ProcessTextInput(ctx As DRAVOLIOTextInputContext,
                                         text As String) As DRAVOLIOTextInputPipelineResult

            Return _pipeline.ProcessTextInput(ctx, text)

        End Function

        Friend Function ProcessComposition(ctx As DRAVOLIOTextInputContext,
                                           command As DRAVOLIOTextCompositionCommand) As DRAVOLIOTextInputPipelineResult

            Return _pipeline.ProcessComposition(ctx, command)

        End Function

    End Class

End Namespace
