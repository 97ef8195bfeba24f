' Holds the inline rename state and the commands that start a rename session, route input to it,
' commit it and end it. Only one session exists at a time. Starting a new session cancels the
' previous one, and every exit goes through the private CancelInlineRename overload, which resets
' all rename fields. Commit raises InlineRenameCommitted so the host can veto the change, and the
' item text is written only when the host does not cancel.
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Theming

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Inline Rename State "

    Private _inlineRenameActive As Boolean
    ''' <summary>
    ''' -1 outside a session. The public InlineRenameIndex also reports -1 whenever no session is
    ''' active.
    ''' </summary>
    Private _inlineRenameIndex As Integer = -1
    Private _inlineRenameOriginalText As String = String.Empty
    Private _inlineRenameText As String = String.Empty
    Private _inlineRenameCaretIndex As Integer
    ''' <summary>
    ''' -1 means no selection and is always paired with length 0; see HasInlineRenameSelection.
    ''' </summary>
    Private _inlineRenameSelectionStart As Integer = -1
    Private _inlineRenameSelectionLength As Integer
    ''' <summary>
    ''' Cached by the draw pass and read by the mouse hit test. It stays empty until the editor has
    ''' been drawn once.
    ''' </summary>
    Private _inlineRenameEditorRectPx As SKRect = SKRect.Empty
    ''' <summary>
    ''' A non-empty value turns the border to the error color. Any edit or caret move clears it.
    ''' </summary>
    Private _inlineRenameLastErrorText As String = String.Empty

    Public Event InlineRenameCommitted As EventHandler(Of DRAVOLIOListViewInlineRenameCommittedEventArgs)

    Public ReadOnly Property IsInlineRenameActive As Boolean
        Get
            Return _inlineRenameActive
        End Get
    End Property

    Public ReadOnly Property InlineRenameIndex As Integer
        Get
            If Not _inlineRenameActive Then
                Return -1
            End If

            Return _inlineRenameIndex
        End Get
    End Property

#End Region

