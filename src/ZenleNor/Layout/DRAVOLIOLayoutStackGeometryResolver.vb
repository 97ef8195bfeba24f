' Computes placement offsets and rectangles for children of Stack and Wrap layouts.
' ResolveMainOffset turns leftover main-axis space into a start offset for the whole run.
' ResolveCrossAxisBounds sizes and aligns one child on the cross axis and returns its full
' rectangle, swapping axes when the main axis is vertical. Lengths are clamped to non-negative
' finite values, while coordinates may be negative but must be finite.
Imports System.ComponentModel

Namespace ZenleNor.Layout

    ''' <summary>
    ''' Internal geometry resolver for Stack/Wrap layout slot placement.
    ''' It isolates main-axis alignment and cross-axis alignment math from layout slot orchestration.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutStackGeometryResolver
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Leftover of 40 gives Center 20 and End 40; Start and any other value give 0. Negative or
        ''' non-finite leftover, as when children overflow, is clamped to 0, so alignment never
        ''' shifts the run backward.
        ''' </summary>
        Friend Shared Function ResolveMainOffset(extraPrimary As Single, alignment As DRAVOLIOLayoutMainAlignment) As Single
            Dim extra As Single = SafeLength(extraPrimary)

            If alignment = DRAVOLIOLayoutMainAlignment.Center Then
                Return extra * 0.5F
            End If

            If alignment = DRAVOLIOLayoutMainAlignment.End Then
                Return extra
            End If

            Return 0.0F
        End Function

        Friend Shared Function ResolveCrossAxisBounds(
            crossStart As Single,
            primaryStart As Single,
            crossAvailable As Single,
            primaryLength As Single,
            desiredCrossLength As Single,
            alignment As DRAVOLIOLayoutCrossAlignment,
            verticalPrimaryAxis As Boolean) As SkiaSharp.SKRect

            Dim crossStartSafe As Single = SafeCoordinate(crossStart)
            Dim primaryStartSafe As Single = SafeCoordinate(primaryStart)
            Dim crossAvailableSafe As Single = SafeLength(crossAvailable)
            Dim primaryLengthSafe As Single = SafeLength(primaryLength)

            ' A desired length larger than the available cross space is clipped to the available
            ' length; for example, 150 in 100 becomes 100.
            Dim desired As Single = SafeLength(desiredCrossLength)
            Dim crossLength As Single = Math.Min(desired, crossAvailableSafe)

            Dim normalizedAlignment = NormalizeAlignment(alignment)
            ' Stretch ignores the desired length and always fills the whole cross space.
            If normalizedAlignment = DRAVOLIOLayoutCrossAlignment.Stretch Then
                crossLength = crossAvailableSafe
            End If

            ' Example: crossStart 10, available 100, length 30 and Center give an origin of
            ' 10+35=45, so the cross span is 45..75.
            Dim resolvedCrossStart As Single = ResolveCrossOrigin(crossStartSafe, crossAvailableSafe, crossLength, normalizedAlignment)

            ' On a vertical main axis the cross axis is X, so the cross values become the
            ' rectangle's left and right edges and the primary values become its top and bottom.
            If verticalPrimaryAxis Then
                Return New SkiaSharp.SKRect(
                    resolvedCrossStart,
                    primaryStartSafe,
                    resolvedCrossStart + crossLength,
                    primaryStartSafe + primaryLengthSafe)
            End If

            Return New SkiaSharp.SKRect(
                primaryStartSafe,
                resolvedCrossStart,
                primaryStartSafe + primaryLengthSafe,
                resolvedCrossStart + crossLength)
        End Function

        Private Shared Function ResolveCrossOrigin(crossStart As Single, crossAvailable As Single, crossLength As Single, alignment As DRAVOLIOLayoutCrossAlignment) As Single
            Dim extra As Single = Math.Max(0.0F, SafeLength(crossAvailable) - SafeLength(crossLength))

            If alignment = DRAVOLIOLayoutCrossAlignment.Center Then
                Return crossStart + (extra * 0.5F)
            End If

            If alignment = DRAVOLIOLayoutCrossAlignment.End Then
                Return crossStart + extra
            End If

            Return crossStart
        End Function

        ''' <summary>
        ''' Undefined enum values fall back to Start, so a bad cast places the child at the cross
        ''' start instead of leaving its position undefined.
        ''' </summary>
        Private Shared Function NormalizeAlignment(value As DRAVOLIOLayoutCrossAlignment) As DRAVOLIOLayoutCrossAlignment
            If [Enum].IsDefined(GetType(DRAVOLIOLayoutCrossAlignment), value) Then
                Return value
            End If

            Return DRAVOLIOLayoutCrossAlignment.Start
        End Function

        Private Shared Function SafeLength(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' Unlike SafeLength, this keeps negative values, because coordinates left of or above the
        ''' origin are valid.
        ''' </summary>
        Private Shared Function SafeCoordinate(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0.0F
            End If

            Return value
        End Function

    End Class

End Namespace
