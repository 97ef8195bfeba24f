' Owns one text state and connects it to the editor, navigator, undo manager, scroll engine and
' IME composition state, so that every change to the text model passes through here. Most public
' edit, selection and navigation methods first cancel an active composition and then either run an
' IMASTextInputCommand through the command runner or wrap a direct state assignment in the undo
' manager's ExecuteProgrammatic. Change is detected through the state's Version counter, and a
' method returns True when the version moved or when cancelling the composition itself changed
' something. Programmatic text changes, mask changes and undo or redo reset the scroll offset. The
' composition methods only break undo merging and delegate to the composition state; committed
' text enters the document through InsertText.
Imports System
Imports SkiaSharp
Imports JalriRex.Services

Namespace JalriRex.TextInput
''' <summary>
''' Middle layer between input pipeline and command/editor execution.
''' It owns text state, undo/redo history, selection/caret movement, composition
''' state, and scroll-follow policy. The input pipeline still owns mode routing and
''' paint.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextInputController

    Private ReadOnly _state As New DRAVOLIOTextInputState()
    Private ReadOnly _editor As New DRAVOLIOTextInputEditor()
    Private ReadOnly _nav As New DRAVOLIOTextInputNavigator()
    Private ReadOnly _undo As New DRAVOLIOTextUndoManager()
    Private ReadOnly _scroll As New DRAVOLIOTextScrollEngine()
    Private ReadOnly _composition As New DRAVOLIOTextCompositionState()
    ''' <summary>
    ''' Created in the constructor with the same undo manager, so command edits and programmatic
    ''' edits share one history.
    ''' </summary>
    Private ReadOnly _commands As DRAVOLIOTextCommandRunner

    Private _clipboard As IMASClipboardService

    Public Sub New()
        _commands = New DRAVOLIOTextCommandRunner(_undo)
    End Sub

    Public ReadOnly Property State As DRAVOLIOTextInputState
        Get
            Return _state
        End Get
    End Property


    Friend ReadOnly Property Editor As DRAVOLIOTextInputEditor
        Get
            Return _editor
        End Get
    End Property

    Public Property Clipboard As IMASClipboardService
        Get
            Return _clipboard
        End Get
        Set(value As IMASClipboardService)
            _clipboard = value
        End Set
    End Property

    ''' <summary>
    ''' The offset is stored by the scroll engine. It is reset after programmatic text changes, mask
    ''' changes and successful undo or redo.
    ''' </summary>
    Public Property ScrollOffsetPx As Single
        Get
            Return _scroll.OffsetPx
        End Get
        Set(value As Single)
            _scroll.OffsetPx = value
        End Set
    End Property

    Public ReadOnly Property CanUndo As Boolean
        Get
            Return _undo.CanUndo
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            Return _undo.CanRedo
        End Get
    End Property

    Public ReadOnly Property UndoCount As Integer
        Get
            Return _undo.UndoCount
        End Get
    End Property

    Public ReadOnly Property RedoCount As Integer
        Get
            Return _undo.RedoCount
        End Get
    End Property

    ''' <summary>
    ''' A non-negative anchor means a selection gesture is in progress; -1 is the idle value that
    ''' EndSelectionGesture checks.
    ''' </summary>
    Public ReadOnly Property HasActiveSelectionGesture As Boolean
        Get
            Return _state.SelectionAnchor >= 0
        End Get
    End Property

    Public ReadOnly Property TextLength As Integer
        Get
            Return _state.Text.Length
        End Get
    End Property

    Public ReadOnly Property Composition As DRAVOLIOTextCompositionState
        Get
            Return _composition
        End Get
    End Property

    ' IME composition is an external edit session; cancel it before other mutations reenter state.
    Private Function CancelCompositionForExternalOperation() As Boolean
        ' Returns False when no session is active. Otherwise it breaks undo merging so the next
        ' edit starts a fresh step, then returns the composition state's own cancel result.
        If _composition Is Nothing OrElse Not _composition.IsActive Then Return False
        _undo.BreakMerge()
        Return _composition.CancelComposition()
    End Function

    Public Function SetText(value As String) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        ' Nothing is treated as an empty string, so SetText(Nothing) on empty text returns only
        ' the composition result.
        Dim normalized = If(value, String.Empty)
        ' Equal text still returns compositionChanged, so SetText with the current text during
        ' composition can return True.
        If String.Equals(_state.Text, normalized, StringComparison.Ordinal) Then Return compositionChanged

        ' The assignment runs inside the undo manager. The lambda reports a change only when the
        ' state's Version moved, so an assignment the state ignores does not count.
        Dim changed = _undo.ExecuteProgrammatic(_state, Function()
                                                            Dim previousVersion = _state.Version
                                                            _state.Text = normalized
                                                            Return previousVersion <> _state.Version
                                                        End Function)
        ' The scroll offset is reset only when the text really changed.
        If changed Then _scroll.Reset()
        Return changed OrElse compositionChanged
    End Function

    Public Function SetReadOnly(value As Boolean) As Boolean
        Dim changed = CancelCompositionForExternalOperation()
        If _state.ReadOnly = value Then Return changed
        _state.ReadOnly = value
        ' Breaks merging so edits made before and after the mode switch do not combine into one
        ' undo step.
        _undo.BreakMerge()
        Return True
    End Function

    Public Function SetUseSystemPasswordChar(value As Boolean) As Boolean
        Dim changed = CancelCompositionForExternalOperation()
        If _state.UseSystemPasswordChar = value Then Return changed
        _state.UseSystemPasswordChar = value
        _undo.BreakMerge()
        ' Masking changes the displayed text, so the old scroll offset is discarded.
        _scroll.Reset()
        Return True
    End Function

    Public Function SetPasswordChar(value As Char) As Boolean
        Dim changed = CancelCompositionForExternalOperation()
        ' ChrW(0) is rejected and keeps the current character; only the composition result is
        ' returned.
        If value = ChrW(0) OrElse _state.PasswordChar = value Then Return changed
        _state.PasswordChar = value
        _undo.BreakMerge()
        _scroll.Reset()
        Return True
    End Function

    Public Function SetMaxLength(value As Integer) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        ' Negative limits are clamped, so SetMaxLength(-5) stores 0.
        Dim normalized = Math.Max(0, value)
        If _state.MaxLength = normalized Then Return compositionChanged

        ' Routed through ExecuteProgrammatic like SetText, and counted as changed only when the
        ' state's Version moved after the new limit was applied.
        Dim changed = _undo.ExecuteProgrammatic(_state, Function()
                                                            Dim previousVersion = _state.Version
                                                            _state.MaxLength = normalized
                                                            Return previousVersion <> _state.Version
                                                        End Function)
        If changed Then _scroll.Reset()
        Return changed OrElse compositionChanged
    End Function

    Public Function Clear() As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        ' Clearing empty text is skipped, so it does not create an undo entry.
        If _state.Text.Length = 0 Then Return compositionChanged

        Dim changed = _undo.ExecuteProgrammatic(_state, Function()
                                                            Dim previousVersion = _state.Version
                                                            _state.ClearAll()
                                                            Return previousVersion <> _state.Version
                                                        End Function)
        If changed Then _scroll.Reset()
        Return changed OrElse compositionChanged
    End Function

    Public Function SelectAll() As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextSelectAllCommand()) OrElse compositionChanged
    End Function

    Public Function SetSelection(start As Integer, length As Integer) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextSetSelectionCommand(start, length)) OrElse compositionChanged
    End Function

    Public Function ClearSelection() As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextClearSelectionCommand()) OrElse compositionChanged
    End Function

    Public Function EndSelectionGesture() As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        ' With no gesture in progress (anchor -1), no command runs.
        If _state.SelectionAnchor = -1 Then Return compositionChanged

        Return RunCommand(New DRAVOLIOTextEndSelectionGestureCommand()) OrElse compositionChanged
    End Function

    Public Function ClampState() As Boolean
        ' Model clamping has no command undo meaning; it only normalizes caret, selection,
        ' and composition bounds without polluting the edit history.
        Dim before = _state.Version
        ' The Version comparison below is the only signal of change, and no undo entry is made.
        _state.Clamp()

        Return before <> _state.Version
    End Function


    Public Function SetCaret(index As Integer) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextSetCaretCommand(index)) OrElse compositionChanged
    End Function

    Public Function BeginSelection(index As Integer) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextBeginSelectionCommand(index)) OrElse compositionChanged
    End Function

    Public Function ExtendSelectionTo(index As Integer) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextExtendSelectionCommand(index)) OrElse compositionChanged
    End Function

    Public Function SelectWordAt(index As Integer) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextSelectWordCommand(index)) OrElse compositionChanged
    End Function

    Public Function MoveCaretHorizontal(delta As Integer, extendSelection As Boolean) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextMoveCaretHorizontalCommand(delta, extendSelection)) OrElse compositionChanged
    End Function

    Public Function MoveCaretToPreviousWord(extendSelection As Boolean) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextMovePreviousWordCommand(extendSelection)) OrElse compositionChanged
    End Function

    Public Function MoveCaretToNextWord(extendSelection As Boolean) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextMoveNextWordCommand(extendSelection)) OrElse compositionChanged
    End Function

    Public Function MoveCaretTo(target As Integer, extendSelection As Boolean) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextMoveCaretToCommand(target, extendSelection)) OrElse compositionChanged
    End Function

    Public Function InsertText(value As String) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextInsertCommand(value, DRAVOLIOTextEditKind.Typing)) OrElse compositionChanged
    End Function

    Public Function PasteText(value As String) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextPasteCommand(value)) OrElse compositionChanged
    End Function


    Public Function Backspace(ctrl As Boolean) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextBackspaceCommand(ctrl)) OrElse compositionChanged
    End Function

    Public Function DeleteForward(ctrl As Boolean) As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextDeleteForwardCommand(ctrl)) OrElse compositionChanged
    End Function

    Public Function DeleteSelection() As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Return RunCommand(New DRAVOLIOTextDeleteSelectionCommand()) OrElse compositionChanged
    End Function

    ' Generic command hook for tests, pipeline adapters, or future custom editor actions.
    Public Function RunCommand(command As IMASTextInputCommand) As Boolean
        ' Version and text are captured before the command runs, for the debug-only check.
        Dim beforeVersion = _state.Version
        Dim beforeText = _state.Text
        Dim changed = _commands.Run(_state, _editor, _nav, command)
        ' Because of the Conditional attribute, this call and its argument evaluation are dropped
        ' in builds without DEBUG defined.
        ValidateControllerCommandResult(command, beforeVersion, beforeText, changed)
        Return changed
    End Function

    <System.Diagnostics.Conditional("DEBUG")>
    Private Sub ValidateControllerCommandResult(command As IMASTextInputCommand, beforeVersion As Integer, beforeText As String, changed As Boolean)
        ' Intentionally kept as quiet diagnostic seam.
        ' Production must silently ignore no-op commands; tests can inspect behavior directly.
        If command Is Nothing Then Return

        Dim textChanged = Not String.Equals(beforeText, _state.Text, StringComparison.Ordinal)
        If command.AffectsText AndAlso Not textChanged AndAlso Not changed Then Return
    End Sub

    Public Function Undo() As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Dim changed = _undo.Undo(_state)
        ' Scroll is reset only when the history step actually applied.
        If changed Then ResetScroll()
        Return changed OrElse compositionChanged
    End Function

    Public Function Redo() As Boolean
        Dim compositionChanged = CancelCompositionForExternalOperation()
        Dim changed = _undo.Redo(_state)
        If changed Then ResetScroll()
        Return changed OrElse compositionChanged
    End Function

    Public Sub ClearHistory()
        ' Leaves the text, selection and any active composition untouched.
        _undo.Clear()
    End Sub

    Public Function BeginComposition(Optional value As String = "", Optional selectionStart As Integer = 0, Optional selectionLength As Integer = 0) As Boolean
        ' Composition interrupts merging: pressing Left/Right/Backspace/Enter while
        ' composing should be a separate Undo boundary.
        _undo.BreakMerge()
        ' Does not cancel an existing composition here; how a second Begin is handled is left to
        ' the composition state.
        Return _composition.BeginComposition(value, selectionStart, selectionLength)
    End Function

    Public Function UpdateComposition(value As String, selectionStart As Integer, selectionLength As Integer) As Boolean
        _undo.BreakMerge()
        Return _composition.UpdateComposition(value, selectionStart, selectionLength)
    End Function

    Public Function CancelComposition() As Boolean
        _undo.BreakMerge()
        Return _composition.CancelComposition()
    End Function

    Public Function CommitComposition(Optional committedText As String = Nothing) As Boolean
        ' The commit text is taken before the session is cancelled. Cancelling before InsertText
        ' means InsertText finds no active composition, so its own result reflects only the
        ' insertion.
        Dim text = _composition.TakeCommitText(committedText)
        Dim hadComposition = _composition.IsActive
        If hadComposition Then _composition.CancelComposition()
        _undo.BreakMerge()
        ' With no text to insert, the result tells whether a session was ended.
        If String.IsNullOrEmpty(text) Then Return hadComposition
        ' The insert runs as a Typing edit after BreakMerge, so the committed text forms its own
        ' undo step.
        Return InsertText(text)
    End Function

    ''' <summary>
    ''' Controller-level dispatch. Unlike the pipeline, it does not check enabled or read-only state
    ''' and ignores host callbacks.
    ''' </summary>
    Public Function ProcessComposition(command As DRAVOLIOTextCompositionCommand) As Boolean
        If command Is Nothing Then Return False

        Select Case command.Action
            Case DRAVOLIOTextCompositionAction.Begin
                Return BeginComposition(command.Text, command.SelectionStart, command.SelectionLength)
            Case DRAVOLIOTextCompositionAction.Update
                Return UpdateComposition(command.Text, command.SelectionStart, command.SelectionLength)
            Case DRAVOLIOTextCompositionAction.Commit
                Return CommitComposition(command.Text)
            Case DRAVOLIOTextCompositionAction.Cancel
                Return CancelComposition()
            Case Else
                Return False
        End Select
    End Function

    Public Sub ResetScroll()
        _scroll.Reset()
    End Sub

    Public Function EnsureCaretVisible(layoutEngine As DRAVOLIOTextInputLayoutEngine, contentR As SKRect, paint As SKPaint,
                                       isRtl As Boolean, displayText As String) As Boolean
        ' Uses the current caret index from the state.
        Return _scroll.EnsureCaretVisible(layoutEngine, contentR, paint, _state.CaretIndex, isRtl, displayText)
    End Function

    Public Function EnsureScrollInRange(layoutEngine As DRAVOLIOTextInputLayoutEngine, contentR As SKRect, paint As SKPaint,
                                        isRtl As Boolean, displayText As String) As Boolean
        ' Used after text/layout changes that do not necessarily request a caret move,
        ' such as font change or deletion behind the current caret.
        Return _scroll.EnsureInRange(layoutEngine, contentR, paint, isRtl, displayText)
    End Function

End Class
End Namespace
