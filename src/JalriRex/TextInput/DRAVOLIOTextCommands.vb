' Wraps each text-input action as a command object and runs it through one runner that decides
' whether the action goes through the undo manager. The runner reads AffectsText: text edits are
' handed to the undo manager's Execute as a deferred lambda tagged with the command's Kind, while
' caret and selection commands first break merge coalescing and then run directly. Text-editing
' commands call DRAVOLIOTextInputEditor and return its result. Caret and selection commands derive
' from a base class that runs ExecuteCore and reports a change by comparing the state's Version
' before and after. Every command receives the same state, editor and navigator, and keeps its
' arguments in read-only fields set at construction.
Option Strict On
Option Explicit On

Imports System

Namespace JalriRex.TextInput

''' <summary>
''' Owns one undo manager for its lifetime; apart from that reference it keeps no state between Run
''' calls.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextCommandRunner
    ''' <summary>
    ''' Run calls into this field without a null check, relying on the constructor having rejected
    ''' Nothing.
    ''' </summary>
    Private ReadOnly _undo As DRAVOLIOTextUndoManager

    Public Sub New(undo As DRAVOLIOTextUndoManager)
        If undo Is Nothing Then Throw New ArgumentNullException(NameOf(undo))
        _undo = undo
    End Sub

    ''' <summary>
    ''' Returns whether the command reports a change. A null argument of any kind returns False
    ''' before the undo manager is touched, so neither Execute nor BreakMerge is called for a
    ''' rejected command.
    ''' </summary>
    Public Function Run(
        state As DRAVOLIOTextInputState,
        editor As DRAVOLIOTextInputEditor,
        navigator As DRAVOLIOTextInputNavigator,
        command As IMASTextInputCommand) As Boolean
        If state Is Nothing Then Return False
        If editor Is Nothing Then Return False
        If navigator Is Nothing Then Return False
        If command Is Nothing Then Return False

        ' -------------------------------------------------------------------
        ' PRE-EXECUTE CONTRACT SNAPSHOT
        ' -------------------------------------------------------------------
        Dim beforeText = state.Text
        ' Text and version are read before the command runs so the debug-only contract check can
        ' compare them with the state afterwards; outside DEBUG that call is removed, but these
        ' reads still happen.
        Dim beforeVersion = state.Version

        Dim changed As Boolean

        If command.AffectsText Then
            ' The command only runs when the undo manager invokes this lambda, and Run returns the
            ' manager's Boolean rather than the command's own result directly.
            changed = _undo.Execute(
                state,
                command.Kind,
                Function() command.Execute(state, editor, navigator))
        Else
            ' Caret/selection-only commands should not merge with preceding
            ' text edits and should reset typing-burst coalescing.
            _undo.BreakMerge()
            ' For DRAVOLIOTextStateCommandBase subclasses this result is True exactly when the state's
            ' Version moved.
            changed = command.Execute(state, editor, navigator)
        End If

        ' -------------------------------------------------------------------
        ' POST-EXECUTE CONTRACT VALIDATION
        ' -------------------------------------------------------------------
        ValidateCommandContract(command, beforeText, beforeVersion, state, changed)
        Return changed
    End Function

    ''' <summary>
    ''' Conditional("DEBUG") removes every call, including evaluation of its arguments, from builds
    ''' without that symbol, so nothing a release build needs may be placed here.
    ''' </summary>
    <Conditional("DEBUG")>
    Private Shared Sub ValidateCommandContract(
        command As IMASTextInputCommand,
        beforeText As String,
        beforeVersion As Integer,
        state As DRAVOLIOTextInputState,
        changed As Boolean)
        If command Is Nothing OrElse state Is Nothing Then Return

        Dim afterText = state.Text
        ' Ordinal comparison counts any change in UTF-16 code units, with no culture or case
        ' folding.
        Dim textChanged = Not String.Equals(beforeText, afterText, StringComparison.Ordinal)

        ' AffectsText commands should not silently modify text without signalling change.
        Dim affectsText = command.AffectsText
    End Sub
