' Routes keyboard shortcuts, typed text and IME composition events from a text box context to its
' controller, and reports each outcome as a pipeline result. Each entry point first rejects a
' missing or disabled context, or one without a controller, and then calls EnsureKeyboardFocus
' before any further work. Keys are mapped to actions through a shortcut router. Context delegates
' supply copy, cut, paste and visual caret moves, and when set they replace the controller's
' composition methods. Read-only contexts swallow editing actions by returning Consumed instead of
' NotHandled.
Imports System.Windows.Forms

Namespace ZenleNor.TextInput
    Friend NotInheritable Class DRAVOLIOTextInputPipeline

        ''' <summary>
        ''' A single router both resolves actions and answers which modifier keys are held.
        ''' </summary>
        Private ReadOnly _shortcuts As New DRAVOLIOTextShortcutRouter()

        Friend Function ProcessKey(ctx As DRAVOLIOTextInputContext,
                                   keyCode As Keys,
                                   modifiers As Keys) As DRAVOLIOTextInputPipelineResult
            If ctx Is Nothing OrElse Not ctx.IsEnabled Then Return DRAVOLIOTextInputPipelineResult.NotHandled
            If ctx.Controller Is Nothing Then Return DRAVOLIOTextInputPipelineResult.NotHandled

            ' Focus is ensured before the shortcut is resolved, so it happens even for keys that
            ' end up NotHandled.
            ctx.EnsureKeyboardFocus()

            Select Case _shortcuts.Resolve(keyCode, modifiers)
                Case DRAVOLIOTextShortcutAction.None
                    Return DRAVOLIOTextInputPipelineResult.NotHandled

                ' Copy is allowed in read-only mode and is always reported as Consumed, even when
                ' no CopySelection delegate is set.
                Case DRAVOLIOTextShortcutAction.Copy
                    If ctx.CopySelection IsNot Nothing Then ctx.CopySelection.Invoke()
                    Return DRAVOLIOTextInputPipelineResult.Consumed

                ' Each mutating action checks IsReadOnly first and returns Consumed, so the key is
                ' swallowed rather than passed on while nothing changes.
                Case DRAVOLIOTextShortcutAction.Cut
                    If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed
                    ' With no CutSelection delegate, InvokeBoolean yields False, so the result is
                    ' Text(False).
                    Return DRAVOLIOTextInputPipelineResult.Text(InvokeBoolean(ctx.CutSelection))

                Case DRAVOLIOTextShortcutAction.Paste
                    If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed
                    Return DRAVOLIOTextInputPipelineResult.Text(InvokeBoolean(ctx.PasteClipboard))

                Case DRAVOLIOTextShortcutAction.Undo
                    If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed
                    Return DRAVOLIOTextInputPipelineResult.Text(ctx.Controller.Undo())

                Case DRAVOLIOTextShortcutAction.Redo
                    If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed
                    Return DRAVOLIOTextInputPipelineResult.Text(ctx.Controller.Redo())

                ' Selection and caret actions run even in read-only mode and are reported as Caret
                ' results.
                Case DRAVOLIOTextShortcutAction.SelectAll
                    Return DRAVOLIOTextInputPipelineResult.Caret(ctx.Controller.SelectAll())

                Case DRAVOLIOTextShortcutAction.MovePreviousWord
                    ' Whether Shift is held is passed to the controller for each caret move.
                    Return DRAVOLIOTextInputPipelineResult.Caret(ctx.Controller.MoveCaretToPreviousWord(_shortcuts.IsShiftDown(modifiers)))

                Case DRAVOLIOTextShortcutAction.MoveNextWord
                    Return DRAVOLIOTextInputPipelineResult.Caret(ctx.Controller.MoveCaretToNextWord(_shortcuts.IsShiftDown(modifiers)))

                Case DRAVOLIOTextShortcutAction.MoveVisualLeft
                    ' Visual moves go through the context's MoveVisualCaret delegate with
                    ' direction -1 for left and 1 for right; there is no controller fallback.
                    Return DRAVOLIOTextInputPipelineResult.Caret(InvokeVisualCaret(ctx, -1, _shortcuts.IsShiftDown(modifiers)))

                Case DRAVOLIOTextShortcutAction.MoveVisualRight
                    Return DRAVOLIOTextInputPipelineResult.Caret(InvokeVisualCaret(ctx, 1, _shortcuts.IsShiftDown(modifiers)))

                Case DRAVOLIOTextShortcutAction.Home
                    ' Home moves to index 0 and End moves to the controller's TextLength, and both
                    ' pass whether Shift is held.
                    Return DRAVOLIOTextInputPipelineResult.Caret(ctx.Controller.MoveCaretTo(0, _shortcuts.IsShiftDown(modifiers)))

                Case DRAVOLIOTextShortcutAction.EndKey
                    Return DRAVOLIOTextInputPipelineResult.Caret(
                        ctx.Controller.MoveCaretTo(ctx.Controller.TextLength, _shortcuts.IsShiftDown(modifiers)))

                Case DRAVOLIOTextShortcutAction.Backspace
                    If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed
                    ' Whether Control is held is passed to both Backspace and DeleteForward.
                    Return DRAVOLIOTextInputPipelineResult.Text(ctx.Controller.Backspace(_shortcuts.IsControlDown(modifiers)))

                Case DRAVOLIOTextShortcutAction.DeleteForward
                    If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed
                    Return DRAVOLIOTextInputPipelineResult.Text(ctx.Controller.DeleteForward(_shortcuts.IsControlDown(modifiers)))

                Case Else
                    Return DRAVOLIOTextInputPipelineResult.NotHandled
            End Select
        End Function

        Friend Function ProcessTextInput(ctx As DRAVOLIOTextInputContext,
                                         text As String) As DRAVOLIOTextInputPipelineResult
            If ctx Is Nothing OrElse Not ctx.IsEnabled Then Return DRAVOLIOTextInputPipelineResult.NotHandled
            If ctx.Controller Is Nothing Then Return DRAVOLIOTextInputPipelineResult.NotHandled

            ctx.EnsureKeyboardFocus()

            ' Null or empty text is checked only after focus is ensured, and read-only then takes
            ' precedence over the capacity check.
            If String.IsNullOrEmpty(text) Then Return DRAVOLIOTextInputPipelineResult.NotHandled
            If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed

            ' A capacity of 0 swallows the input as Consumed. Otherwise the context normalizes the
            ' text with the available count passed as its limit, and a normalization that leaves
            ' nothing returns NotHandled.
            Dim available As Integer = ctx.RemainingCapacity()
            If available = 0 Then Return DRAVOLIOTextInputPipelineResult.Consumed

            Dim normalized As String = ctx.NormalizeText(text, available)
            If normalized.Length = 0 Then Return DRAVOLIOTextInputPipelineResult.NotHandled

            Return DRAVOLIOTextInputPipelineResult.Text(ctx.Controller.InsertText(normalized))
        End Function

        Friend Function ProcessComposition(ctx As DRAVOLIOTextInputContext,
                                           command As DRAVOLIOTextCompositionCommand) As DRAVOLIOTextInputPipelineResult
            If ctx Is Nothing OrElse Not ctx.IsEnabled Then Return DRAVOLIOTextInputPipelineResult.NotHandled
            If ctx.Controller Is Nothing Then Return DRAVOLIOTextInputPipelineResult.NotHandled
            If command Is Nothing Then Return DRAVOLIOTextInputPipelineResult.NotHandled

            ctx.EnsureKeyboardFocus()

            ' Begin, Update and Cancel report Visual results, while Commit reports a Text result.
            ' For each step, a context delegate replaces the controller call when it is set, and
            ' the VB If operator evaluates only the chosen branch.
            Select Case command.Action
                Case DRAVOLIOTextCompositionAction.Begin
                    Return DRAVOLIOTextInputPipelineResult.Visual(
                        If(ctx.BeginComposition IsNot Nothing,
                           ctx.BeginComposition.Invoke(command.Text, command.SelectionStart, command.SelectionLength),
                           ctx.Controller.BeginComposition(command.Text,
                                                           command.SelectionStart,
                                                           command.SelectionLength)))

                Case DRAVOLIOTextCompositionAction.Update
                    Return DRAVOLIOTextInputPipelineResult.Visual(
                        If(ctx.UpdateComposition IsNot Nothing,
                           ctx.UpdateComposition.Invoke(command.Text, command.SelectionStart, command.SelectionLength),
                           ctx.Controller.UpdateComposition(command.Text,
                                                            command.SelectionStart,
                                                            command.SelectionLength)))

                Case DRAVOLIOTextCompositionAction.Commit
                    ' A commit in read-only mode cancels the pending composition through the
                    ' controller directly, bypassing any CancelComposition delegate, and inserts
                    ' nothing.
                    If ctx.IsReadOnly Then
                        ctx.Controller.CancelComposition()
                        Return DRAVOLIOTextInputPipelineResult.Consumed
                    End If

                    Return DRAVOLIOTextInputPipelineResult.Text(
                        If(ctx.CommitComposition IsNot Nothing,
                           ctx.CommitComposition.Invoke(command.Text),
                           ctx.Controller.CommitComposition(command.Text)))

                Case DRAVOLIOTextCompositionAction.Cancel
                    Return DRAVOLIOTextInputPipelineResult.Visual(
                        If(ctx.CancelComposition IsNot Nothing,
                           ctx.CancelComposition.Invoke(),
                           ctx.Controller.CancelComposition()))

                Case Else
                    Return DRAVOLIOTextInputPipelineResult.NotHandled
            End Select
        End Function

        ''' <summary>
        ''' Treats a missing delegate as an unsuccessful action.
        ''' </summary>
        Private Shared Function InvokeBoolean(callback As Func(Of Boolean)) As Boolean
            If callback Is Nothing Then Return False

            Return callback.Invoke()
        End Function

        ''' <summary>
        ''' Returns False when the context or its MoveVisualCaret delegate is missing.
        ''' </summary>
        Private Shared Function InvokeVisualCaret(ctx As DRAVOLIOTextInputContext,
                                                  direction As Integer,
                                                  extendSelection As Boolean) As Boolean
            If ctx Is Nothing OrElse ctx.MoveVisualCaret Is Nothing Then Return False
            Return ctx.MoveVisualCaret.Invoke(direction, extendSelection)
        End Function

    End Class
End Namespace
