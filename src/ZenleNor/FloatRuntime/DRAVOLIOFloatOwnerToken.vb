' Identifies a Float owner by a trimmed key compared ordinally. Tokens built from " Panel" and
' "Panel" are therefore equal, while "panel" differs. FromKey is the only way to create one from
' outside, and null, empty or whitespace keys all return the shared Empty instance. Same treats
' Nothing as Empty, so two Nothing tokens, or Nothing and Empty, compare as equal.
Namespace ZenleNor.FloatRuntime

    ''' <summary>
    '''     Token logic dùng để ghi nhận owner khi mở Float.
    '''     Token giữ owner bằng chuỗi ownerKey chuẩn hóa để đi qua runtime, registry
    '''     và diagnostics mà không phụ thuộc vào lifecycle của View hay object sở hữu.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatOwnerToken
        Implements IEquatable(Of DRAVOLIOFloatOwnerToken)

        Private ReadOnly _key As String

        ''' <summary>
        ''' A shared sentinel whose key normalizes to an empty string, so its IsEmpty is True.
        ''' </summary>
        Friend Shared ReadOnly Empty As DRAVOLIOFloatOwnerToken = New DRAVOLIOFloatOwnerToken(String.Empty)

        ''' <summary>
        ''' The private constructor normalizes the key as well, so every instance stores a trimmed,
        ''' non-null key.
        ''' </summary>
        Private Sub New(key As String)
            _key = NormalizeKey(key)
        End Sub

        Friend ReadOnly Property Key As String
            Get
                Return _key
            End Get
        End Property

        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return String.IsNullOrEmpty(_key)
            End Get
        End Property

        Friend Shared Function FromKey(ownerKey As String) As DRAVOLIOFloatOwnerToken
            Dim safeKey As String = NormalizeKey(ownerKey)
            If safeKey.Length = 0 Then
                Return Empty
            End If

            Return New DRAVOLIOFloatOwnerToken(safeKey)
        End Function

        ''' <summary>
        ''' Nothing becomes an empty string. Otherwise only leading and trailing white space is
        ''' removed, and letter case is left alone.
        ''' </summary>
        Friend Shared Function NormalizeKey(ownerKey As String) As String
            If ownerKey Is Nothing Then
                Return String.Empty
            End If

            Return ownerKey.Trim()
        End Function

        Friend Shared Function Same(left As DRAVOLIOFloatOwnerToken, right As DRAVOLIOFloatOwnerToken) As Boolean
            Dim safeLeft = If(left, Empty)
            Dim safeRight = If(right, Empty)
            Return safeLeft.Equals(safeRight)
        End Function

        ''' <summary>
        ''' The comparison is ordinal and case-sensitive. A Nothing argument gives False here,
        ''' unlike in Same.
        ''' </summary>
        Public Overloads Function Equals(other As DRAVOLIOFloatOwnerToken) As Boolean Implements IEquatable(Of DRAVOLIOFloatOwnerToken).Equals
            If other Is Nothing Then
                Return False
            End If

            Return String.Equals(_key, other._key, StringComparison.Ordinal)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, DRAVOLIOFloatOwnerToken))
        End Function

        ''' <summary>
        ''' Hashing uses the same ordinal comparer as Equals, so tokens that are equal also hash
        ''' alike in dictionaries and sets.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return StringComparer.Ordinal.GetHashCode(_key)
        End Function

        Public Overrides Function ToString() As String
            Return _key
        End Function

    End Class

End Namespace
