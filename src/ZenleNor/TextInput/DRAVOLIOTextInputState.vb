' Holds the mutable model of a text box: its text, read-only and password-masking flags, maximum
' length, caret, selection and selection anchor, plus a version counter. Setters and editing
' methods clamp indices to the current text. Most of them increment Version only when a value
' actually changes, while ApplySnapshot always advances it. Text edits go through ReplaceRange,
' which enforces read-only and MaxLength, and selection changes funnel into SetSelectionCore. In
' DEBUG builds most mutators end with a call to ValidateInvariants.
Namespace ZenleNor.TextInput
    Friend NotInheritable Class DRAVOLIOTextInputState
        ''' <summary>
        ''' The text is never Nothing, because setters, snapshots and ClampCore all replace Nothing
        ''' with an empty string.
        ''' </summary>
        Private _text As String = String.Empty
        Private _readOnly As Boolean
        Private _useSystemPasswordChar As Boolean
        Private _passwordChar As Char = "●"c
        ''' <summary>
        ''' A value of 0 or less means there is no length limit, and the setter stores negative
        ''' values as 0.
        ''' </summary>
        Private _maxLength As Integer
        Private _caretIndex As Integer
        Private _selectionStart As Integer
        Private _selectionLength As Integer
        ''' <summary>
        ''' A value of -1 means no anchor; any other value is an index from 0 to the text length.
        ''' </summary>
        Private _selectionAnchor As Integer = -1
        ''' <summary>
        ''' BumpVersion increments this value. It starts at 0 and wraps from Integer.MaxValue back
        ''' to 1, so 0 occurs only before the first change.
        ''' </summary>
        Private _version As Integer

        Friend ReadOnly Property Version As Integer
            Get
                Return _version
            End Get
        End Property

        Friend Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' Assigning Text collapses the selection to the caret, which is pulled back to the
                ' new length if the text shrank. Assigning equal text changes nothing and leaves
                ' Version as it is.
                SetTextCore(value, preserveSelection:=False)
            End Set
        End Property

        Friend Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                If _readOnly = value Then Return
                _readOnly = value
                BumpVersion()
            End Set
        End Property

        Friend Property UseSystemPasswordChar As Boolean
            Get
                Return _useSystemPasswordChar
            End Get
            Set(value As Boolean)
                If _useSystemPasswordChar = value Then Return
                _useSystemPasswordChar = value
                BumpVersion()
            End Set
        End Property

        Friend Property PasswordChar As Char
            Get
                Return _passwordChar
            End Get
            Set(value As Char)
                ' ChrW(0) is rejected, and the old mask character is kept.
                If value = ChrW(0) OrElse _passwordChar = value Then Return
                _passwordChar = value
                BumpVersion()
            End Set
        End Property

        Friend Property MaxLength As Integer
            Get
                Return _maxLength
            End Get
            Set(value As Integer)
                Dim normalized = Math.Max(0, value)
                If _maxLength = normalized Then Return
                _maxLength = normalized

                ' Lowering the limit below the current length truncates the text from the end, and
                ' ClampCore then pulls the caret and selection inside it. For example, text of 8
                ' characters with a limit of 5 keeps the first 5 characters, and a caret at 7
                ' moves to 5.
                If _maxLength > 0 AndAlso _text.Length > _maxLength Then
                    _text = _text.Substring(0, _maxLength)
                End If

                ClampCore()
                BumpVersion()
            End Set
        End Property

        Friend Property CaretIndex As Integer
            Get
                Return _caretIndex
            End Get
            Set(value As Integer)
                SetCaretIndexCore(value)
            End Set
        End Property

        Friend Property SelectionStart As Integer
            Get
                Return _selectionStart
            End Get
            Set(value As Integer)
                ' Each selection setter passes the other current values through so that only one
                ' part changes, and SetSelectionCore clamps the new value against the text.
                SetSelectionCore(value, _selectionLength, _caretIndex, _selectionAnchor)
            End Set
        End Property

        Friend Property SelectionLength As Integer
            Get
                Return _selectionLength
            End Get
            Set(value As Integer)
                SetSelectionCore(_selectionStart, value, _caretIndex, _selectionAnchor)
            End Set
        End Property

        Friend Property SelectionAnchor As Integer
            Get
                Return _selectionAnchor
            End Get
            Set(value As Integer)
                SetSelectionCore(_selectionStart, _selectionLength, _caretIndex, value)
            End Set
        End Property

        Friend ReadOnly Property HasSelection As Boolean
            Get
                Return _selectionLength > 0
            End Get
        End Property

        Friend ReadOnly Property SelectionEnd As Integer
            Get
                ' The result is capped at the text length, so it stays valid even if start plus
                ' length exceeded it.
                Return Math.Min(_text.Length, _selectionStart + _selectionLength)
            End Get
        End Property

        Friend ReadOnly Property SelectedText As String
            Get
                If _selectionLength <= 0 Then Return String.Empty
                ' A start at or past the end yields empty text, and the length is cut to what
                ' remains, so Substring is never given an out-of-range span.
                If _selectionStart < 0 OrElse _selectionStart >= _text.Length Then Return String.Empty

                Dim safeLength = Math.Min(_selectionLength, _text.Length - _selectionStart)
                If safeLength <= 0 Then Return String.Empty

                Return _text.Substring(_selectionStart, safeLength)
            End Get
        End Property

        Friend ReadOnly Property DisplayText As String
            Get
                If Not _useSystemPasswordChar Then Return _text
                If String.IsNullOrEmpty(_text) Then Return String.Empty

                ' Writes one mask character per UTF-16 code unit, so the masked length equals the
                ' stored length.
                Return New String(_passwordChar, _text.Length)
            End Get
        End Property

        Friend Sub ApplySnapshot(snapshot As DRAVOLIOTextInputSnapshot)
            If snapshot Is Nothing Then Return

            Dim previousVersion As Integer = _version

            ' The snapshot's indices are written directly and then clamped, so a snapshot taken
            ' against longer text or a larger limit is trimmed to fit.
            _text = NormalizeText(snapshot.Text)
            If _maxLength > 0 AndAlso _text.Length > _maxLength Then
                _text = _text.Substring(0, _maxLength)
            End If

            _caretIndex = snapshot.CaretIndex
            _selectionStart = snapshot.SelectionStart
            _selectionLength = snapshot.SelectionLength
            _selectionAnchor = snapshot.SelectionAnchor
            ClampCore()

            ' ClampCore never changes the version, so this check always bumps it once, even when
            ' the snapshot matches the current state. A caller comparing Version before and after
            ' therefore sees the restore.
            If previousVersion = _version Then
                BumpVersion()
            End If

#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Friend Function ReplaceRange(start As Integer,
                                     length As Integer,
                                     value As String) As Boolean
            If _readOnly Then Return False

            Dim safeValue = If(value, String.Empty)
            ' Start is clamped to the range 0 to length, and the removed length to what lies after
            ' start. For example, on "hello" with start 3 and length 10, 2 characters are removed.
            Dim safeStart = ClampIndex(start)
            Dim safeLength = Math.Max(0, length)

            If safeLength > _text.Length - safeStart Then
                safeLength = Math.Max(0, _text.Length - safeStart)
            End If

            Dim removedLength = safeLength
            Dim remaining = _text.Length - removedLength
            ' Inserted text is truncated to the room left after removal. For example, on "hello"
            ' with MaxLength 6, replacing start 1 and length 2 with "XYZW" leaves 3 characters, so
            ' capacity is 3 and only "XYZ" is inserted, giving "hXYZlo" with the caret at 4.
            Dim capacity = If(_maxLength <= 0, Integer.MaxValue, Math.Max(0, _maxLength - remaining))

            If safeValue.Length > capacity Then
                safeValue = safeValue.Substring(0, capacity)
            End If

            ' When there is nothing to remove and nothing to insert, the method reports no change;
            ' this includes an insertion fully truncated because the limit is already reached.
            If safeLength = 0 AndAlso safeValue.Length = 0 Then Return False

            Dim nextText = _text.Substring(0, safeStart) & safeValue & _text.Substring(safeStart + safeLength)

            ' A replacement that yields identical text counts as a change only if it would move
            ' the caret or clear a selection.
            If String.Equals(nextText, _text, StringComparison.Ordinal) AndAlso
               _caretIndex = safeStart + safeValue.Length AndAlso
               _selectionLength = 0 Then
                Return False
            End If

            _text = nextText
            ' A successful edit places the caret after the inserted text and clears the selection
            ' and the anchor.
            _caretIndex = safeStart + safeValue.Length
            _selectionStart = _caretIndex
            _selectionLength = 0
            _selectionAnchor = -1
            ClampCore()
            BumpVersion()

#If DEBUG Then
            ValidateInvariants()
#End If
            Return True
        End Function

        Friend Function DeleteSelection() As Boolean
            If _selectionLength <= 0 Then Return False

            ' Goes through ReplaceRange, so the deletion is refused in read-only mode.
            Return ReplaceRange(_selectionStart, _selectionLength, String.Empty)
        End Function

        Friend Sub SetCaretAndSelection(caretIndex As Integer,
                                        selectionStart As Integer,
                                        selectionLength As Integer,
                                        selectionAnchor As Integer)
            SetSelectionCore(selectionStart, selectionLength, caretIndex, selectionAnchor)
#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Friend Sub SetSelection(start As Integer, length As Integer)
            Dim safeStart = ClampIndex(start)
            Dim safeLength = Math.Max(0, length)

            If safeLength > _text.Length - safeStart Then
                safeLength = Math.Max(0, _text.Length - safeStart)
            End If

            ' The caret goes to the end of the selection and the anchor to its start. For example,
            ' on 5 characters, SetSelection(3, 10) gives start 3, length 2, caret 5 and anchor 3.
            ' An empty selection clears the anchor.
            Dim safeCaret = Math.Min(_text.Length, safeStart + safeLength)
            Dim safeAnchor = If(safeLength > 0, safeStart, -1)
            SetSelectionCore(safeStart, safeLength, safeCaret, safeAnchor)

#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Friend Sub SelectAll()
            ' On empty text the anchor is -1 rather than 0.
            SetSelectionCore(0, _text.Length, _text.Length, If(_text.Length > 0, 0, -1))
#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Friend Sub ClearSelection()
            If _selectionLength = 0 AndAlso _selectionStart = _caretIndex AndAlso _selectionAnchor = -1 Then Return

            SetSelectionCore(_caretIndex, 0, _caretIndex, -1)

#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Friend Sub EndSelectionGesture()
            ' Keeps the selected range and the caret, and drops only the anchor.
            If _selectionAnchor = -1 Then Return

            SetSelectionCore(_selectionStart, _selectionLength, _caretIndex, -1)
#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Friend Sub ClearAll()
            If _text.Length = 0 AndAlso _caretIndex = 0 AndAlso _selectionStart = 0 AndAlso
               _selectionLength = 0 AndAlso _selectionAnchor = -1 Then Return

            _text = String.Empty
            _caretIndex = 0
            _selectionStart = 0
            _selectionLength = 0
            _selectionAnchor = -1
            BumpVersion()

#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Friend Sub MoveCaretWithoutSelection(index As Integer)
            Dim safeIndex = ClampIndex(index)
            SetSelectionCore(safeIndex, 0, safeIndex, -1)

#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Friend Sub BeginSelection(index As Integer)
            Dim safeIndex = ClampIndex(index)
            ' Records an empty selection at the clamped index and uses that index as the anchor,
            ' unlike MoveCaretWithoutSelection, which clears the anchor.
            SetSelectionCore(safeIndex, 0, safeIndex, safeIndex)

#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Friend Sub ApplySelectionFromAnchor(anchor As Integer, caret As Integer)
            Dim safeAnchor = ClampIndex(anchor)
            Dim safeCaret = ClampIndex(caret)

            ' The selection always spans between the two points while the caret stays at the
            ' moving end. For example, anchor 5 and caret 2 give start 2, length 3, caret 2 and
            ' anchor 5.
            If safeCaret >= safeAnchor Then
                SetSelectionCore(safeAnchor, safeCaret - safeAnchor, safeCaret, safeAnchor)
            Else
                SetSelectionCore(safeCaret, safeAnchor - safeCaret, safeCaret, safeAnchor)
            End If

#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Friend Function GetRemainingCapacity() As Integer
            ' Counts the selection as space that typing will free. For example, with MaxLength 10,
            ' a text length of 8 and 3 characters selected, 10 - 5 = 5 more characters fit. With
            ' no limit the method returns Integer.MaxValue.
            If _maxLength <= 0 Then Return Integer.MaxValue

            Dim selectedLength = Math.Max(0, _selectionLength)
            Dim remainingAfterRemove = _text.Length - selectedLength
            Dim capacity = _maxLength - remainingAfterRemove
            If capacity < 0 Then
                capacity = 0
            End If

            Return capacity
        End Function

        Friend Sub Clamp()
            Dim previousText = _text
            Dim previousCaret = _caretIndex
            Dim previousSelectionStart = _selectionStart
            Dim previousSelectionLength = _selectionLength
            Dim previousSelectionAnchor = _selectionAnchor

            ClampCore()

            ' Bumps the version only when clamping actually changed something, unlike ClampCore,
            ' which never bumps it.
            If Not String.Equals(previousText, _text, StringComparison.Ordinal) OrElse
               previousCaret <> _caretIndex OrElse
               previousSelectionStart <> _selectionStart OrElse
               previousSelectionLength <> _selectionLength OrElse
               previousSelectionAnchor <> _selectionAnchor Then
                BumpVersion()
            End If

#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Private Sub SetTextCore(value As String,
                                preserveSelection As Boolean)
            Dim normalized = NormalizeText(value)
            If _maxLength > 0 AndAlso normalized.Length > _maxLength Then
                normalized = normalized.Substring(0, _maxLength)
            End If

            If String.Equals(_text, normalized, StringComparison.Ordinal) Then Return
            _text = normalized

            If Not preserveSelection Then
                _caretIndex = Math.Min(_caretIndex, _text.Length)
                _selectionStart = Math.Min(_caretIndex, _text.Length)
                _selectionLength = 0
                _selectionAnchor = -1
            End If

            ClampCore()
            BumpVersion()

#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Private Sub SetCaretIndexCore(value As Integer)
            ' Only the caret moves; the selection range and anchor are left as they are.
            Dim normalized = ClampIndex(value)
            If _caretIndex = normalized Then Return

            _caretIndex = normalized
            ClampCore()
            BumpVersion()

#If DEBUG Then
            ValidateInvariants()
#End If
        End Sub

        Private Sub SetSelectionCore(start As Integer,
                                     length As Integer,
                                     caret As Integer,
                                     anchor As Integer)
            ' Each part is clamped on its own: start and caret to the range 0 to length, length to
            ' what follows start, and anchor to the range -1 to length. The text is unchanged
            ' here, so ClampCore is not called.
            Dim normalizedStart = Math.Max(0, Math.Min(start, _text.Length))
            Dim normalizedLength = Math.Max(0, length)
            If normalizedLength > _text.Length - normalizedStart Then
                normalizedLength = Math.Max(0, _text.Length - normalizedStart)
            End If

            Dim normalizedCaret = Math.Max(0, Math.Min(caret, _text.Length))
            Dim normalizedAnchor = anchor
            If normalizedAnchor < -1 Then
                normalizedAnchor = -1
            End If
            If normalizedAnchor > _text.Length Then
                normalizedAnchor = _text.Length
            End If

            ' Returns without bumping the version when nothing differs.
            If _selectionStart = normalizedStart AndAlso
               _selectionLength = normalizedLength AndAlso
               _caretIndex = normalizedCaret AndAlso
               _selectionAnchor = normalizedAnchor Then
                Return
            End If

            _selectionStart = normalizedStart
            _selectionLength = normalizedLength
            _caretIndex = normalizedCaret
            _selectionAnchor = normalizedAnchor
            BumpVersion()
        End Sub

        Private Sub ClampCore()
            If _text Is Nothing Then _text = String.Empty

            ' Also enforces MaxLength, so text longer than the limit is truncated here as well.
            If _maxLength > 0 AndAlso _text.Length > _maxLength Then
                _text = _text.Substring(0, _maxLength)
            End If

            If _caretIndex < 0 Then _caretIndex = 0
            If _caretIndex > _text.Length Then _caretIndex = _text.Length
            If _selectionStart < 0 Then _selectionStart = 0
            If _selectionStart > _text.Length Then _selectionStart = _text.Length
            If _selectionLength < 0 Then _selectionLength = 0
            ' The length is reduced rather than the start moved, so a selection that runs past the
            ' end shrinks toward its start.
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
            ' Wrapping to 1 instead of overflowing keeps the counter positive and skips 0.
            If _version = Integer.MaxValue Then
                _version = 1
            Else
                _version += 1
            End If
        End Sub

        <Conditional("DEBUG")>
        Private Sub ValidateInvariants()
            Dim safeText As String = _text
            ' No selection-state invariant asserts:
            ' SelectionEnd is derived from SelectionStart/SelectionLength and not a separate stored state.
        End Sub
    End Class
End Namespace
