' Holds the in-place text editing of one data grid cell and turns the edited text into a typed
' value for commit. A session is created only through Begin, which seeds a
' DRAVOLIODataGridTextInputController with the cell value formatted for the current culture and
' selects all of it. Key presses, typed text and pasted text go to that controller, and every
' change it accepts clears any earlier validation error. TryResolveCommitValue then parses the
' text according to the column's TypeCode and records the outcome in the session.
' DRAVOLIODataGridCellEditPresentation is an immutable snapshot of text, caret, selection and
' validation state, and DRAVOLIODataGridCellEditValidationResult carries the pass or fail outcome
' with its message.
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms
Imports ZenleNor.TextInput

Namespace ZenleNor.Components
''' <summary>
''' Immutable snapshot of an edit session, normalised on construction so that text and message are
''' never Nothing and caret and selection always lie inside the text.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridCellEditPresentation

    Friend Sub New(rowIndex As Integer, columnIndex As Integer, text As String, caretIndex As Integer, selectionStart As Integer, selectionLength As Integer, isDirty As Boolean, hasValidationError As Boolean, validationMessage As String)
        Me.RowIndex = rowIndex
        Me.ColumnIndex = columnIndex
        Me.Text = If(text, String.Empty)
        ' Clamps into 0..Text.Length; for text "abc" a caret of 10 becomes 3 and a caret of -2
        ' becomes 0.
        Me.CaretIndex = Math.Max(0, Math.Min(Me.Text.Length, caretIndex))
        Me.SelectionStart = Math.Max(0, Math.Min(Me.Text.Length, selectionStart))
        ' The length is capped at the characters left after the clamped start: for "abc" with
        ' start 2 and length 5, the result is 1.
        Me.SelectionLength = Math.Max(0, Math.Min(Me.Text.Length - Me.SelectionStart, selectionLength))
        Me.IsDirty = isDirty
        Me.HasValidationError = hasValidationError
        Me.ValidationMessage = If(validationMessage, String.Empty)
    End Sub

    Friend ReadOnly Property RowIndex As Integer
    Friend ReadOnly Property ColumnIndex As Integer
    Friend ReadOnly Property Text As String
    Friend ReadOnly Property CaretIndex As Integer
    Friend ReadOnly Property SelectionStart As Integer
    Friend ReadOnly Property SelectionLength As Integer
    Friend ReadOnly Property IsDirty As Boolean
    Friend ReadOnly Property HasValidationError As Boolean
    Friend ReadOnly Property ValidationMessage As String
    ''' <summary>
    ''' Only checks that both indexes are non-negative; it says nothing about whether the edited
    ''' value passed validation.
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean
        Get
            Return RowIndex >= 0 AndAlso ColumnIndex >= 0
        End Get
    End Property

    Friend ReadOnly Property HasSelection As Boolean
        Get
            Return SelectionLength > 0
        End Get
    End Property

End Class

