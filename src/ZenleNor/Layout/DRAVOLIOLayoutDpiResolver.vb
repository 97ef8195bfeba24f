' Converts lengths and rectangles between logical units and pixels, and picks the scale factor
' when a caller's value is unusable. NormalizeScale decides the scale: a positive finite value
' wins, then the theme context's Dpi if it is positive, then 1.0. The conversion functions pass
' Nothing as the theme, so an unusable scale becomes 1.0 there. Lengths that are NaN or infinite
' are zeroed before they are multiplied or divided.
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Layout
    ''' <summary>
    ''' Internal SizeLayout resolver for DPI/PPI normalization.
    ''' Layout owns the canonical DPI scale and canonical DPI-aware transform.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutDpiResolver
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeScale(value As Single, themeContext As JalriRexContext) As Single
            If value > 0.0F AndAlso Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) Then Return value
            If themeContext IsNot Nothing AndAlso themeContext.Dpi > 0.0F Then Return themeContext.Dpi
            Return 1.0F
        End Function

        Friend Shared Function LogicalToPixel(value As Single, scale As Single) As Single
            Return SanitizeLength(value) * NormalizeScale(scale, Nothing)
        End Function

        Friend Shared Function PixelToLogical(value As Single, scale As Single) As Single
            Dim dpiScale = NormalizeScale(scale, Nothing)
            If dpiScale <= 0.0F Then dpiScale = 1.0F
            Return SanitizeLength(value) / dpiScale
        End Function

        Friend Shared Function LogicalToPixel(rect As SKRect, scale As Single) As SKRect
            ' An empty rectangle returns SKRect.Empty directly instead of having each edge scaled.
            If rect.IsEmpty Then Return SKRect.Empty
            ' Each edge is scaled on its own; (10, 20, 110, 70) at scale 1.5 becomes (15, 30, 165,
            ' 105).
            Return New SKRect(
                LogicalToPixel(rect.Left, scale),
                LogicalToPixel(rect.Top, scale),
                LogicalToPixel(rect.Right, scale),
                LogicalToPixel(rect.Bottom, scale))
        End Function

        Friend Shared Function PixelToLogical(rect As SKRect, scale As Single) As SKRect
            If rect.IsEmpty Then Return SKRect.Empty
            Return New SKRect(
                PixelToLogical(rect.Left, scale),
                PixelToLogical(rect.Top, scale),
                PixelToLogical(rect.Right, scale),
                PixelToLogical(rect.Bottom, scale))
        End Function

        ''' <summary>
        ''' Turns NaN and both infinities into 0, so one bad coordinate becomes 0 and is not carried
        ''' through the multiplication or division.
        ''' </summary>
        Private Shared Function SanitizeLength(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return value
        End Function
    End Class
End Namespace
