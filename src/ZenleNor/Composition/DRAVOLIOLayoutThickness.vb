' Immutable four-edge inset. Values are stored exactly as given, but Horizontal and Vertical count
' NaN, infinite or negative edges as zero, and HasInvalidValues lets callers detect such edges.
' The default structure value, Nothing, equals None.
Imports System
Imports System.ComponentModel

Namespace ZenleNor.Composition
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOLayoutThickness
        Friend Sub New(left As Single, top As Single, right As Single, bottom As Single)
            _Left = left
            _Top = top
            _Right = right
            _Bottom = bottom
        End Sub

        Friend ReadOnly Property Left As Single
        Friend ReadOnly Property Top As Single
        Friend ReadOnly Property Right As Single
        Friend ReadOnly Property Bottom As Single

        ''' <summary>
        ''' For example, a Left of -4 and a Right of 6 give 0 + 6 = 6.
        ''' </summary>
        Friend ReadOnly Property Horizontal As Single
            Get
                Return SafeValue(Left) + SafeValue(Right)
            End Get
        End Property

        Friend ReadOnly Property Vertical As Single
            Get
                Return SafeValue(Top) + SafeValue(Bottom)
            End Get
        End Property

        Friend ReadOnly Property HasInvalidValues As Boolean
            Get
                Return IsInvalid(Left) OrElse IsInvalid(Top) OrElse IsInvalid(Right) OrElse IsInvalid(Bottom)
            End Get
        End Property

        Friend Shared Function SafeValue(value As Single) As Single
            If IsInvalid(value) Then
                Return 0F
            End If
            Return value
        End Function

        ''' <summary>
        ''' Zero is valid; only NaN, infinity and negatives are invalid.
        ''' </summary>
        Friend Shared Function IsInvalid(value As Single) As Boolean
            Return Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0F
        End Function

        Friend Shared Function None() As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(0F, 0F, 0F, 0F)
        End Function

        Friend Shared Function All(value As Single) As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(value, value, value, value)
        End Function

        ''' <summary>
        ''' The horizontal value goes to both Left and Right, and the vertical value to both Top and
        ''' Bottom.
        ''' </summary>
        Friend Shared Function Symmetric(horizontal As Single, vertical As Single) As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(horizontal, vertical, horizontal, vertical)
        End Function
    End Structure
End Namespace
