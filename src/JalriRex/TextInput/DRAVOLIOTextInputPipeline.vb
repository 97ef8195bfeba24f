' Translates key presses, typed text and IME composition commands into controller or host-callback
' calls, and wraps each outcome in a result that tells the host whether text, caret or only
' visuals changed. Every entry point first checks that the context is present, enabled and has a
' controller, then requests keyboard focus before acting. Shortcut resolution is left to the
' router. Clipboard actions and visual caret moves use the host's callbacks, and composition steps
' prefer them when assigned, while undo, redo, select-all, word and Home/End moves go straight to
' the controller. In a read-only context, editing actions return Consumed so the key is not passed
' on, but nothing is edited.
Imports System.Windows.Forms

Namespace JalriRex.TextInput
''' <summary>
''' Interprets high-level keyboard/IME/text intents into application-level controller calls.
''' The pipeline itself does not mutate text directly; it calls the controller first,
''' then the TextBox/TextArea adapter updates visual state and invalidation.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextInputPipeline

    Private ReadOnly _shortcuts As New DRAVOLIOTextShortcutRouter()

    Public Function ProcessKey(ctx As DRAVOLIOTextInputContext, keyCode As Keys, modifiers As Keys) As DRAVOLIOTextInputPipelineResult
        ' These checks come before EnsureKeyboardFocus, so a disabled control, or one without a
        ' controller, never requests focus.
        If ctx Is Nothing OrElse Not ctx.IsEnabled Then Return DRAVOLIOTextInputPipelineResult.NotHandled
        If ctx.Controller Is Nothing Then Return DRAVOLIOTextInputPipelineResult.NotHandled
        ctx.EnsureKeyboardFocus()

        Select Case _shortcuts.Resolve(keyCode, modifiers)
            Case DRAVOLIOTextShortcutAction.None
                Return DRAVOLIOTextInputPipelineResult.NotHandled
            Case DRAVOLIOTextShortcutAction.Copy
                ' Copy is allowed even when read-only. The callback result is ignored, and the key
                ' is always reported as Consumed.
                If ctx.CopySelection IsNot Nothing Then ctx.CopySelection.Invoke()
                Return DRAVOLIOTextInputPipelineResult.Consumed
            Case DRAVOLIOTextShortcutAction.Cut
                ' A read-only Cut still returns Consumed, so the host does not fall back to its
                ' own handling.
                If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed
                ' With no cut callback, InvokeBoolean returns False, giving a handled TextChanged
                ' result that reports no change.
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
            Case DRAVOLIOTextShortcutAction.SelectAll
                ' Selection and caret moves are reported as CaretChanged even when they also
                ' cancelled an active composition.
                Return DRAVOLIOTextInputPipelineResult.Caret(ctx.Controller.SelectAll())
            Case DRAVOLIOTextShortcutAction.MovePreviousWord
                Return DRAVOLIOTextInputPipelineResult.Caret(ctx.Controller.MoveCaretToPreviousWord(_shortcuts.IsShiftDown(modifiers)))
            Case DRAVOLIOTextShortcutAction.MoveNextWord
                Return DRAVOLIOTextInputPipelineResult.Caret(ctx.Controller.MoveCaretToNextWord(_shortcuts.IsShiftDown(modifiers)))
            Case DRAVOLIOTextShortcutAction.MoveVisualLeft
                ' Visual moves go through the host callback with -1 for Left and 1 for Right.
                ' Without a callback, the result is still handled but reports no change.
                Return DRAVOLIOTextInputPipelineResult.Caret(InvokeVisualCaret(ctx, -1, _shortcuts.IsShiftDown(modifiers)))
            Case DRAVOLIOTextShortcutAction.MoveVisualRight
                Return DRAVOLIOTextInputPipelineResult.Caret(InvokeVisualCaret(ctx, 1, _shortcuts.IsShiftDown(modifiers)))
            Case DRAVOLIOTextShortcutAction.Home
                Return DRAVOLIOTextInputPipelineResult.Caret(ctx.Controller.MoveCaretTo(0, _shortcuts.IsShiftDown(modifiers)))
            Case DRAVOLIOTextShortcutAction.EndKey
                ' End targets the current text length, so the caret lands after the last
                ' character.
                Return DRAVOLIOTextInputPipelineResult.Caret(ctx.Controller.MoveCaretTo(ctx.Controller.TextLength, _shortcuts.IsShiftDown(modifiers)))
            Case DRAVOLIOTextShortcutAction.Backspace
                If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed
                ' The Control modifier is passed to the controller as its ctrl argument.
                Return DRAVOLIOTextInputPipelineResult.Text(ctx.Controller.Backspace(_shortcuts.IsControlDown(modifiers)))
            Case DRAVOLIOTextShortcutAction.DeleteForward
                If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed
                Return DRAVOLIOTextInputPipelineResult.Text(ctx.Controller.DeleteForward(_shortcuts.IsControlDown(modifiers)))
            Case Else
                Return DRAVOLIOTextInputPipelineResult.NotHandled
        End Select
    End Function

    Public Function ProcessTextInput(ctx As DRAVOLIOTextInputContext, text As String) As DRAVOLIOTextInputPipelineResult
        If ctx Is Nothing OrElse Not ctx.IsEnabled Then Return DRAVOLIOTextInputPipelineResult.NotHandled
        If ctx.Controller Is Nothing Then Return DRAVOLIOTextInputPipelineResult.NotHandled
        ctx.EnsureKeyboardFocus()

        ' Empty text is checked after focus is requested, so even a NotHandled result may have
        ' focused the control.
        If String.IsNullOrEmpty(text) Then Return DRAVOLIOTextInputPipelineResult.NotHandled
        If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed

        Dim available = ctx.RemainingCapacity()
        ' Only exactly 0 counts as full; any other capacity value is passed on to the normalizer.
        If available = 0 Then Return DRAVOLIOTextInputPipelineResult.Consumed

        Dim normalized = ctx.NormalizeText(text, available)
        ' Text that normalizes to empty returns NotHandled, so the host may fall back to its own
        ' handling.
        If normalized.Length = 0 Then Return DRAVOLIOTextInputPipelineResult.NotHandled

        Return DRAVOLIOTextInputPipelineResult.Text(ctx.Controller.InsertText(normalized))
    End Function

    Public Function ProcessComposition(ctx As DRAVOLIOTextInputContext, command As DRAVOLIOTextCompositionCommand) As DRAVOLIOTextInputPipelineResult
        If ctx Is Nothing OrElse Not ctx.IsEnabled Then Return DRAVOLIOTextInputPipelineResult.NotHandled
        If ctx.Controller Is Nothing Then Return DRAVOLIOTextInputPipelineResult.NotHandled
        If command Is Nothing Then Return DRAVOLIOTextInputPipelineResult.NotHandled
        ctx.EnsureKeyboardFocus()

        Select Case command.Action
            Case DRAVOLIOTextCompositionAction.Begin
                ' Composition text is not yet part of the document, so Begin, Update and Cancel
                ' report VisualChanged.
                Return DRAVOLIOTextInputPipelineResult.Visual(If(ctx.BeginComposition IsNot Nothing, ctx.BeginComposition.Invoke(command.Text, command.SelectionStart, command.SelectionLength), ctx.Controller.BeginComposition(command.Text, command.SelectionStart, command.SelectionLength)))
            Case DRAVOLIOTextCompositionAction.Update
                Return DRAVOLIOTextInputPipelineResult.Visual(If(ctx.UpdateComposition IsNot Nothing, ctx.UpdateComposition.Invoke(command.Text, command.SelectionStart, command.SelectionLength), ctx.Controller.UpdateComposition(command.Text, command.SelectionStart, command.SelectionLength)))
            Case DRAVOLIOTextCompositionAction.Commit
                ' A read-only commit cancels the session through the controller and consumes it,
                ' so composed text is never inserted.
                If ctx.IsReadOnly Then
                    ctx.Controller.CancelComposition()
                    Return DRAVOLIOTextInputPipelineResult.Consumed
                End If
                ' A commit can insert text, so it is the only composition action reported as
                ' TextChanged.
                Return DRAVOLIOTextInputPipelineResult.Text(If(ctx.CommitComposition IsNot Nothing, ctx.CommitComposition.Invoke(command.Text), ctx.Controller.CommitComposition(command.Text)))
            Case DRAVOLIOTextCompositionAction.Cancel
                Return DRAVOLIOTextInputPipelineResult.Visual(If(ctx.CancelComposition IsNot Nothing, ctx.CancelComposition.Invoke(), ctx.Controller.CancelComposition()))
            Case Else
                Return DRAVOLIOTextInputPipelineResult.NotHandled
        End Select
    End Function

    Private Shared Function InvokeBoolean(callback As System.Func(Of Boolean)) As Boolean
        ' A missing callback counts as no change.
        If callback Is Nothing Then Return False
        Return callback.Invoke()
    End Function

    Private Shared Function InvokeVisualCaret(ctx As DRAVOLIOTextInputContext, direction As Integer, extendSelection As Boolean) As Boolean
        ' Returns False when the host supplied no visual caret callback.
        If ctx Is Nothing OrElse ctx.MoveVisualCaret Is Nothing Then Return False
        Return ctx.MoveVisualCaret.Invoke(direction, extendSelection)
    End Function

End Class
End Namespace