''' <summary>
''' Outcome of parsing the edited text; instances come only from the shared Success value or from
''' Failure, because the constructor is private.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridCellEditValidationResult

    Private Sub New(isValid As Boolean, message As String)
        Me.IsValid = isValid
        Me.Message = If(message, String.Empty)
    End Sub

    Friend ReadOnly Property IsValid As Boolean
    Friend ReadOnly Property Message As String
    ''' <summary>
    ''' A single shared instance is handed out for every success, so callers can compare by
    ''' reference as well as by IsValid.
    ''' </summary>
    Friend Shared ReadOnly Property Success As DRAVOLIODataGridCellEditValidationResult = New DRAVOLIODataGridCellEditValidationResult(True, String.Empty)

    Friend Shared Function Failure(message As String) As DRAVOLIODataGridCellEditValidationResult
        ' A Nothing or whitespace-only message is replaced by a generic one, so a failed result
        ' always carries text for display.
        Dim normalized As String = If(message, String.Empty).Trim()
        If normalized.Length = 0 Then
            normalized = "The value cannot be committed."
        End If
        Return New DRAVOLIODataGridCellEditValidationResult(False, normalized)
    End Function

End Class

''' <summary>
''' Holds the state of one active cell edit: the cell address, the column that sets the commit type,
''' the original value and a text controller that owns the live text, caret, selection and undo
''' history.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridCellEditSession

    Private ReadOnly _controller As DRAVOLIOTextInputController
    Private ReadOnly _column As DRAVOLIODataGridColumn
    ''' <summary>
    ''' Starts out as success and is replaced by SetValidationSuccess, RejectCommit,
    ''' SetValidationFailure or ClearValidationError; it is the state that ValidationResult reports.
    ''' </summary>
    Private _validationResult As DRAVOLIODataGridCellEditValidationResult = DRAVOLIODataGridCellEditValidationResult.Success

    Private Sub New(address As DRAVOLIODataGridCellAddress, column As DRAVOLIODataGridColumn, originalValue As Object)
        Me.Address = address
        _column = column
        Me.OriginalValue = originalValue
        ' Formatting and the later parsing both use CultureInfo.CurrentCulture, so a value such as
        ' 1234.5 shown as "1234,5" under a German culture parses back to the same number at
        ' commit.
        Me.OriginalText = ResolveInitialEditText(originalValue)
        _controller = New DRAVOLIOTextInputController()
        _controller.SetText(Me.OriginalText)
        ' Selects the whole initial text, so whatever the controller inserts next replaces the old
        ' value instead of being added to it.
        _controller.SelectAll()
    End Sub

    ''' <summary>
    ''' Factory for a session: returns Nothing, not an exception, when the address is missing or
    ''' invalid or when the column is missing or read-only, so callers must check the result before
    ''' editing.
    ''' </summary>
    Friend Shared Function Begin(address As DRAVOLIODataGridCellAddress, column As DRAVOLIODataGridColumn, originalValue As Object) As DRAVOLIODataGridCellEditSession
        If address Is Nothing OrElse Not address.IsValid Then
            Return Nothing
        End If

        If column Is Nothing OrElse column.IsReadOnly Then
            Return Nothing
        End If

        Return New DRAVOLIODataGridCellEditSession(address, column, originalValue)
    End Function

    Friend ReadOnly Property Address As DRAVOLIODataGridCellAddress
    Friend ReadOnly Property OriginalValue As Object
    Friend ReadOnly Property OriginalText As String
    Friend ReadOnly Property Text As String
        Get
            Return _controller.State.Text
        End Get
    End Property

    Friend ReadOnly Property CaretIndex As Integer
        Get
            Return _controller.State.CaretIndex
        End Get
    End Property

    Friend ReadOnly Property SelectionStart As Integer
        Get
            Return _controller.State.SelectionStart
        End Get
    End Property

    Friend ReadOnly Property SelectionLength As Integer
        Get
            Return _controller.State.SelectionLength
        End Get
    End Property

    Friend ReadOnly Property HasSelection As Boolean
        Get
            Return _controller.State.HasSelection
        End Get
    End Property

    Friend ReadOnly Property SelectedText As String
        Get
            Return _controller.State.SelectedText
        End Get
    End Property

    ''' <summary>
    ''' Compares the live text with OriginalText ordinally, so case changes count ("abc" to "ABC" is
    ''' dirty), and undoing back to the original text makes the session clean again.
    ''' </summary>
    Friend ReadOnly Property IsDirty As Boolean
        Get
            Return Not String.Equals(If(Me.Text, String.Empty), If(Me.OriginalText, String.Empty), StringComparison.Ordinal)
        End Get
    End Property

    ''' <summary>
    ''' Falls back to Success if the field was ever Nothing, so readers never get a null result.
    ''' </summary>
    Friend ReadOnly Property ValidationResult As DRAVOLIODataGridCellEditValidationResult
        Get
            Return If(_validationResult, DRAVOLIODataGridCellEditValidationResult.Success)
        End Get
    End Property

    Friend ReadOnly Property HasValidationError As Boolean
        Get
            Return Me.ValidationResult IsNot Nothing AndAlso Not Me.ValidationResult.IsValid
        End Get
    End Property

    Friend ReadOnly Property ValidationMessage As String
        Get
            Return Me.ValidationResult.Message
        End Get
    End Property

    ''' <summary>
    ''' Maps editing keys to the controller; Control switches Left and Right to word steps and
    ''' Backspace and Delete to their Control variants, and the shift state goes to every caret
    ''' move.
    ''' </summary>
    Friend Function HandleKeyDown(keyCode As Keys, controlPressed As Boolean, shiftPressed As Boolean) As Boolean
        Dim handled As Boolean = False

        Select Case keyCode
            Case Keys.Left
                ' The result is whatever the controller reports, so a move that changes nothing
                ' can return False and leave any validation error in place.
                handled = If(controlPressed,
                             _controller.MoveCaretToPreviousWord(shiftPressed),
                             _controller.MoveCaretHorizontal(-1, shiftPressed))
            Case Keys.Right
                handled = If(controlPressed,
                             _controller.MoveCaretToNextWord(shiftPressed),
                             _controller.MoveCaretHorizontal(1, shiftPressed))
            Case Keys.Home
                handled = _controller.MoveCaretTo(0, shiftPressed)
            Case Keys.End
                handled = _controller.MoveCaretTo(_controller.TextLength, shiftPressed)
            Case Keys.Back
                handled = _controller.Backspace(controlPressed)
            Case Keys.Delete
                handled = _controller.DeleteForward(controlPressed)
            ' A, Z and Y count only together with Control; without it they fall through unhandled,
            ' because typed characters arrive through InsertText.
            Case Keys.A
                If controlPressed Then
                    handled = _controller.SelectAll()
                End If
            Case Keys.Z
                If controlPressed Then
                    handled = _controller.Undo()
                End If
            Case Keys.Y
                If controlPressed Then
                    handled = _controller.Redo()
                End If
        End Select

        ' Any accepted edit hides a stale error message, because the text it described no longer
        ' exists; the next commit attempt validates again.
        If handled Then
            ClearValidationError()
        End If

        ' Keys outside the list return False, which leaves them to the caller.
        Return handled
    End Function

    ''' <summary>
    ''' Typed text goes through the controller's InsertText; Nothing or empty input returns True
    ''' with no change and leaves the validation state as it was.
    ''' </summary>
    Friend Function InsertText(text As String) As Boolean
        Dim normalized As String = If(text, String.Empty)
        If normalized.Length = 0 Then
            Return True
        End If

        ' Replaces each CR and LF with a space, so the cell stays single-line; "a" CR LF "b"
        ' becomes "a  b" with two spaces.
        normalized = normalized.Replace(ChrW(13), " "c).Replace(ChrW(10), " "c)
        If normalized.Length = 0 Then
            Return True
        End If

        Dim handled As Boolean = _controller.InsertText(normalized)
        If handled Then
            Me.ClearValidationError()
        End If
        Return handled
    End Function

    ''' <summary>
    ''' Same line-break handling as InsertText, but goes through the controller's paste path.
    ''' </summary>
    Friend Function PasteText(text As String) As Boolean
        Dim normalized As String = If(text, String.Empty)
        If normalized.Length = 0 Then
            Return True
        End If

        normalized = normalized.Replace(ChrW(13), " "c).Replace(ChrW(10), " "c)
        Dim handled As Boolean = _controller.PasteText(normalized)
        If handled Then
            Me.ClearValidationError()
        End If
        Return handled
    End Function

    ''' <summary>
    ''' Convenience overload that drops the detailed result; the session's own validation state is
    ''' still updated by the full overload.
    ''' </summary>
    Friend Function TryResolveCommitValue(ByRef value As Object) As Boolean
        Dim validation As DRAVOLIODataGridCellEditValidationResult = Nothing
        Return TryResolveCommitValue(value, validation)
    End Function

    ''' <summary>
    ''' Parses the current text into the column's value type with the current culture. On success
    ''' value is set, validation is Success and True is returned; on failure value is left
    ''' unchanged, validation carries the message and False is returned. Either way the outcome is
    ''' also stored in the session.
    ''' </summary>
    Friend Function TryResolveCommitValue(ByRef value As Object, ByRef validation As DRAVOLIODataGridCellEditValidationResult) As Boolean
        Dim rawText As String = If(Me.Text, String.Empty)
        Dim culture As CultureInfo = CultureInfo.CurrentCulture
        ' A session without a column is treated as a string column, so the raw text is committed
        ' as it stands.
        Dim targetTypeCode As TypeCode = If(_column IsNot Nothing,
                                            _column.ValueTypeCode,
                                            TypeCode.String)

        Select Case targetTypeCode
            ' Text-like types keep the text exactly as typed, including surrounding whitespace,
            ' and always succeed.
            Case TypeCode.Empty, TypeCode.Object, TypeCode.String
                value = rawText
                SetValidationSuccess(validation)
                Return True
            Case Else
                ' For every other type, an empty or whitespace-only cell commits Nothing instead
                ' of failing.
                If rawText.Trim().Length = 0 Then
                    value = Nothing
                    SetValidationSuccess(validation)
                    Return True
                End If

                Select Case targetTypeCode
                    Case TypeCode.Boolean
                        Dim parsedBoolean As Boolean
                        If TryParseBoolean(rawText, parsedBoolean) Then
                            value = parsedBoolean
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter true/false, yes/no, ja/nein, or 1/0.")

                    Case TypeCode.Char
                        Dim parsedChar As Char
                        If TryParseChar(rawText, parsedChar) Then
                            value = parsedChar
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter exactly one character.")

                    Case TypeCode.DateTime
                        Dim parsedDate As Date
                        ' DateTimeStyles.None still tolerates leading and trailing whitespace, so
                        ' " 2.3.2021 " parses under a culture that accepts that pattern.
                        If DateTime.TryParse(rawText, culture, DateTimeStyles.None, parsedDate) Then
                            value = parsedDate
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a valid date or time for the current culture.")

                    Case TypeCode.Byte
                        Dim parsedByte As Byte
                        ' NumberStyles.Integer allows surrounding whitespace and a leading sign
                        ' but no thousands separators or decimals, so " 42 " parses while "4,200"
                        ' or "256" fails here.
                        If Byte.TryParse(rawText, NumberStyles.Integer, culture, parsedByte) Then
                            value = parsedByte
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a whole number between 0 and 255.")

                    Case TypeCode.SByte
                        Dim parsedSByte As SByte
                        If SByte.TryParse(rawText, NumberStyles.Integer, culture, parsedSByte) Then
                            value = parsedSByte
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a valid signed byte value.")

                    Case TypeCode.Int16
                        Dim parsedInt16 As Int16
                        If Int16.TryParse(rawText, NumberStyles.Integer, culture, parsedInt16) Then
                            value = parsedInt16
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a valid whole number.")

                    Case TypeCode.UInt16
                        Dim parsedUInt16 As UInt16
                        If UInt16.TryParse(rawText, NumberStyles.Integer, culture, parsedUInt16) Then
                            value = parsedUInt16
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a valid positive whole number.")

                    Case TypeCode.Int32
                        Dim parsedInt32 As Int32
                        If Int32.TryParse(rawText, NumberStyles.Integer, culture, parsedInt32) Then
                            value = parsedInt32
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a valid whole number.")

                    Case TypeCode.UInt32
                        Dim parsedUInt32 As UInt32
                        If UInt32.TryParse(rawText, NumberStyles.Integer, culture, parsedUInt32) Then
                            value = parsedUInt32
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a valid positive whole number.")

                    Case TypeCode.Int64
                        Dim parsedInt64 As Int64
                        If Int64.TryParse(rawText, NumberStyles.Integer, culture, parsedInt64) Then
                            value = parsedInt64
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a valid whole number.")

                    Case TypeCode.UInt64
                        Dim parsedUInt64 As UInt64
                        If UInt64.TryParse(rawText, NumberStyles.Integer, culture, parsedUInt64) Then
                            value = parsedUInt64
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a valid positive whole number.")

                    Case TypeCode.Decimal
                        Dim parsedDecimal As Decimal
                        ' NumberStyles.Number also allows a decimal point and group separators of
                        ' the current culture, so "1,234.5" parses under an English culture.
                        If Decimal.TryParse(rawText, NumberStyles.Number, culture, parsedDecimal) Then
                            value = parsedDecimal
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a valid decimal number.")

                    Case TypeCode.Double
                        Dim parsedDouble As Double
                        ' Text that the culture reads as NaN or infinity is rejected even when
                        ' TryParse succeeds, so only finite numbers are committed.
                        If Double.TryParse(rawText, NumberStyles.Float Or NumberStyles.AllowThousands, culture, parsedDouble) _
                           AndAlso Not Double.IsNaN(parsedDouble) _
                           AndAlso Not Double.IsInfinity(parsedDouble) Then
                            value = parsedDouble
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a valid number.")

                    Case TypeCode.Single
                        Dim parsedSingle As Single
                        If Single.TryParse(rawText, NumberStyles.Float Or NumberStyles.AllowThousands, culture, parsedSingle) _
                           AndAlso Not Single.IsNaN(parsedSingle) _
                           AndAlso Not Single.IsInfinity(parsedSingle) Then
                            value = parsedSingle
                            SetValidationSuccess(validation)
                            Return True
                        End If
                        Return RejectCommit(validation, "Enter a valid number.")

                    ' Reached only by TypeCodes not listed above, such as DBNull; they commit the
                    ' raw text like a string column.
                    Case Else
                        value = rawText
                        SetValidationSuccess(validation)
                        Return True
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Sets an error from outside the parse path; the message goes through Failure, so a blank one
    ''' becomes the generic text.
    ''' </summary>
    Friend Sub SetValidationFailure(message As String)
        _validationResult = DRAVOLIODataGridCellEditValidationResult.Failure(message)
    End Sub

    Friend Sub ClearValidationError()
        _validationResult = DRAVOLIODataGridCellEditValidationResult.Success
    End Sub

    ''' <summary>
    ''' Writes the result to the caller's ByRef value and to the session together, so both stay in
    ''' step.
    ''' </summary>
    Private Sub SetValidationSuccess(ByRef validation As DRAVOLIODataGridCellEditValidationResult)
        validation = DRAVOLIODataGridCellEditValidationResult.Success
        _validationResult = validation
    End Sub

    ''' <summary>
    ''' Counterpart of SetValidationSuccess for errors; always returns False, which lets each parse
    ''' branch end with a single Return.
    ''' </summary>
    Private Function RejectCommit(ByRef validation As DRAVOLIODataGridCellEditValidationResult, message As String) As Boolean
        validation = DRAVOLIODataGridCellEditValidationResult.Failure(message)
        _validationResult = validation
        Return False
    End Function

    Private Shared Function ResolveInitialEditText(value As Object) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Return Convert.ToString(value, CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Takes the trimmed text: Boolean.TryParse first (case-insensitive "true" or "false"), then
    ''' fixed English and German words and 1 or 0, all compared without case. For example "JA" gives
    ''' True and "Falsch" gives False.
    ''' </summary>
    Private Shared Function TryParseBoolean(value As String, ByRef result As Boolean) As Boolean
        Dim normalized As String = If(value, String.Empty).Trim()
        If Boolean.TryParse(normalized, result) Then
            Return True
        End If

        If String.Equals(normalized, "1", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(normalized, "yes", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(normalized, "y", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(normalized, "ja", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(normalized, "j", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(normalized, "wahr", StringComparison.OrdinalIgnoreCase) Then
            result = True
            Return True
        End If

        If String.Equals(normalized, "0", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(normalized, "no", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(normalized, "n", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(normalized, "nein", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(normalized, "falsch", StringComparison.OrdinalIgnoreCase) Then
            result = False
            Return True
        End If

        ' Unrecognised text leaves result False as well, so a failed parse is never mistaken for a
        ' parsed False.
        result = False
        Return False
    End Function

    ''' <summary>
    ''' Accepts one character after trimming, so " x " yields 'x' but "xy" fails.
    ''' </summary>
    Private Shared Function TryParseChar(value As String, ByRef result As Char) As Boolean
        Dim normalized As String = If(value, String.Empty).Trim()
        If normalized.Length = 1 Then
            result = normalized(0)
            Return True
        End If

        result = ChrW(0)
        Return False
    End Function

End Class

End Namespace
