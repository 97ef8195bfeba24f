' Coordinates the editing of one text field by owning its state, editor, navigator, undo manager,
' scroll engine, IME composition state and command runner. Most operations first cancel any active
' composition, then change the state. Setters do this through the undo manager's programmatic
' path, while caret, selection and edit operations go through the command runner. They return True
' when either the state changed or a composition was canceled. Change is measured by comparing
' State.Version before and after, and the scroll offset is reset after changes to the text or the
' password mask. Layout callers then use EnsureCaretVisible or EnsureScrollInRange to bring the
' scroll offset back into line with the current caret and text.
Imports ZenleNor.Services

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputController

        Private ReadOnly _State As DRAVOLIOTextInputState
        Private ReadOnly _Editor As DRAVOLIOTextInputEditor
        Private ReadOnly _Nav As DRAVOLIOTextInputNavigator
        Private ReadOnly _Undo As DRAVOLIOTextUndoManager
        Private ReadOnly _Scroll As DRAVOLIOTextScrollEngine
        Private ReadOnly _Composition As DRAVOLIOTextCompositionState
        Private ReadOnly _Commands As DRAVOLIOTextCommandRunner

        ''' <summary>
        ''' The clipboard service is only stored and exposed here. It stays Nothing until the host
        ''' assigns it.
        ''' </summary>
        Private _Clipboard As IMASClipboardService

        Friend Sub New()
            _State = New DRAVOLIOTextInputState()
            _Editor = New DRAVOLIOTextInputEditor()
            _Nav = New DRAVOLIOTextInputNavigator()
            _Undo = New DRAVOLIOTextUndoManager()
            _Scroll = New DRAVOLIOTextScrollEngine()
            _Composition = New DRAVOLIOTextCompositionState()
            ' The command runner gets the same undo manager that Undo, Redo and the setters use,
            ' so both kinds of change share one history.
            _Commands = New DRAVOLIOTextCommandRunner(_Undo)
        End Sub

        Friend ReadOnly Property State As DRAVOLIOTextInputState
            Get
                Return _State
            End Get
        End Property

        Friend ReadOnly Property Editor As DRAVOLIOTextInputEditor
            Get
                Return _Editor
            End Get
        End Property

        Friend Property Clipboard As IMASClipboardService
            Get
                Return _Clipboard
            End Get
            Set(value As IMASClipboardService)
                _Clipboard = value
            End Set
        End Property

        Friend Property ScrollOffsetPx As Single
            Get
                Return _Scroll.OffsetPx
            End Get
            Set(value As Single)
                _Scroll.OffsetPx = value
            End Set
        End Property

        Friend ReadOnly Property CanUndo As Boolean
            Get
                Return _Undo.CanUndo
            End Get
        End Property

        Friend ReadOnly Property CanRedo As Boolean
            Get
                Return _Undo.CanRedo
            End Get
        End Property

        Friend ReadOnly Property UndoCount As Integer
            Get
                Return _Undo.UndoCount
            End Get
        End Property

        Friend ReadOnly Property RedoCount As Integer
            Get
                Return _Undo.RedoCount
            End Get
        End Property

        Friend ReadOnly Property HasActiveSelectionGesture As Boolean
            Get
                ' A SelectionAnchor of -1 means no selection gesture is in progress, and any value
                ' of 0 or more means one is. EndSelectionGesture checks for the same -1.
                Return _State.SelectionAnchor >= 0
            End Get
        End Property

        Friend ReadOnly Property TextLength As Integer
            Get
                Return _State.Text.Length
            End Get
        End Property

        Friend ReadOnly Property Composition As DRAVOLIOTextCompositionState
            Get
                Return _Composition
            End Get
        End Property

        Private Function CancelCompositionForExternalOperation() As Boolean
            ' This returns True only when a composition was active and its cancellation reported a
            ' change. With no active session, undo merging is left untouched.
            If _Composition Is Nothing OrElse Not (_Composition.IsActive) Then Return False
            _Undo.BreakMerge()
            Return _Composition.CancelComposition()
        End Function

        Friend Function SetText(value As String) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            Dim nextText As String = If(value, String.Empty)
            ' Text that equals the current text under ordinal comparison creates no undo entry.
            ' The result then says only whether a composition was canceled.
            If String.Equals(_State.Text, nextText, StringComparison.Ordinal) Then Return compositionCanceled
            ' The lambda reports a change only if assigning Text moved State.Version. If the
            ' assignment leaves Version unchanged, nothing counts as changed and the scroll is not
            ' reset.
            Dim changed As Boolean = _Undo.ExecuteProgrammatic(_State,
                    Function()
                        Dim beforeVersion As Integer = _State.Version
                        _State.Text = nextText
                        Return beforeVersion <> _State.Version
                    End Function)
            If changed Then _Scroll.Reset()
            ' Example: unchanged text while a composition was active still returns True, because
            ' the cancellation itself is a visible change.
            Return If(changed, True, compositionCanceled)
        End Function

        Friend Function SetReadOnly(value As Boolean) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            ' Read-only mode is set directly rather than through the undo manager, so toggling it
            ' adds no history entry. It does break undo merging.
            If _State.ReadOnly = value Then Return compositionCanceled
            _State.ReadOnly = value
            _Undo.BreakMerge()
            Return True
        End Function

        Friend Function SetUseSystemPasswordChar(value As Boolean) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If _State.UseSystemPasswordChar = value Then Return compositionCanceled
            _State.UseSystemPasswordChar = value
            _Undo.BreakMerge()
            ' Changing the password mask setting resets the scroll, but the text and the undo
            ' history stay as they are.
            _Scroll.Reset()
            Return True
        End Function

        Friend Function SetPasswordChar(value As Char) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            ' A NUL character is rejected, so the current mask character stays in place.
            If value = ChrW(0) Then Return compositionCanceled
            If _State.PasswordChar = value Then Return compositionCanceled
            _State.PasswordChar = value
            _Undo.BreakMerge()
            _Scroll.Reset()
            Return True
        End Function

        Friend Function SetMaxLength(value As Integer) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            ' Negative limits are clamped, so -5 becomes 0.
            Dim nextMaxLength As Integer = Math.Max(0, value)
            If _State.MaxLength = nextMaxLength Then Return compositionCanceled
            ' The limit is applied as a programmatic undoable change. It counts as changed only if
            ' assigning MaxLength moved State.Version.
            Dim changed As Boolean = _Undo.ExecuteProgrammatic(_State,
                    Function()
                        Dim beforeVersion As Integer = _State.Version
                        _State.MaxLength = nextMaxLength
                        Return beforeVersion <> _State.Version
                    End Function)
            If changed Then _Scroll.Reset()
            Return If(changed, True, compositionCanceled)
        End Function

        Friend Function Clear() As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            ' Clearing text that is already empty adds no undo entry.
            If _State.Text.Length = 0 Then Return compositionCanceled
            Dim changed As Boolean = _Undo.ExecuteProgrammatic(_State,
                    Function()
                        Dim beforeVersion As Integer = _State.Version
                        _State.ClearAll()
                        Return beforeVersion <> _State.Version
                    End Function)
            If changed Then _Scroll.Reset()
            Return If(changed, True, compositionCanceled)
        End Function

        Friend Function SelectAll() As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            ' The command wrappers below follow this pattern: cancel any composition, run the
            ' command, and return True if the command changed the state. Otherwise they return
            ' whether a composition was canceled.
            If Not RunCommand(New DRAVOLIOTextSelectAllCommand()) Then Return compositionCanceled
            Return True
        End Function

        Friend Function SetSelection(start As Integer, length As Integer) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextSetSelectionCommand(start, length)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function ClearSelection() As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextClearSelectionCommand()) Then Return compositionCanceled
            Return True
        End Function

        Friend Function EndSelectionGesture() As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            ' With no gesture in progress, no command is run at all.
            If _State.SelectionAnchor = -1 Then Return compositionCanceled
            If RunCommand(New DRAVOLIOTextEndSelectionGestureCommand()) Then Return True
            Return compositionCanceled
        End Function

        ''' <summary>
        ''' This neither cancels a composition nor goes through the undo manager or the command
        ''' runner. It reports whether Clamp moved State.Version.
        ''' </summary>
        Friend Function ClampState() As Boolean
            Dim beforeVersion As Integer = _State.Version
            _State.Clamp()
            Return beforeVersion <> _State.Version
        End Function

        Friend Function SetCaret(index As Integer) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextSetCaretCommand(index)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function BeginSelection(index As Integer) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextBeginSelectionCommand(index)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function ExtendSelectionTo(index As Integer) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextExtendSelectionCommand(index)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function SelectWordAt(index As Integer) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextSelectWordCommand(index)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function MoveCaretHorizontal(delta As Integer, extendSelection As Boolean) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextMoveCaretHorizontalCommand(delta, extendSelection)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function MoveCaretToPreviousWord(extendSelection As Boolean) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextMovePreviousWordCommand(extendSelection)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function MoveCaretToNextWord(extendSelection As Boolean) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextMoveNextWordCommand(extendSelection)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function MoveCaretTo(target As Integer, extendSelection As Boolean) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextMoveCaretToCommand(target, extendSelection)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function InsertText(value As String) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            ' Typed text is inserted with the Typing edit kind. Pasted text goes through its own
            ' command instead.
            If Not RunCommand(New DRAVOLIOTextInsertCommand(value, DRAVOLIOTextEditKind.Typing)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function PasteText(value As String) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextPasteCommand(value)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function Backspace(ctrl As Boolean) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextBackspaceCommand(ctrl)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function DeleteForward(ctrl As Boolean) As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextDeleteForwardCommand(ctrl)) Then Return compositionCanceled
            Return True
        End Function

        Friend Function DeleteSelection() As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            If Not RunCommand(New DRAVOLIOTextDeleteSelectionCommand()) Then Return compositionCanceled
            Return True
        End Function

        ''' <summary>
        ''' This does not cancel a composition itself; the wrappers above do that before calling it.
        ''' Version and text are captured first so the command's effect can be compared against them
        ''' afterwards.
        ''' </summary>
        Friend Function RunCommand(command As IMASTextInputCommand) As Boolean
            Dim beforeVersion As Integer = _State.Version
            Dim beforeText As String = _State.Text
            Dim changed As Boolean = _Commands.Run(_State, _Editor, _Nav, command)
            ValidateControllerCommandResult(command, beforeVersion, beforeText, changed)
            Return changed
        End Function

        ''' <summary>
        ''' Calls to this method are kept only in builds that define DEBUG.
        ''' </summary>
        <Conditional("DEBUG")>
        Private Sub ValidateControllerCommandResult(command As IMASTextInputCommand,
                                                    beforeVersion As Integer,
                                                    beforeText As String,
                                                    changed As Boolean)
            If command Is Nothing Then Return
            Dim textChanged As Boolean = Not String.Equals(beforeText, _State.Text, StringComparison.Ordinal)

            If command.AffectsText Then
                Return
            End If
        End Sub

        Friend Function Undo() As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            Dim changed As Boolean = _Undo.Undo(_State)
            ' The scroll is reset only when the undo actually changed the state. Redo below
            ' follows the same order.
            If changed Then _Scroll.Reset()
            If Not changed Then Return compositionCanceled
            Return True
        End Function

        Friend Function Redo() As Boolean
            Dim compositionCanceled As Boolean = CancelCompositionForExternalOperation()
            Dim changed As Boolean = _Undo.Redo(_State)
            If changed Then _Scroll.Reset()
            If Not changed Then Return compositionCanceled
            Return True
        End Function

        ''' <summary>
        ''' This empties only the undo history. The text, caret and composition stay as they are.
        ''' </summary>
        Friend Sub ClearHistory()
            _Undo.Clear()
        End Sub

        Friend Function BeginComposition(Optional value As String = "", Optional selectionStart As Integer = 0, Optional selectionLength As Integer = 0) As Boolean
            ' Composition steps break undo merging but leave the text alone. The composing string
            ' stays in the composition state until it is committed.
            _Undo.BreakMerge()
            Return _Composition.BeginComposition(value, selectionStart, selectionLength)
        End Function

        Friend Function UpdateComposition(value As String, selectionStart As Integer, selectionLength As Integer) As Boolean
            _Undo.BreakMerge()
            Return _Composition.UpdateComposition(value, selectionStart, selectionLength)
        End Function

        Friend Function CancelComposition() As Boolean
            _Undo.BreakMerge()
            Return _Composition.CancelComposition()
        End Function

        Friend Function CommitComposition(Optional committedText As String = Nothing) As Boolean
            ' The commit text is taken first, then the session is ended, and only then is the text
            ' inserted. InsertText would otherwise cancel a still-active session on its own.
            Dim commitValue As String = _Composition.TakeCommitText(committedText)
            Dim hadCompositionSession As Boolean = _Composition.IsActive
            If hadCompositionSession Then _Composition.CancelComposition()
            _Undo.BreakMerge()
            ' An empty commit inserts nothing and reports whether a session existed. So committing
            ' an empty active composition still returns True.
            If String.IsNullOrEmpty(commitValue) Then Return hadCompositionSession
            ' The result is that of InsertText: True if the text changed or if a composition was
            ' canceled there.
            Return InsertText(commitValue)
        End Function

        Friend Function ProcessComposition(command As DRAVOLIOTextCompositionCommand) As Boolean
            ' A missing command, or an action not listed below, returns False without touching any
            ' state.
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
            End Select

            Return False
        End Function

        Friend Sub ResetScroll()
            _Scroll.Reset()
        End Sub

        ''' <summary>
        ''' The caret index comes from the current state. The display text is supplied by the
        ''' caller, so it may differ from State.Text, for example when it is masked.
        ''' </summary>
        Friend Function EnsureCaretVisible(layoutEngine As DRAVOLIOTextInputLayoutEngine,
                                           contentR As SkiaSharp.SKRect,
                                           paint As SkiaSharp.SKPaint,
                                           isRtl As Boolean,
                                           displayText As String,
                                           Optional crispRendering As Boolean = True) As Boolean
            Return _Scroll.EnsureCaretVisible(layoutEngine, contentR, paint, _State.CaretIndex, isRtl, displayText, crispRendering)
        End Function

        Friend Function EnsureScrollInRange(layoutEngine As DRAVOLIOTextInputLayoutEngine,
                                            contentR As SkiaSharp.SKRect,
                                            paint As SkiaSharp.SKPaint,
                                            isRtl As Boolean,
                                            displayText As String) As Boolean
            ' Unlike EnsureCaretVisible, this passes no caret index. The scroll engine only keeps
            ' the offset within range for the given text and area.
            Return _Scroll.EnsureInRange(layoutEngine, contentR, paint, isRtl, displayText)
        End Function

    End Class

End Namespace
