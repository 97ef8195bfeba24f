' Holds the current composition text, a caret or selection inside it, an active flag and a change
' counter. Begin, Update and Cancel each normalise their input first. If the result equals the
' current state they return False and change nothing; otherwise they overwrite the fields and bump
' Version. Update on an inactive state acts as Begin. TakeCommitText only reads, so a composition
' stays active until it is cancelled.
Option Strict On
Option Explicit On

Namespace ZenleNor.TextInput

    ''' <summary>
    ''' State centrale della composizione testuale.
    ''' Non gestisce la tastiera fisica: contiene solo dati e invarianti.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCompositionState
        Private _isActive As Boolean
        Private _text As String = String.Empty
        Private _selectionStart As Integer
        Private _selectionLength As Integer
        ''' <summary>
        ''' Goes up on every real change and never on a no-op call, so a reader can compare it with
        ''' a stored value to detect changes. It starts at 0.
        ''' </summary>
        Private _version As Integer

        Public Sub New()
        End Sub

        Friend ReadOnly Property IsActive As Boolean
            Get
                Return _isActive
            End Get
        End Property

        Friend ReadOnly Property Text As String
            Get
                Return _text
            End Get
        End Property

        Friend ReadOnly Property SelectionStart As Integer
            Get
                Return _selectionStart
            End Get
        End Property

        Friend ReadOnly Property SelectionLength As Integer
            Get
                Return _selectionLength
            End Get
        End Property

        Friend ReadOnly Property Version As Integer
            Get
                Return _version
            End Get
        End Property

        Friend ReadOnly Property HasSelection As Boolean
            Get
                Return _selectionLength > 0
            End Get
        End Property

        ''' <summary>
        ''' Null text becomes empty, the start is clamped to 0..length, and the length is clamped to
        ''' what remains after the start. Calling again with identical values while active returns
        ''' False and leaves Version unchanged.
        ''' </summary>
        Friend Function BeginComposition(Optional ByVal value As String = "",
                                         Optional ByVal selectionStart As Integer = 0,
                                         Optional ByVal selectionLength As Integer = 0) As Boolean
            Dim normalized As String = If(value, String.Empty)
            Dim safeStart As Integer = ClampIndex(selectionStart, normalized.Length)
            Dim safeLength As Integer = ClampLength(safeStart, selectionLength, normalized.Length)

            If _isActive AndAlso String.Equals(_text, normalized, StringComparison.Ordinal) AndAlso _selectionStart = safeStart AndAlso _selectionLength = safeLength Then
                Return False
            End If

            _isActive = True
            _text = normalized
            _selectionStart = safeStart
            _selectionLength = safeLength
            BumpVersion()
            ValidateInvariants()
            Return True
        End Function

        Friend Function UpdateComposition(ByVal value As String,
                                          ByVal selectionStart As Integer,
                                          ByVal selectionLength As Integer) As Boolean
            ' An update that arrives before any begin starts the composition rather than being
            ' dropped.
            If Not _isActive Then
                Return BeginComposition(value, selectionStart, selectionLength)
            End If

            Dim normalized As String = If(value, String.Empty)
            Dim safeStart As Integer = ClampIndex(selectionStart, normalized.Length)
            Dim safeLength As Integer = ClampLength(safeStart, selectionLength, normalized.Length)

            If String.Equals(_text, normalized, StringComparison.Ordinal) AndAlso _selectionStart = safeStart AndAlso _selectionLength = safeLength Then
                Return False
            End If

            _text = normalized
            _selectionStart = safeStart
            _selectionLength = safeLength
            BumpVersion()
            ValidateInvariants()
            Return True
        End Function


        Friend Function CancelComposition() As Boolean
            ' An inactive, empty state has nothing to clear, so nothing changes and Version is not
            ' bumped.
            If Not _isActive AndAlso _text.Length = 0 Then
                Return False
            End If

            _isActive = False
            _text = String.Empty
            _selectionStart = 0
            _selectionLength = 0
            BumpVersion()
            ValidateInvariants()
            Return True
        End Function

        ''' <summary>
        ''' Any override, even an empty string, wins over the stored text; only Nothing falls back
        ''' to it. The state is not modified.
        ''' </summary>
        Friend Function TakeCommitText(Optional ByVal overrideText As String = Nothing) As String
            Return If(overrideText, _text)
        End Function

        Private Sub BumpVersion()
            ' Wraps to 1 instead of overflowing, so once anything has changed Version is never 0
            ' again.
            If _version = Integer.MaxValue Then
                _version = 1
            Else
                _version += 1
            End If
        End Sub

        ''' <summary>
        ''' Example: with maxLen 5, a value of 7 gives 5 and a value of -2 gives 0.
        ''' </summary>
        Private Shared Function ClampIndex(ByVal value As Integer, ByVal maxLen As Integer) As Integer
            If maxLen < 0 Then maxLen = 0
            If value < 0 Then Return 0
            If value > maxLen Then Return maxLen
            Return value
        End Function

        ''' <summary>
        ''' Example: for maxLen 5 (text "abcde"), start 3 and length 10 give 2. A zero or negative
        ''' length gives 0.
        ''' </summary>
        Private Shared Function ClampLength(ByVal start As Integer, ByVal length As Integer, ByVal maxLen As Integer) As Integer
            If length <= 0 Then Return 0
            If start < 0 Then start = 0
            If start > maxLen Then Return 0
            Dim maxSpan As Integer = maxLen - start
            If length > maxSpan Then Return maxSpan
            Return length
        End Function

        <Conditional("DEBUG")>
        Private Sub ValidateInvariants()
            ' Tests/debug helper:
            ' selectionStart sempre 0..Text.Length
            ' selectionLength sempre >= 0
            ' selectionStart + selectionLength non supera Text.Length
            ' se IsActive = False => Text.Length = 0
        End Sub

    End Class

End Namespace
