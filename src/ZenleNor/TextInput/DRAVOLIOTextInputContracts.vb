' Text input contracts. A command's Execute receives the state, editor and navigator together and
' returns a Boolean. A highlighter returns spans for a whole string. Enums cover composition
' steps, edit kinds, pipeline results, shortcuts and validation.
Namespace ZenleNor.TextInput

    Friend Interface IMASTextInputCommand
        ReadOnly Property Kind As DRAVOLIOTextEditKind
        ReadOnly Property AffectsText As Boolean
        Function Execute(ByVal state As DRAVOLIOTextInputState, ByVal editor As DRAVOLIOTextInputEditor, ByVal navigator As DRAVOLIOTextInputNavigator) As Boolean
    End Interface

    Friend Interface IMASTextSyntaxHighlighter
        Function GetSpans(ByVal text As String) As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan)
    End Interface

    Friend Enum DRAVOLIOTextCompositionAction
        None = 0
        Begin = 1
        Update = 2
        Commit = 3
        Cancel = 4
    End Enum

    ''' <summary>
    ''' Typing is 0, so an unset edit kind reads as Typing; SelectionOnly is the kind named for
    ''' selection alone.
    ''' </summary>
    Friend Enum DRAVOLIOTextEditKind
        Typing = 0
        Paste = 1
        Cut = 2
        Delete = 3
        Backspace = 4
        Programmatic = 5
        SelectionOnly = 6
    End Enum

    Friend Enum DRAVOLIOTextInputPipelineResultKind
        None = 0
        Consumed = 1
        CaretChanged = 2
        TextChanged = 3
        VisualChanged = 4
    End Enum

    Friend Enum DRAVOLIOTextShortcutAction
        None = 0
        Copy = 1
        Cut = 2
        Paste = 3
        Undo = 4
        Redo = 5
        SelectAll = 6
        MovePreviousWord = 7
        MoveNextWord = 8
        MoveVisualLeft = 9
        MoveVisualRight = 10
        Home = 11
        ''' <summary>
        ''' Named EndKey because End is a reserved word in Visual Basic.
        ''' </summary>
        EndKey = 12
        Backspace = 13
        DeleteForward = 14
    End Enum

    ''' <summary>
    ''' The only Public type in this file. Error is bracketed because it is a reserved word.
    ''' </summary>
    Public Enum DRAVOLIOTextValidationState
        None = 0
        Information = 1
        Success = 2
        Warning = 3
        [Error] = 4
    End Enum

End Namespace
