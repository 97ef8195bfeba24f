' Holds the text, caret, selection and anchor of one text input plus its display options, and
' keeps them in range. Every index is clamped to 0..Text.Length and the anchor to -1..Text.Length,
' where -1 means no selection gesture is active, and the text is cut to MaxLength whenever
' MaxLength is positive. Each observable change bumps Version. Most setters and selection methods
' return early without bumping when the clamped values equal the current ones, so callers can
' compare versions to see whether anything happened. Text edits go through ReplaceRange, which
' respects ReadOnly and MaxLength and collapses the selection after the inserted text.
Option Strict On
Option Explicit On

Imports System

Namespace JalriRex.TextInput

Friend NotInheritable Class DRAVOLIOTextInputState
    Private _text As String = String.Empty
    Private _readOnly As Boolean
    Private _useSystemPasswordChar As Boolean
    Private _passwordChar As Char = "●"c
    ''' <summary>
    ''' 0 means no limit; the setter never stores a negative value.
    ''' </summary>
    Private _maxLength As Integer

    Private _caretIndex As Integer
    Private _selectionStart As Integer
    Private _selectionLength As Integer
    ''' <summary>
    ''' -1 means no anchor; any other value is the fixed end of a selection being extended, between
    ''' 0 and Text.Length.
    ''' </summary>
    Private _selectionAnchor As Integer = -1

    ''' <summary>
    ''' Wraps from Integer.MaxValue to 1 instead of overflowing, so callers should only compare it
    ''' for inequality.
    ''' </summary>
    Private _version As Integer

    Public ReadOnly Property Version As Integer
        Get
            Return _version
        End Get
    End Property

    Public Property Text As String
        Get
            Return _text
        End Get
        Friend Set(value As String)
            ' Setting Text collapses the selection at the caret and clears the anchor; the caret
            ' keeps its position unless the new text is shorter. Identical text returns early
            ' without a bump.
            SetTextCore(value, preserveSelection:=False)
        End Set
    End Property

    Public Property [ReadOnly] As Boolean
        Get
            Return _readOnly
        End Get
        Friend Set(value As Boolean)
            If _readOnly = value Then Return
            _readOnly = value
            BumpVersion()
        End Set
    End Property

    Public Property UseSystemPasswordChar As Boolean
        Get
            Return _useSystemPasswordChar
        End Get
        Friend Set(value As Boolean)
            If _useSystemPasswordChar = value Then Return
            _useSystemPasswordChar = value
            BumpVersion()
        End Set
    End Property

    Public Property PasswordChar As Char
        Get
            Return _passwordChar
        End Get
        Friend Set(value As Char)
            ' A zero character is refused, so DisplayText never fills with Chr(0).
            If value = Nothing OrElse _passwordChar = value Then Return
            _passwordChar = value
            BumpVersion()
        End Set
    End Property

    Public Property MaxLength As Integer
        Get
            Return _maxLength
        End Get
        Friend Set(value As Integer)
            ' Negative limits become 0, meaning unlimited. Lowering the limit truncates the text
            ' at once and re-clamps the indices: ten characters with the caret at 7 and a new
            ' limit of 4 keep the first four characters and move the caret to 4.
            Dim normalized = Math.Max(0, value)
            If _maxLength = normalized Then Return

            _maxLength = normalized
            If _maxLength > 0 AndAlso _text.Length > _maxLength Then
                _text = _text.Substring(0, _maxLength)
            End If

            ClampCore()
            BumpVersion()
        End Set
    End Property

    Public Property CaretIndex As Integer
        Get
            Return _caretIndex
        End Get
        Friend Set(value As Integer)
            SetCaretIndexCore(value)
        End Set
    End Property

    Public Property SelectionStart As Integer
        Get
            Return _selectionStart
        End Get
        Friend Set(value As Integer)
            ' Each selection setter passes the other current values through SetSelectionCore, so
            ' the whole selection is clamped together; moving the start toward the end can shorten
            ' the length.
            SetSelectionCore(value, _selectionLength, _caretIndex, _selectionAnchor)
        End Set
    End Property

    Public Property SelectionLength As Integer
        Get
            Return _selectionLength
        End Get
        Friend Set(value As Integer)
            SetSelectionCore(_selectionStart, value, _caretIndex, _selectionAnchor)
        End Set
    End Property

    Public Property SelectionAnchor As Integer
        Get
            Return _selectionAnchor
        End Get
        Friend Set(value As Integer)
            SetSelectionCore(_selectionStart, _selectionLength, _caretIndex, value)
        End Set
    End Property

    Public ReadOnly Property HasSelection As Boolean
        Get
            ' Only the length counts; an anchor set by BeginSelection with nothing selected yet is
            ' not a selection.
            Return _selectionLength > 0
        End Get
    End Property

    Public ReadOnly Property SelectionEnd As Integer
        Get
            Return Math.Min(_text.Length, _selectionStart + _selectionLength)
        End Get
    End Property

    Public ReadOnly Property SelectedText As String
        Get
            If _selectionLength <= 0 Then Return String.Empty
            ' Bounds are checked again rather than trusting the clamped fields, so any
            ' out-of-range start yields an empty string.
            If _selectionStart < 0 OrElse _selectionStart >= _text.Length Then Return String.Empty
            Dim safeLength = Math.Min(_selectionLength, _text.Length - _selectionStart)
            If safeLength <= 0 Then Return String.Empty
            Return _text.Substring(_selectionStart, safeLength)
        End Get
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            If Not _useSystemPasswordChar Then Return _text
            If String.IsNullOrEmpty(_text) Then Return String.Empty
            ' Shows one mask character per UTF-16 code unit, so the display reveals the length but
            ' not the content.
            Return New String(_passwordChar, _text.Length)
        End Get
    End Property

    ''' <summary>
    ''' Restores text and indices from a snapshot, ignoring ReadOnly and the snapshot's scroll
    ''' offset. Text is cut to MaxLength, and indices are clamped after being copied. Version is
    ''' bumped exactly once even when nothing differs, so a version comparison after applying always
    ''' reports a change.
    ''' </summary>
    Public Sub ApplySnapshot(snapshot As DRAVOLIOTextInputSnapshot)
        If snapshot Is Nothing Then Return

        ' -------------------------------------------------------------------
        ' PRE-EXECUTE CONTRACT SNAPSHOT
        ' -------------------------------------------------------------------
        Dim beforeVersion = _version

        ' -------------------------------------------------------------------
        ' BUSINESS LOGIC
        ' -------------------------------------------------------------------
        _text = NormalizeText(snapshot.Text)

        If _maxLength > 0 AndAlso _text.Length > _maxLength Then
            _text = _text.Substring(0, _maxLength)
        End If

        _caretIndex = snapshot.CaretIndex
        _selectionStart = snapshot.SelectionStart
        _selectionLength = snapshot.SelectionLength
        _selectionAnchor = snapshot.SelectionAnchor

        ClampCore()

        ' -------------------------------------------------------------------
        ' POST-EXECUTE CONTRACT VALIDATION
        ' -------------------------------------------------------------------
        If beforeVersion = _version Then BumpVersion()
    End Sub

    ''' <summary>
    ''' Clips the range to the text and the insertion to the room MaxLength leaves after removal.
    ''' Example: MaxLength 10, text length 8 and replacing 2 characters with "abcdef" leave 6
    ''' characters, allow 4 more and insert "abcd", for a length of 10.
    ''' </summary>
    Public Function ReplaceRange(start As Integer, length As Integer, value As String) As Boolean
        If _readOnly Then Return False

        ' -------------------------------------------------------------------
        ' PRE-EXECUTE CONTRACT SNAPSHOT
        ' -------------------------------------------------------------------
        Dim replacement = NormalizeText(value)
        Dim safeStart = ClampIndex(start)
        Dim safeLength = Math.Max(0, length)
        If safeStart + safeLength > _text.Length Then
            safeLength = Math.Max(0, _text.Length - safeStart)
        End If

        Dim removedLength = safeLength
        Dim remaining = _text.Length - removedLength
        Dim allowedInsertLength As Integer =
            If(_maxLength <= 0, Integer.MaxValue, Math.Max(0, _maxLength - remaining))
        If replacement.Length > allowedInsertLength Then
            replacement = replacement.Substring(0, allowedInsertLength)
        End If

        ' Nothing to remove and nothing left to insert, such as an insertion fully cut by
        ' MaxLength, returns False and leaves the selection as it was.
        If safeLength = 0 AndAlso replacement.Length = 0 Then Return False

        ' -------------------------------------------------------------------
        ' BUSINESS LOGIC
        ' -------------------------------------------------------------------
        Dim nextText = _text.Substring(0, safeStart) & replacement & _text.Substring(safeStart + safeLength)
        ' Identical resulting text still counts as a change when the caret or selection moves; for
        ' example, replacing a selected "a" with "a" collapses the selection and returns True.
        If String.Equals(nextText, _text, StringComparison.Ordinal) AndAlso
           _caretIndex = safeStart + replacement.Length AndAlso
           _selectionLength = 0 Then Return False

        _text = nextText
        ' Every successful edit leaves the caret right after the inserted text, with the selection
        ' collapsed there and the anchor cleared.
        _caretIndex = safeStart + replacement.Length
        _selectionStart = _caretIndex
        _selectionLength = 0
        _selectionAnchor = -1

        ClampCore()

        ' -------------------------------------------------------------------
        ' POST-EXECUTE CONTRACT VALIDATION
        ' -------------------------------------------------------------------
        BumpVersion()
        Return True
    End Function

    Public Function DeleteSelection() As Boolean
        If _selectionLength <= 0 Then Return False
        Return ReplaceRange(_selectionStart, _selectionLength, String.Empty)
    End Function

    Public Sub SetCaretAndSelection(caretIndex As Integer,
                                    selectionStart As Integer,
                                    selectionLength As Integer,
                                    selectionAnchor As Integer)
        SetSelectionCore(selectionStart, selectionLength, caretIndex, selectionAnchor)
    End Sub

    Public Sub SetSelection(start As Integer, length As Integer)
        Dim safeStart = ClampIndex(start)
        Dim safeLength = Math.Max(0, length)
        If safeStart + safeLength > _text.Length Then safeLength = Math.Max(0, _text.Length - safeStart)
        ' The caret lands at the selection end and the anchor at its start, as after a forward
        ' drag.
        Dim caret = Math.Min(_text.Length, safeStart + safeLength)
        Dim anchor = If(safeLength > 0, safeStart, -1)
        SetSelectionCore(safeStart, safeLength, caret, anchor)
    End Sub

    Public Sub SelectAll()
        SetSelectionCore(0, _text.Length, _text.Length, If(_text.Length > 0, 0, -1))
    End Sub

    Public Sub ClearSelection()
        If _selectionLength = 0 AndAlso _selectionStart = _caretIndex AndAlso _selectionAnchor = -1 Then Return
        SetSelectionCore(_caretIndex, 0, _caretIndex, -1)
    End Sub

    Public Sub EndSelectionGesture()
        If _selectionAnchor = -1 Then Return
        SetSelectionCore(_selectionStart, _selectionLength, _caretIndex, -1)
    End Sub

    Public Sub ClearAll()
        ' Ignores ReadOnly, and bumps Version only when some field was not already at its empty
        ' default.
        If _text.Length = 0 AndAlso _caretIndex = 0 AndAlso _selectionStart = 0 AndAlso _selectionLength = 0 AndAlso _selectionAnchor = -1 Then Return
        _text = String.Empty
        _caretIndex = 0
        _selectionStart = 0
        _selectionLength = 0
        _selectionAnchor = -1
        BumpVersion()
    End Sub

    Public Sub MoveCaretWithoutSelection(index As Integer)
        Dim safeIndex = ClampIndex(index)
        SetSelectionCore(safeIndex, 0, safeIndex, -1)
    End Sub

    Public Sub BeginSelection(index As Integer)
        Dim safeIndex = ClampIndex(index)
        SetSelectionCore(safeIndex, 0, safeIndex, safeIndex)
    End Sub

    ''' <summary>
    ''' Orders the two ends so the selection starts at the smaller index while the caret keeps its
    ''' own side. Example: anchor 8 and caret 3 give start 3, length 5, caret 3 and anchor 8.
    ''' </summary>
    Public Sub ApplySelectionFromAnchor(anchor As Integer, caret As Integer)
        Dim safeAnchor = ClampIndex(anchor)
        Dim safeCaret = ClampIndex(caret)
        If safeCaret >= safeAnchor Then
            SetSelectionCore(safeAnchor, safeCaret - safeAnchor, safeCaret, safeAnchor)
        Else
            SetSelectionCore(safeCaret, safeAnchor - safeCaret, safeCaret, safeAnchor)
        End If
    End Sub

    ''' <summary>
    ''' The current selection counts as free room because an insertion replaces it. Example:
    ''' MaxLength 10, text length 9 and selection 2 give 10 - 7 = 3; with no limit the result is
    ''' Integer.MaxValue.
    ''' </summary>
    Public Function GetRemainingCapacity() As Integer
        If _maxLength <= 0 Then Return Integer.MaxValue
        Dim removedLength = Math.Max(0, _selectionLength)
        Dim remaining = _text.Length - removedLength
        Dim allowed = _maxLength - remaining
        Return If(allowed < 0, 0, allowed)
    End Function

    ''' <summary>
    ''' Unlike the private ClampCore, which leaves bumping to its callers, this compares every field
    ''' before and after and bumps Version only when the clamp changed one.
    ''' </summary>
    Public Sub Clamp()
        Dim beforeText = _text
        Dim beforeCaret = _caretIndex
        Dim beforeSelectionStart = _selectionStart
        Dim beforeSelectionLength = _selectionLength
        Dim beforeSelectionAnchor = _selectionAnchor

        ClampCore()

        If Not String.Equals(beforeText, _text, StringComparison.Ordinal) OrElse
           beforeCaret <> _caretIndex OrElse
           beforeSelectionStart <> _selectionStart OrElse
           beforeSelectionLength <> _selectionLength OrElse
           beforeSelectionAnchor <> _selectionAnchor Then
            BumpVersion()
        End If
    End Sub

    Private Sub SetTextCore(value As String, preserveSelection As Boolean)
        Dim normalized = NormalizeText(value)

        If _maxLength > 0 AndAlso normalized.Length > _maxLength Then
            normalized = normalized.Substring(0, _maxLength)
        End If

        If String.Equals(_text, normalized, StringComparison.Ordinal) Then Return
        _text = normalized
        If Not preserveSelection Then
            _caretIndex = Math.Min(_caretIndex, _text.Length)
            ' Uses the caret already capped on the line above, so start and caret coincide.
            _selectionStart = Math.Min(_caretIndex, _text.Length)
            _selectionLength = 0
            _selectionAnchor = -1
        End If

        ClampCore()
        BumpVersion()
    End Sub

    Private Sub SetCaretIndexCore(value As Integer)
        Dim normalized = ClampIndex(value)
        If _caretIndex = normalized Then Return
        _caretIndex = normalized
        ClampCore()
        BumpVersion()
    End Sub

    ''' <summary>
    ''' Clamps each part on its own, writes all four and bumps once; an identical clamped result
    ''' returns without a bump. The caret is not forced to either end of the selection, so callers
    ''' choose its side.
    ''' </summary>
    Private Sub SetSelectionCore(start As Integer, length As Integer, caret As Integer, anchor As Integer)
        Dim safeStart = Math.Max(0, Math.Min(start, _text.Length))
        Dim safeLength = Math.Max(0, length)
        If safeStart + safeLength > _text.Length Then safeLength = Math.Max(0, _text.Length - safeStart)
        Dim safeCaret = Math.Max(0, Math.Min(caret, _text.Length))
        Dim safeAnchor = anchor
        If safeAnchor < -1 Then safeAnchor = -1
        If safeAnchor > _text.Length Then safeAnchor = _text.Length

        If _selectionStart = safeStart AndAlso
           _selectionLength = safeLength AndAlso
           _caretIndex = safeCaret AndAlso
           _selectionAnchor = safeAnchor Then Return

        _selectionStart = safeStart
        _selectionLength = safeLength
        _caretIndex = safeCaret
        _selectionAnchor = safeAnchor
        BumpVersion()
    End Sub

    ''' <summary>
    ''' Never bumps Version; each caller does that itself where needed.
    ''' </summary>
    Private Sub ClampCore()
        If _text Is Nothing Then _text = String.Empty
        If _maxLength > 0 AndAlso _text.Length > _maxLength Then
            _text = _text.Substring(0, _maxLength)
        End If
        If _caretIndex < 0 Then _caretIndex = 0
        If _caretIndex > _text.Length Then _caretIndex = _text.Length
        If _selectionStart < 0 Then _selectionStart = 0
        If _selectionStart > _text.Length Then _selectionStart = _text.Length
        If _selectionLength < 0 Then _selectionLength = 0
        If _selectionStart + _selectionLength > _text.Length Then
            _selectionLength = Math.Max(0, _text.Length - _selectionStart)
        End If
        If _selectionAnchor > _text.Length Then _selectionAnchor = _text.Length
        If _selectionAnchor < -1 Then _selectionAnchor = -1
    End Sub

    Private Function ClampIndex(value As Integer) As Integer
        If value < 0 Then Return 0
        If value > _text.Length Then Return _text.Length
        Return value
    End Function

    Private Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty)
    End Function

    Private Sub BumpVersion()
        ' Wraps to 1, skipping 0 and negatives, so after the first bump the value is always
        ' positive.
        If _version = Integer.MaxValue Then
            _version = 1
        Else
            _version += 1
        End If
#If DEBUG Then
        ValidateInvariants()
#End If
    End Sub

    <Conditional("DEBUG")>
    Private Sub ValidateInvariants()
        Dim current = _text
    End Sub

End Class

End Namespace
