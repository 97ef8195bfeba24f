' Tracks the IME preedit text and the selection inside it, and bumps a version counter on every
' real change so consumers can detect changes cheaply. Begin and Update normalise their inputs
' (Nothing becomes empty, and the selection is clamped into the text) and return False when
' nothing would change. Update falls back to Begin when no composition is active. Cancel clears
' everything, while TakeCommitText only reads the text and leaves clearing to the caller.
Namespace JalriRex.TextInput

    ''' <summary>
    ''' Holds composition/preedit text state for IME input pipelines.
    ''' Commit is controller-owned: this state only tracks pending composition.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCompositionState

        Private _isActive As Boolean
        Private _text As String = String.Empty
        Private _selectionStart As Integer
        Private _selectionLength As Integer
        ''' <summary>
        ''' Change counter that starts at 0 and only moves through BumpVersion.
        ''' </summary>
        Private _version As Integer

        Public ReadOnly Property IsActive As Boolean
            Get
                Return _isActive
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return _text
            End Get
        End Property

        Public ReadOnly Property SelectionStart As Integer
            Get
                Return _selectionStart
            End Get
        End Property

        Public ReadOnly Property SelectionLength As Integer
            Get
                Return _selectionLength
            End Get
        End Property

        Public ReadOnly Property Version As Integer
            Get
                Return _version
            End Get
        End Property

        Public ReadOnly Property HasSelection As Boolean
            Get
                Return _selectionLength > 0
            End Get
        End Property

        ''' <summary>
        ''' Returns True when the state changed. Calling it while already active with identical
        ''' normalised text and selection is a no-op, so a repeated Begin does not bump the version.
        ''' </summary>
        Public Function BeginComposition(Optional value As String = "", Optional selectionStart As Integer = 0, Optional selectionLength As Integer = 0) As Boolean
            Dim text = If(value, String.Empty)
            Dim start = ClampIndex(selectionStart, text.Length)
            ' Example: text "abc" with start 5 and length 2 clamps start to 3 and length to 0.
            Dim length = ClampLength(start, selectionLength, text.Length)

            If _isActive AndAlso String.Equals(_text, text, StringComparison.Ordinal) AndAlso
               _selectionStart = start AndAlso _selectionLength = length Then
                Return False
            End If

            _isActive = True
            _text = text
            _selectionStart = start
            _selectionLength = length
            BumpVersion()
            Return True
        End Function

        Public Function UpdateComposition(value As String, selectionStart As Integer, selectionLength As Integer) As Boolean
            If Not _isActive Then
                ' An update arriving with no active composition starts one instead of being
                ' dropped.
                Return BeginComposition(value, selectionStart, selectionLength)
            End If

            Dim text = If(value, String.Empty)
            Dim start = ClampIndex(selectionStart, text.Length)
            Dim length = ClampLength(start, selectionLength, text.Length)

            If String.Equals(_text, text, StringComparison.Ordinal) AndAlso
               _selectionStart = start AndAlso _selectionLength = length Then
                Return False
            End If

            _text = text
            _selectionStart = start
            _selectionLength = length
            BumpVersion()
            Return True
        End Function

        Public Function CancelComposition() As Boolean
            ' Returns False only when already inactive with empty text. An active composition with
            ' empty text is still cleared and versioned.
            If Not _isActive AndAlso _text.Length = 0 Then Return False
            _isActive = False
            _text = String.Empty
            _selectionStart = 0
            _selectionLength = 0
            BumpVersion()
            Return True
        End Function

        ''' <summary>
        ''' A pure read that does not deactivate or clear the composition, so ending the preedit
        ''' takes a separate CancelComposition call. Any non-Nothing override, even empty, wins over
        ''' the pending text.
        ''' </summary>
        Public Function TakeCommitText(Optional overrideText As String = Nothing) As String
            Return If(overrideText IsNot Nothing, overrideText, _text)
        End Function

        Private Sub BumpVersion()
            ' Wraps to 1 instead of overflowing, so after wrap-around the counter never returns to
            ' its initial 0.
            If _version = Integer.MaxValue Then
                _version = 1
            Else
                _version += 1
            End If
        End Sub

        Private Shared Function ClampIndex(value As Integer, maxLen As Integer) As Integer
            If maxLen < 0 Then maxLen = 0
            If value < 0 Then Return 0
            If value > maxLen Then Return maxLen
            Return value
        End Function

        ''' <summary>
        ''' Cuts the length to what fits after start. For example, start 3, length 10 and maxLen 5
        ''' give 2. Non-positive lengths, or a start past the end, give 0.
        ''' </summary>
        Private Shared Function ClampLength(start As Integer, length As Integer, maxLen As Integer) As Integer
            If length <= 0 Then Return 0
            If start < 0 Then start = 0
            If start > maxLen Then Return 0
            Dim available = maxLen - start
            If length > available Then Return available
            Return length
        End Function

        <Diagnostics.Conditional("DEBUG")>
        Private Sub ValidateInvariants()
            Debug.Assert(Not String.IsNullOrEmpty(_text) OrElse _selectionLength = 0,
                         "Composition with empty text must have zero selection length.")
            Debug.Assert(_selectionStart >= 0 AndAlso _selectionLength >= 0,
                         "Composition selection coordinates must be non-negative.")
        End Sub

    End Class

End Namespace
