Imports SkiaSharp

Namespace JalriRex.Composition

    ''' <summary>
    ''' Lightweight non-painting layout node that reserves space.
    ''' It is intended for layout composition and does not create a visual
    ''' component or entry in the page component graph.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSpacerLayoutNode
        Implements IMASLayoutNode

        Private ReadOnly _preferredWidth As Single
        Private ReadOnly _preferredHeight As Single

        ''' <summary>
        ''' Negative, NaN or infinite sizes are stored as 0.
        ''' </summary>
        Public Sub New(Optional preferredWidth As Single = 0.0F, Optional preferredHeight As Single = 0.0F)
            _preferredWidth = SafeNonNegative(preferredWidth)
            _preferredHeight = SafeNonNegative(preferredHeight)
        End Sub

        ''' <summary>
        ''' Ignores the context, including null, and reports the fixed preferred size. The parent's
        ''' size policy still decides the final size.
        ''' </summary>
        Public Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutNode.Measure
            Return New SKSize(_preferredWidth, _preferredHeight)
        End Function

        Public Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult Implements IMASLayoutNode.Arrange
            ' Intentionally produces no placements.
            Return New DRAVOLIOLayoutArrangeResult()
        End Function

        Private Shared Function SafeNonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function
    End Class

End Namespace