#Region " Inline Rename Commands "

    Public Function BeginInlineRename(item As DRAVOLIOListViewItem, Optional selectNameWithoutExtension As Boolean = True) As Boolean
        If item Is Nothing Then
            Return False
        End If

        ' An item that is not in the list resolves to -1, which the index overload rejects.
        Return BeginInlineRename(IndexOfItem(item), selectNameWithoutExtension)
    End Function

    ''' <summary>
    ''' Group headers and unselectable items cannot be renamed. The item also becomes the single
    ''' selection, and SelectedIndexChanged is raised only if that changed anything. The item is
    ''' then scrolled into view before focus is requested.
    ''' </summary>
    Public Function BeginInlineRename(itemIndex As Integer, Optional selectNameWithoutExtension As Boolean = True) As Boolean
        If itemIndex < 0 OrElse itemIndex >= _items.Count Then
            Return False
        End If

        Dim item As DRAVOLIOListViewItem = _items(itemIndex)

        If item Is Nothing Then
            Return False
        End If

        If Not item.IsSelectable Then
            Return False
        End If

        If item.IsGroupHeader Then
            Return False
        End If

        ' Ends any earlier session without committing, which discards its pending text.
        CancelInlineRename(False)

        _inlineRenameActive = True
        _inlineRenameIndex = itemIndex
        _inlineRenameOriginalText = If(item.Text, String.Empty)
        _inlineRenameText = _inlineRenameOriginalText
        _inlineRenameCaretIndex = _inlineRenameText.Length
        _inlineRenameLastErrorText = String.Empty
        SelectInlineRenameInitialText(selectNameWithoutExtension)

        If Not _selection.IsSelected(itemIndex) OrElse SelectedIndex <> itemIndex Then
            If SelectSingle(itemIndex) Then
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            End If
        End If

        EnsureSelectedVisible()
        RequestFocus()
        InvalidateVisual()
        Return True
    End Function

    Public Sub CancelInlineRename()
        CancelInlineRename(False)
    End Sub

    ''' <summary>
    ''' Clicks inside the editor are consumed: a left click moves the caret and a right click does
    ''' nothing. A left click outside commits and is consumed even if the commit fails, so it does
    ''' not also select another item. A right click outside cancels and returns False, so the normal
    ''' context-menu path still runs.
    ''' </summary>
    Private Function HandleInlineRenameMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        If Not _inlineRenameActive Then
            Return False
        End If

        If button <> MouseButtons.Left AndAlso button <> MouseButtons.Right Then
            Return False
        End If

        If _inlineRenameEditorRectPx.Width > 1.0F AndAlso _inlineRenameEditorRectPx.Height > 1.0F AndAlso _inlineRenameEditorRectPx.Contains(ptPx.X, ptPx.Y) Then
            If button = MouseButtons.Left Then
                MoveInlineRenameCaretFromPoint(ctx, ptPx)
            End If

            Return True
        End If

        If button = MouseButtons.Left Then
            CommitInlineRename()
            Return True
        End If

        CancelInlineRename(False)
        Return False
    End Function

    ''' <summary>
    ''' Editing keys are consumed here. Any other Ctrl chord falls through to the last return and is
    ''' consumed too, so list shortcuts do not act during a rename. Unhandled plain keys return
    ''' False so character input can still arrive through OnTextInput.
    ''' </summary>
    Private Function HandleInlineRenameKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
        If Not _inlineRenameActive Then
            Return False
        End If

        Dim ctrl As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
        Dim shift As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

        Select Case keyCode
            Case Keys.Enter
                CommitInlineRename()
                Return True
            Case Keys.Escape
                CancelInlineRename(False)
                Return True
            Case Keys.Space
                ReplaceInlineRenameSelection(" ")
                Return True
            Case Keys.A
                If ctrl Then
                    SelectInlineRenameRange(0, _inlineRenameText.Length)
                    InvalidateVisual()
                    Return True
                End If
            Case Keys.C
                If ctrl Then
                    CopyInlineRenameSelectionToClipboard(False)
                    Return True
                End If
            Case Keys.X
                If ctrl Then
                    CopyInlineRenameSelectionToClipboard(True)
                    Return True
                End If
            Case Keys.V
                If ctrl Then
                    PasteInlineRenameTextFromClipboard()
                    Return True
                End If
            Case Keys.Left
                MoveInlineRenameCaret(-1, shift)
                Return True
            Case Keys.Right
                MoveInlineRenameCaret(1, shift)
                Return True
            Case Keys.Home
                SetInlineRenameCaret(0, shift)
                Return True
            Case Keys.End
                SetInlineRenameCaret(_inlineRenameText.Length, shift)
                Return True
            Case Keys.Back
                BackspaceInlineRenameText()
                Return True
            Case Keys.Delete
                DeleteInlineRenameText()
                Return True
        End Select

        Return ctrl
    End Function

    ''' <summary>
    ''' Empty input still counts as handled. Line breaks are stripped so a typed line break cannot
    ''' end up in the name.
    ''' </summary>
    Private Function HandleInlineRenameTextInput(text As String) As Boolean
        If Not _inlineRenameActive Then
            Return False
        End If

        Dim inputText As String = If(text, String.Empty)
        If inputText.Length = 0 Then
            Return True
        End If

        inputText = inputText.
            Replace(vbCr, String.Empty).
            Replace(vbLf, String.Empty)
        If inputText.Length = 0 Then
            Return True
        End If

        ReplaceInlineRenameSelection(inputText)
        Return True
    End Function

    ''' <summary>
    ''' Whitespace is trimmed before validation. A name of only spaces is rejected with an error and
    ''' the whole text is reselected, which keeps the session open. Trimmed text equal to the
    ''' original (ordinal comparison) ends the session without raising the event. If the item
    ''' vanished or became unselectable, the session is dropped. A handler that sets Cancel keeps
    ''' the session open with its own message, or "Rename failed." if it gave none.
    ''' </summary>
    Private Function CommitInlineRename() As Boolean
        If Not _inlineRenameActive Then
            Return False
        End If

        Dim index As Integer = _inlineRenameIndex
        If index < 0 OrElse index >= _items.Count Then
            CancelInlineRename(False)
            Return False
        End If

        Dim item As DRAVOLIOListViewItem = _items(index)
        If item Is Nothing OrElse Not item.IsSelectable Then
            CancelInlineRename(False)
            Return False
        End If

        Dim newText As String = If(_inlineRenameText, String.Empty).Trim()
        If newText.Length = 0 Then
            _inlineRenameLastErrorText = "Name cannot be empty."
            SelectInlineRenameRange(0, _inlineRenameText.Length)
            InvalidateVisual()
            Return False
        End If

        Dim oldText As String = _inlineRenameOriginalText
        If String.Equals(newText, oldText, StringComparison.Ordinal) Then
            CancelInlineRename(False)
            Return True
        End If

        Dim args As New DRAVOLIOListViewInlineRenameCommittedEventArgs(index, item, oldText, newText)
        RaiseEvent InlineRenameCommitted(Me, args)

        If args.Cancel Then
            _inlineRenameLastErrorText = If(args.ErrorMessage, String.Empty)
            If _inlineRenameLastErrorText.Length = 0 Then
                _inlineRenameLastErrorText = "Rename failed."
            End If

            SelectInlineRenameRange(0, _inlineRenameText.Length)
            RequestFocus()
            InvalidateVisual()
            Return False
        End If

        ' The handler may have changed the item list. The text is written only if the same item
        ' instance is still at that index.
        If index >= 0 AndAlso index < _items.Count AndAlso ReferenceEquals(_items(index), item) Then
            item.Text = newText
        End If

        CancelInlineRename(True)
        Return True
    End Function

    ''' <summary>
    ''' Resets every rename field to its idle value and repaints. It does nothing when no session is
    ''' active.
    ''' </summary>
    Private Sub CancelInlineRename(commit As Boolean)
        If Not _inlineRenameActive Then
            Return
        End If

        _inlineRenameActive = False
        _inlineRenameIndex = -1
        _inlineRenameOriginalText = String.Empty
        _inlineRenameText = String.Empty
        _inlineRenameCaretIndex = 0
        _inlineRenameSelectionStart = -1
        _inlineRenameSelectionLength = 0
        _inlineRenameEditorRectPx = SKRect.Empty
        _inlineRenameLastErrorText = String.Empty
        InvalidateVisual()
    End Sub

#End Region

End Class

End Namespace
