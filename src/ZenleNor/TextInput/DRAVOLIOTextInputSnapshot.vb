' Snapshots are built from text, caret, selection and anchor indices plus an optional scroll
' offset. DRAVOLIOTextInputState.ApplySnapshot restores text and indices from a snapshot and
' clamps them; it does not read the scroll offset.
Namespace ZenleNor.TextInput
    ''' <summary>
    ''' Immutable copy of editor state. Equality compares text ordinally, indices exactly, and
    ''' scroll offset at 0.01 px resolution.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputSnapshot
        Implements IEquatable(Of DRAVOLIOTextInputSnapshot)

        Friend ReadOnly Property Text As String
        Friend ReadOnly Property CaretIndex As Integer
        Friend ReadOnly Property SelectionStart As Integer
        Friend ReadOnly Property SelectionLength As Integer
        Friend ReadOnly Property SelectionAnchor As Integer
        Friend ReadOnly Property ScrollOffsetPx As Single

        Friend Sub New(text As String,
                       caretIndex As Integer,
                       selectionStart As Integer,
                       selectionLength As Integer,
                       selectionAnchor As Integer,
                       Optional scrollOffsetPx As Single = 0.0F)
            ' Nothing text is stored as an empty string. Indices are stored unchecked, so they may
            ' lie outside the text until a consumer clamps them.
            _Text = If(text, String.Empty)
            _CaretIndex = caretIndex
            _SelectionStart = selectionStart
            _SelectionLength = selectionLength
            _SelectionAnchor = selectionAnchor
            _ScrollOffsetPx = scrollOffsetPx
        End Sub

        Public Overloads Function Equals(other As DRAVOLIOTextInputSnapshot) As Boolean Implements IEquatable(Of DRAVOLIOTextInputSnapshot).Equals
            If other Is Nothing Then Return False

            ' Scroll offsets are compared at 0.01 px resolution, rounded the same way as in
            ' GetHashCode, so small float drift does not usually make two snapshots differ.
            Return String.Equals(Text, other.Text, StringComparison.Ordinal) AndAlso
                   CaretIndex = other.CaretIndex AndAlso
                   SelectionStart = other.SelectionStart AndAlso
                   SelectionLength = other.SelectionLength AndAlso
                   SelectionAnchor = other.SelectionAnchor AndAlso
                   CInt(ScrollOffsetPx * 100.0F) = CInt(other.ScrollOffsetPx * 100.0F)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' Any object that is not a snapshot casts to Nothing and so compares unequal.
            Return Equals(TryCast(obj, DRAVOLIOTextInputSnapshot))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Each step masks the running Long to its low 32 bits before multiplying by 31, so the
            ' product cannot overflow a Long. The scroll term uses the same CInt scaling as
            ' Equals, so equal snapshots always get equal hashes.
            Dim hash As Long = (17 * 31) Xor If(Text Is Nothing, 0, Text.GetHashCode())
            hash = ((hash And &HFFFFFFFFL) * 31) Xor CaretIndex
            hash = ((hash And &HFFFFFFFFL) * 31) Xor SelectionStart
            hash = ((hash And &HFFFFFFFFL) * 31) Xor SelectionLength
            hash = ((hash And &HFFFFFFFFL) * 31) Xor SelectionAnchor
            hash = ((hash And &HFFFFFFFFL) * 31) Xor CInt(ScrollOffsetPx * 100.0F)
            ' The first four bytes of the Long are read back as an Integer; on little-endian
            ' machines these are its low 32 bits.
            Return BitConverter.ToInt32(BitConverter.GetBytes(hash), 0)
        End Function
    End Class
End Namespace