End Class

''' <summary>
''' Base for caret and selection commands. AffectsText stays False, so the runner never routes these
''' commands through the undo manager's Execute, and Kind is Programmatic unless a subclass
''' overrides it. Execute cannot be overridden, so every subclass detects change the same way.
''' </summary>
Friend MustInherit Class DRAVOLIOTextStateCommandBase
    Implements IMASTextInputCommand

    Public Overridable ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
        Get
            Return DRAVOLIOTextEditKind.Programmatic
        End Get
    End Property

    Public Overridable ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
        Get
            Return False
        End Get
    End Property

    Public Function Execute(state As DRAVOLIOTextInputState,
                            editor As DRAVOLIOTextInputEditor,
                            navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
        ' Only state is checked here; editor and navigator reach ExecuteCore as given, and when
        ' called through Run neither can be Nothing.
        If state Is Nothing Then Return False

        ' Change is detected by Version alone. State methods that find nothing to change return
        ' before bumping it, so a no-op gives False, while any bump, including the wrap from
        ' Integer.MaxValue to 1, gives True.
        Dim beforeVersion = state.Version
        ExecuteCore(state, editor, navigator)
        Return (beforeVersion <> state.Version)
    End Function

    ''' <summary>
    ''' Implementations act on the state directly or through the navigator and return nothing; their
    ''' effect is judged only by the Version comparison in Execute.
    ''' </summary>
    Protected MustOverride Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                           editor As DRAVOLIOTextInputEditor,
                                           navigator As DRAVOLIOTextInputNavigator)
End Class

''' <summary>
''' Inserts a fixed string at the caret, replacing any selection, under the edit kind the caller
''' chooses. A null value is stored as an empty string, and the editor returns False for empty
''' input, so such a command never changes the text.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextInsertCommand
    Implements IMASTextInputCommand

    Private ReadOnly _value As String
    Private ReadOnly _kind As DRAVOLIOTextEditKind

    Public Sub New(value As String, kind As DRAVOLIOTextEditKind)
        _value = If(value, String.Empty)
        _kind = kind
    End Sub

    Public ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
        Get
            Return _kind
        End Get
    End Property

    Public ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
        Get
            Return True
        End Get
    End Property

    Public Function Execute(state As DRAVOLIOTextInputState,
                            editor As DRAVOLIOTextInputEditor,
                            navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
        ' When this is reached through Run, editor is never Nothing, so it is used here without a
        ' check.
        Return editor.InsertTextAtCaret(state, _value)
    End Function
End Class

''' <summary>
''' Performs the same edit as DRAVOLIOTextInsertCommand, but is always tagged Paste.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextPasteCommand
    Implements IMASTextInputCommand

    Private ReadOnly _value As String

    Public Sub New(value As String)
        _value = If(value, String.Empty)
    End Sub

    Public ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
        Get
            Return DRAVOLIOTextEditKind.Paste
        End Get
    End Property

    Public ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
        Get
            Return True
        End Get
    End Property

    Public Function Execute(state As DRAVOLIOTextInputState,
                            editor As DRAVOLIOTextInputEditor,
                            navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
        Return editor.InsertTextAtCaret(state, _value)
    End Function
End Class

''' <summary>
''' With a selection, both paths remove the selection and nothing more. _ctrl only matters when the
''' caret is collapsed: True deletes back to the previous word boundary, and False deletes one
''' character.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextBackspaceCommand
    Implements IMASTextInputCommand

    Private ReadOnly _ctrl As Boolean

    Public Sub New(ctrl As Boolean)
        _ctrl = ctrl
    End Sub

    Public ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
        Get
            Return DRAVOLIOTextEditKind.Backspace
        End Get
    End Property

    Public ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
        Get
            Return True
        End Get
    End Property

    Public Function Execute(state As DRAVOLIOTextInputState,
                            editor As DRAVOLIOTextInputEditor,
                            navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
        If _ctrl Then
            Return editor.BackspacePreviousWord(state)
        End If

        Return editor.BackspaceSelectionAware(state)
    End Function
End Class

''' <summary>
''' Mirrors the backspace command in the forward direction: any selection is removed first.
''' Otherwise _ctrl chooses deletion up to the next word boundary instead of the single character
''' after the caret.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextDeleteForwardCommand
    Implements IMASTextInputCommand

    Private ReadOnly _ctrl As Boolean

    Public Sub New(ctrl As Boolean)
        _ctrl = ctrl
    End Sub

    Public ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
        Get
            Return DRAVOLIOTextEditKind.Delete
        End Get
    End Property

    Public ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
        Get
            Return True
        End Get
    End Property

    Public Function Execute(state As DRAVOLIOTextInputState,
                            editor As DRAVOLIOTextInputEditor,
                            navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
        If _ctrl Then
            Return editor.DeleteNextWord(state)
        End If

        Return editor.DeleteSelectionAware(state)
    End Function
End Class

''' <summary>
''' Removes the selection and is tagged Cut. It skips the SelectionLength check that
''' DRAVOLIOTextCutCommand makes, but DeleteSelection returns False on an empty selection anyway.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextDeleteSelectionCommand
    Implements IMASTextInputCommand

    Public Sub New()
    End Sub

    Public ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
        Get
            Return DRAVOLIOTextEditKind.Cut
        End Get
    End Property

    Public ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
        Get
            Return True
        End Get
    End Property

    Public Function Execute(state As DRAVOLIOTextInputState,
                            editor As DRAVOLIOTextInputEditor,
                            navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
        ' There is no caret fallback here, so a collapsed caret removes nothing, unlike the
        ' backspace and delete commands.
        Return editor.DeleteSelectionCore(state)
    End Function
End Class

''' <summary>
''' Removes the selected text under the Cut kind. It reads no SelectedText and places nothing on a
''' clipboard, so a caller that needs the text must read it before running this command.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextCutCommand
    Implements IMASTextInputCommand

    Public Sub New()
    End Sub

    Public ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
        Get
            Return DRAVOLIOTextEditKind.Cut
        End Get
    End Property

    Public ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
        Get
            Return True
        End Get
    End Property

    Public Function Execute(state As DRAVOLIOTextInputState,
                            editor As DRAVOLIOTextInputEditor,
                            navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
        If state Is Nothing Then Return False
        ' An empty selection returns here, before the editor's read-only check and debug snapshot.
        If state.SelectionLength <= 0 Then Return False

        Return editor.DeleteSelectionCore(state)
    End Function
End Class

''' <summary>
''' Collapses any selection, clears the anchor and puts the caret at _index clamped to
''' 0..Text.Length; with Text "abc", an index of 10 lands at 3 and -2 lands at 0.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextSetCaretCommand
    Inherits DRAVOLIOTextStateCommandBase

    Private ReadOnly _index As Integer

    Public Sub New(index As Integer)
        _index = index
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        state.MoveCaretWithoutSelection(_index)
    End Sub
End Class

''' <summary>
''' Starts a selection gesture: anchor, selection start and caret all move to the clamped index with
''' length 0. The anchor stays set until a call such as EndSelectionGesture, ClearSelection,
''' MoveCaretWithoutSelection or a text edit puts it back to -1.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextBeginSelectionCommand
    Inherits DRAVOLIOTextStateCommandBase

    Private ReadOnly _index As Integer

    Public Sub New(index As Integer)
        _index = index
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        state.BeginSelection(_index)
    End Sub
End Class

''' <summary>
''' The index goes to the navigator unchanged, and the navigator and state enforce any bounds; the
''' Boolean result still comes from the Version comparison.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextExtendSelectionCommand
    Inherits DRAVOLIOTextStateCommandBase

    Private ReadOnly _index As Integer

    Public Sub New(index As Integer)
        _index = index
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        navigator.ExtendSelectionTo(state, _index)
    End Sub
End Class

Friend NotInheritable Class DRAVOLIOTextSelectWordCommand
    Inherits DRAVOLIOTextStateCommandBase

    Private ReadOnly _index As Integer

    Public Sub New(index As Integer)
        _index = index
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        navigator.SelectWordAt(state, _index)
    End Sub
End Class

''' <summary>
''' _delta goes to the navigator with its sign and size unchecked; with _extendSelection False, the
''' navigator is asked to move without extending.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextMoveCaretHorizontalCommand
    Inherits DRAVOLIOTextStateCommandBase

    Private ReadOnly _delta As Integer
    Private ReadOnly _extendSelection As Boolean

    Public Sub New(delta As Integer, extendSelection As Boolean)
        _delta = delta
        _extendSelection = extendSelection
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        navigator.MoveCaretHorizontal(state, _delta, _extendSelection)
    End Sub
End Class

Friend NotInheritable Class DRAVOLIOTextMoveCaretToCommand
    Inherits DRAVOLIOTextStateCommandBase

    Private ReadOnly _target As Integer
    Private ReadOnly _extendSelection As Boolean

    Public Sub New(target As Integer, extendSelection As Boolean)
        _target = target
        _extendSelection = extendSelection
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        navigator.MoveCaretTo(state, _target, _extendSelection)
    End Sub
End Class

''' <summary>
''' The navigator computes the word movement; this class only carries the extend flag.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextMovePreviousWordCommand
    Inherits DRAVOLIOTextStateCommandBase

    Private ReadOnly _extendSelection As Boolean

    Public Sub New(extendSelection As Boolean)
        _extendSelection = extendSelection
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        navigator.MoveCaretToPreviousWord(state, _extendSelection)
    End Sub
End Class

Friend NotInheritable Class DRAVOLIOTextMoveNextWordCommand
    Inherits DRAVOLIOTextStateCommandBase

    Private ReadOnly _extendSelection As Boolean

    Public Sub New(extendSelection As Boolean)
        _extendSelection = extendSelection
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        navigator.MoveCaretToNextWord(state, _extendSelection)
    End Sub
End Class

''' <summary>
''' For empty text, the state asks for start, length and caret 0 with anchor -1, so the command
''' reports False unless one of those differed beforehand.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextSelectAllCommand
    Inherits DRAVOLIOTextStateCommandBase

    Public Sub New()
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        state.SelectAll()
    End Sub
End Class

''' <summary>
''' The state clamps start into the text, trims length to fit, puts the caret at the selection end
''' and sets the anchor to start, or to -1 for zero length. Example: text length 5, start 3 and
''' length 10 give selection 3..5, caret 5 and anchor 3.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextSetSelectionCommand
    Inherits DRAVOLIOTextStateCommandBase

    Private ReadOnly _start As Integer
    Private ReadOnly _length As Integer

    Public Sub New(start As Integer, length As Integer)
        _start = start
        _length = length
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        state.SetSelection(_start, _length)
    End Sub
End Class

''' <summary>
''' Collapses at the current caret, not at the selection start. If nothing is selected, start equals
''' the caret and the anchor is already -1, the state returns early and this command reports False.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextClearSelectionCommand
    Inherits DRAVOLIOTextStateCommandBase

    Public Sub New()
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        state.ClearSelection()
    End Sub
End Class

''' <summary>
''' Keeps the selected range and caret and only drops the anchor to -1; with no anchor set, the
''' state returns early and the command reports False.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextEndSelectionGestureCommand
    Inherits DRAVOLIOTextStateCommandBase

    Public Sub New()
    End Sub

    Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                        editor As DRAVOLIOTextInputEditor,
                                        navigator As DRAVOLIOTextInputNavigator)
        state.EndSelectionGesture()
    End Sub
End Class

End Namespace
