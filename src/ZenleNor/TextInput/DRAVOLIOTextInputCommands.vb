Namespace ZenleNor.TextInput
    ' ─── Abstract base for non-text state mutation commands ──────────────────
    Friend MustInherit Class DRAVOLIOTextStateCommandBase
        Implements IMASTextInputCommand

        ''' <summary>
        ''' Base for caret and selection commands. Kind is Programmatic and AffectsText is False, so
        ''' the runner keeps them out of undo.
        ''' </summary>
        Protected MustOverride Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                               editor As DRAVOLIOTextInputEditor,
                                               navigator As DRAVOLIOTextInputNavigator)

        ''' <summary>
        ''' Overridable so a derived command could report another kind, but none of the state
        ''' commands in this file override it, so each of them reports Programmatic.
        ''' </summary>
        Public Overridable ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
            Get
                Return DRAVOLIOTextEditKind.Programmatic
            End Get
        End Property

        ''' <summary>
        ''' None of the derived state commands override this, so every one of them reports False
        ''' here.
        ''' </summary>
        Public Overridable ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The Boolean returned is the command's "did anything change" flag. For state commands it
        ''' comes only from comparing Version before and after ExecuteCore, never from the editor or
        ''' navigator.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState,
                                editor As DRAVOLIOTextInputEditor,
                                navigator As DRAVOLIOTextInputNavigator) As Boolean _
            Implements IMASTextInputCommand.Execute
            ' Only state is checked here. Editor and navigator are checked by the runner before
            ' Execute is reached.
            If state Is Nothing Then Return False
            ' A change is detected by Version alone, so ExecuteCore needs no result. Wrapping from
            ' MaxValue to 1 still differs from the prior value.
            Dim beforeVersion As Integer = state.Version
            ' ExecuteCore is only reached with a non-null state. Editor and navigator are passed
            ' through untouched, and each subclass uses at most one of them.
            ExecuteCore(state, editor, navigator)
            ' For example, Version 7 before and 8 after returns True, while 7 before and 7 after
            ' returns False. A move that lands where the caret already was counts as a change only
            ' if the state still bumps Version.
            Return beforeVersion <> state.Version
        End Function
    End Class

    ' ─── Text edits ───────────────────────────────────────────────────────────
    Friend NotInheritable Class DRAVOLIOTextInsertCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' Never Nothing after construction, because the constructor turns Nothing into an empty
        ''' string. An empty string still reaches InsertTextAtCaret, and the editor's result decides
        ''' whether anything changed.
        ''' </summary>
        Private ReadOnly _value As String
        ''' <summary>
        ''' Stored exactly as passed, with no check. Whatever kind the caller chose is what the undo
        ''' runner sees.
        ''' </summary>
        Private ReadOnly _kind As DRAVOLIOTextEditKind

        ''' <summary>
        ''' The caller picks the Kind, so the same insertion can be recorded under different undo
        ''' kinds.
        ''' </summary>
        Friend Sub New(value As String, kind As DRAVOLIOTextEditKind)
            ' Normalising here means Execute can hand _value to the editor without its own null
            ' check.
            _value = If(value, String.Empty)
            _kind = kind
        End Sub

        ''' <summary>
        ''' Unlike the paste command, the kind here is not fixed and comes straight from the
        ''' constructor argument.
        ''' </summary>
        Public ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
            Get
                Return _kind
            End Get
        End Property

        ''' <summary>
        ''' True on every text-edit command in this file. It is the flag that separates them from
        ''' the state commands, which report False.
        ''' </summary>
        Public ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
            Get
                Return True
            End Get
        End Property

        Friend Function Execute(state As DRAVOLIOTextInputState,
                                editor As DRAVOLIOTextInputEditor,
                                navigator As DRAVOLIOTextInputNavigator) As Boolean _
            Implements IMASTextInputCommand.Execute
            ' No null check on state or editor is made here, unlike the base class. The editor's
            ' Boolean is returned unchanged as this command's change flag.
            Return editor.InsertTextAtCaret(state, _value)
        End Function
    End Class

    ''' <summary>
    ''' Runs the same editor call as the insert command; only the reported Kind Paste differs.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextPasteCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' Like the insert command's value, this is never Nothing once constructed.
        ''' </summary>
        Private ReadOnly _value As String

        Friend Sub New(value As String)
            ' Nothing becomes an empty string, so a paste of nothing still reaches the editor.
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

        Friend Function Execute(state As DRAVOLIOTextInputState,
                                editor As DRAVOLIOTextInputEditor,
                                navigator As DRAVOLIOTextInputNavigator) As Boolean _
            Implements IMASTextInputCommand.Execute
            ' Identical to the insert command's call. Undo grouping can differ only because Kind
            ' is fixed to Paste here.
            Return editor.InsertTextAtCaret(state, _value)
        End Function
    End Class

    ''' <summary>
    ''' Ctrl chooses word-wise deletion at execution time, not at construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextBackspaceCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' Captured once when the command is built, then read each time Execute runs to pick the
        ''' deletion path.
        ''' </summary>
        Private ReadOnly _ctrl As Boolean

        Friend Sub New(ctrl As Boolean)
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

        Friend Function Execute(state As DRAVOLIOTextInputState,
                                editor As DRAVOLIOTextInputEditor,
                                navigator As DRAVOLIOTextInputNavigator) As Boolean _
            Implements IMASTextInputCommand.Execute
            ' When the flag is True, only the word-wise method runs. The selection-aware path is
            ' reached only when the flag is False.
            If _ctrl Then Return editor.BackspacePreviousWord(state)
            Return editor.BackspaceSelectionAware(state)
        End Function
    End Class

    ''' <summary>
    ''' Mirrors the backspace command in the forward direction: the same flag-driven choice between
    ''' a word-wise call and a selection-aware call, reported as Kind Delete.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextDeleteForwardCommand
        Implements IMASTextInputCommand

        Private ReadOnly _ctrl As Boolean

        Friend Sub New(ctrl As Boolean)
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

        Friend Function Execute(state As DRAVOLIOTextInputState,
                                editor As DRAVOLIOTextInputEditor,
                                navigator As DRAVOLIOTextInputNavigator) As Boolean _
            Implements IMASTextInputCommand.Execute
            ' As in backspace, a True flag skips the selection-aware method entirely.
            If _ctrl Then Return editor.DeleteNextWord(state)
            Return editor.DeleteSelectionAware(state)
        End Function
    End Class

    ''' <summary>
    ''' Reports Kind Cut, like the cut command. It differs only in calling the editor even when
    ''' nothing is selected. Neither command touches the clipboard.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextDeleteSelectionCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' Sharing Kind Cut with the cut command means the runner cannot tell the two apart by Kind
        ''' alone.
        ''' </summary>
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

        Friend Function Execute(state As DRAVOLIOTextInputState,
                                editor As DRAVOLIOTextInputEditor,
                                navigator As DRAVOLIOTextInputNavigator) As Boolean _
            Implements IMASTextInputCommand.Execute
            ' There is no SelectionLength guard here. What happens on an empty selection, and the
            ' Boolean reported for it, are left to DeleteSelectionCore.
            Return editor.DeleteSelectionCore(state)
        End Function
    End Class

    ''' <summary>
    ''' Calls the same editor method as the delete-selection command, but only after its own guard
    ''' on state and selection length.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCutCommand
        Implements IMASTextInputCommand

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

        Friend Function Execute(state As DRAVOLIOTextInputState,
                                editor As DRAVOLIOTextInputEditor,
                                navigator As DRAVOLIOTextInputNavigator) As Boolean _
            Implements IMASTextInputCommand.Execute
            ' An empty selection returns False without reaching the editor.
            If state Is Nothing OrElse state.SelectionLength <= 0 Then Return False
            ' Reached only with a non-null state and a SelectionLength of at least 1. A length of
            ' 0 or below has already returned False.
            Return editor.DeleteSelectionCore(state)
        End Function
    End Class

    ' ─── Selection & caret non-text commands ─────────────────────────────────
    Friend NotInheritable Class DRAVOLIOTextSetCaretCommand
        Inherits DRAVOLIOTextStateCommandBase

        ''' <summary>
        ''' Kept exactly as given. Clamping happens in the state, not here.
        ''' </summary>
        Private ReadOnly _index As Integer

        Friend Sub New(index As Integer)
            _index = index
        End Sub

        Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                             editor As DRAVOLIOTextInputEditor,
                                             navigator As DRAVOLIOTextInputNavigator)
            ' Collapses any selection and clears the anchor. The index is clamped by the state.
            state.MoveCaretWithoutSelection(_index)
        End Sub
    End Class

    ''' <summary>
    ''' Pairs with the extend command: this sets the point that later extends are measured from.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextBeginSelectionCommand
        Inherits DRAVOLIOTextStateCommandBase

        Private ReadOnly _index As Integer

        Friend Sub New(index As Integer)
            _index = index
        End Sub

        ''' <summary>
        ''' Because the selection starts empty, this may leave Version unchanged if the caret was
        ''' already there with no selection. In that case Execute reports no change.
        ''' </summary>
        Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                             editor As DRAVOLIOTextInputEditor,
                                             navigator As DRAVOLIOTextInputNavigator)
            ' Places the anchor at the index with an empty selection, for a later extend to
            ' measure from.
            state.BeginSelection(_index)
        End Sub
    End Class

    ''' <summary>
    ''' Moves the caret end of a selection to the index through the navigator. The anchor is
    ''' expected to come from an earlier begin-selection or an existing selection.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextExtendSelectionCommand
        Inherits DRAVOLIOTextStateCommandBase

        Private ReadOnly _index As Integer

        Friend Sub New(index As Integer)
            _index = index
        End Sub

        Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                             editor As DRAVOLIOTextInputEditor,
                                             navigator As DRAVOLIOTextInputNavigator)
            ' All bounds handling for the index is up to the navigator. This command only forwards
            ' the value, and its result comes from the Version comparison in the base class.
            navigator.ExtendSelectionTo(state, _index)
        End Sub
    End Class

    ''' <summary>
    ''' Word selection goes through the navigator, so the word boundaries used are the navigator's,
    ''' not the editor's.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextSelectWordCommand
        Inherits DRAVOLIOTextStateCommandBase

        Private ReadOnly _index As Integer

        Friend Sub New(index As Integer)
            _index = index
        End Sub

        Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                             editor As DRAVOLIOTextInputEditor,
                                             navigator As DRAVOLIOTextInputNavigator)
            ' Any change the navigator makes is visible to the runner only through the state's
            ' Version, because Execute ignores everything else.
            navigator.SelectWordAt(state, _index)
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOTextMoveCaretHorizontalCommand
        Inherits DRAVOLIOTextStateCommandBase

        ''' <summary>
        ''' Passed unchanged to the navigator, so any clamping at the start or end of the text
        ''' happens there.
        ''' </summary>
        Private ReadOnly _delta As Integer
        Private ReadOnly _extendSelection As Boolean

        ''' <summary>
        ''' Both values are fixed for the life of the command. The same instance therefore repeats
        ''' the same step each time it runs.
        ''' </summary>
        Friend Sub New(delta As Integer, extendSelection As Boolean)
            _delta = delta
            _extendSelection = extendSelection
        End Sub

        Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                             editor As DRAVOLIOTextInputEditor,
                                             navigator As DRAVOLIOTextInputNavigator)
            ' Delta is in character steps; extendSelection keeps the anchor and grows the
            ' selection instead of collapsing it.
            navigator.MoveCaretHorizontal(state, _delta, _extendSelection)
        End Sub
    End Class

    ''' <summary>
    ''' Unlike the set-caret command, this goes through the navigator and can keep the anchor to
    ''' grow a selection instead of always collapsing it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMoveCaretToCommand
        Inherits DRAVOLIOTextStateCommandBase

        Private ReadOnly _target As Integer
        Private ReadOnly _extendSelection As Boolean

        Friend Sub New(target As Integer, extendSelection As Boolean)
            _target = target
            _extendSelection = extendSelection
        End Sub

        Protected Overrides Sub ExecuteCore(state As DRAVOLIOTextInputState,
                                             editor As DRAVOLIOTextInputEditor,
                                             navigator As DRAVOLIOTextInputNavigator)
            ' Each flag value gives a different result. With extendSelection False this behaves
            ' like a plain caret move; with True the selection runs from the existing anchor to
            ' the target.
            navigator.MoveCaretTo(state, _target, _extendSelection)
        End Sub
    End Class

End Namespace
