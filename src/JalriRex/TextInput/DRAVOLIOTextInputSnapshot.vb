' Holds the content, caret, selection, anchor and scroll offset of a text input as an immutable
' value, which a state restores through ApplySnapshot. Equality compares every field, with text
' compared ordinally and scroll offset compared to a hundredth of a pixel. The hash mixes the same
' fields into a non-negative Integer.
Option Strict On
Option Explicit On

Imports System

Namespace JalriRex.TextInput

Friend NotInheritable Class DRAVOLIOTextInputSnapshot
    Implements IEquatable(Of DRAVOLIOTextInputSnapshot)

    Public ReadOnly Property Text As String
    Public ReadOnly Property CaretIndex As Integer
    Public ReadOnly Property SelectionStart As Integer
    Public ReadOnly Property SelectionLength As Integer
    Public ReadOnly Property SelectionAnchor As Integer
    Public ReadOnly Property ScrollOffsetPx As Single

    Public Sub New(text As String,
                   caretIndex As Integer,
                   selectionStart As Integer,
                   selectionLength As Integer,
                   selectionAnchor As Integer,
                   Optional scrollOffsetPx As Single = 0.0F)
        ' Null text is stored as empty. The index fields are kept exactly as given and are only
        ' clamped when a state applies the snapshot.
        _Text = If(text, String.Empty)
        _CaretIndex = caretIndex
        _SelectionStart = selectionStart
        _SelectionLength = selectionLength
        _SelectionAnchor = selectionAnchor
        _ScrollOffsetPx = scrollOffsetPx
    End Sub

    Public Overloads Function Equals(other As DRAVOLIOTextInputSnapshot) As Boolean _
        Implements IEquatable(Of DRAVOLIOTextInputSnapshot).Equals
        If other Is Nothing Then Return False

        ' Text compares ordinally. Scroll offsets that round to the same hundredth of a pixel count as equal.
        Return String.Equals(Me.Text, other.Text, StringComparison.Ordinal) AndAlso
               Me.CaretIndex = other.CaretIndex AndAlso
               Me.SelectionStart = other.SelectionStart AndAlso
               Me.SelectionLength = other.SelectionLength AndAlso
               Me.SelectionAnchor = other.SelectionAnchor AndAlso
               Math.Round(Me.ScrollOffsetPx * 100.0F) = Math.Round(other.ScrollOffsetPx * 100.0F)
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(TryCast(obj, DRAVOLIOTextInputSnapshot))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Built in a Long and masked to 32 bits after each step so multiplying by 31 cannot
        ' overflow, and the last mask clears the sign bit. CInt rounds ties to even, like the
        ' Math.Round in Equals, so snapshots that compare equal get the same hash.
        Dim hash As Long = 17
        hash = ((hash * 31) Xor If(Text Is Nothing, 0, Text.GetHashCode())) And &HFFFFFFFFL
        hash = ((hash * 31) Xor CaretIndex) And &HFFFFFFFFL
        hash = ((hash * 31) Xor SelectionStart) And &HFFFFFFFFL
        hash = ((hash * 31) Xor SelectionLength) And &HFFFFFFFFL
        hash = ((hash * 31) Xor SelectionAnchor) And &HFFFFFFFFL
        hash = ((hash * 31) Xor CInt(ScrollOffsetPx * 100.0F)) And &HFFFFFFFFL
        Return CInt(hash And &H7FFFFFFFL)
    End Function
End Class

End Namespace
