' Wraps a trimmed owner key in an immutable token that is compared by ordinal string equality. One
' shared instance stands for the empty key. Outside code gets tokens from GlobalOwner or
' FromOwnerKey. Both null and whitespace-only keys map to GlobalOwner.
Namespace ZenleNor.Composition
Friend NotInheritable Class DRAVOLIOCompositionScrollOwnerToken
    Implements IEquatable(Of DRAVOLIOCompositionScrollOwnerToken)

    Private ReadOnly _key As String

    Friend Shared ReadOnly GlobalOwner As New DRAVOLIOCompositionScrollOwnerToken(String.Empty)

    Private Sub New(key As String)
        _key = NormalizeKey(key)
    End Sub

    Friend ReadOnly Property Key As String
        Get
            Return _key
        End Get
    End Property

    Friend ReadOnly Property IsGlobal As Boolean
        Get
            Return String.IsNullOrEmpty(_key)
        End Get
    End Property

    Friend Shared Function FromOwnerKey(ownerKey As String) As DRAVOLIOCompositionScrollOwnerToken
        Dim normalized As String = NormalizeKey(ownerKey)
        ' Whitespace-only input trims to empty here, so it reuses GlobalOwner instead of
        ' allocating. For example, "  " and Nothing both yield GlobalOwner.
        If normalized.Length = 0 Then
            Return GlobalOwner
        End If

        Return New DRAVOLIOCompositionScrollOwnerToken(normalized)
    End Function

    Friend Shared Function [Same](left As DRAVOLIOCompositionScrollOwnerToken, right As DRAVOLIOCompositionScrollOwnerToken) As Boolean
        ' A null on either side counts as the global owner, so Same(Nothing, GlobalOwner) is True.
        Dim leftToken As DRAVOLIOCompositionScrollOwnerToken = If(left, GlobalOwner)
        Dim rightToken As DRAVOLIOCompositionScrollOwnerToken = If(right, GlobalOwner)
        Return leftToken.Equals(rightToken)
    End Function

    Friend Shared Function NormalizeKey(ownerKey As String) As String
        Return If(ownerKey Is Nothing, String.Empty, ownerKey.Trim())
    End Function

    Public Overloads Function Equals(other As DRAVOLIOCompositionScrollOwnerToken) As Boolean _
        Implements IEquatable(Of DRAVOLIOCompositionScrollOwnerToken).Equals
        If other Is Nothing Then Return False
        ' Ordinal comparison is case-sensitive, so "Grid" and "grid" are different owners.
        ' GetHashCode uses the same ordinal comparer, so equal tokens hash alike.
        Return String.Equals(_key, other._key, StringComparison.Ordinal)
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' TryCast turns non-token objects into Nothing, which the typed overload reports as
        ' unequal.
        Return Equals(TryCast(obj, DRAVOLIOCompositionScrollOwnerToken))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return StringComparer.Ordinal.GetHashCode(_key)
    End Function

    Public Overrides Function ToString() As String
        Return _key
    End Function
End Class
End Namespace
