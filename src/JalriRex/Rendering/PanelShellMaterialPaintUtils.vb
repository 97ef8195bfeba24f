' Static helpers for the panel materials. They build a rounded rectangle with a clamped uniform
' radius, change or blend colours, map a level from 1 to 6 onto a numeric range, and read surface
' and accent colours from a theme, with fixed fallbacks when no theme is given. Each result is
' computed from the arguments alone; the class holds no state and has no public constructor.
Imports SkiaSharp
Imports JalriRex.Theming

Namespace JalriRex.Rendering

    Friend NotInheritable Class PanelShellMaterialPaintUtils

        Private Sub New()
        End Sub

        Public Shared Function RoundRect(rectPx As SKRect,
                                         radiusPx As Single) As SKRoundRect
            ' A new SKRoundRect is returned on each call, and the caller owns it.
            Dim shape As New SKRoundRect()

            Dim r As Single = radiusPx
            ' NaN, infinite or negative radii fall back to square corners.
            If Single.IsNaN(r) OrElse Single.IsInfinity(r) OrElse r < 0.0F Then r = 0.0F

            ' The radius is capped at half the shorter side so the corner arcs fit; a 100×40 rect
            ' with radius 30 gets 20. A rect with a negative side yields 0.
            Dim maxRadius As Single = Math.Max(0.0F, Math.Min(rectPx.Width,
                                                              rectPx.Height) * 0.5F)
            If r > maxRadius Then r = maxRadius

            shape.SetRectRadii(rectPx,
                               New SKPoint() {
                                   New SKPoint(r, r),
                                   New SKPoint(r, r),
                                   New SKPoint(r, r),
                                   New SKPoint(r, r)
                               })
            Return shape
        End Function

        ''' <summary>
        ''' Keeps the RGB channels and replaces only alpha; the materials use alpha 0 to make the
        ''' transparent end of a glow gradient.
        ''' </summary>
        Public Shared Function WithAlpha(color As SKColor,
                                         alpha As Byte) As SKColor
            Return New SKColor(color.Red, color.Green, color.Blue, alpha)
        End Function

        Public Shared Function Mix(a As SKColor,
                                   b As SKColor,
                                   amountB As Single,
                                   Optional alpha As Byte? = Nothing) As SKColor
            ' amountB is forced into 0..1, with NaN and infinity counting as 0, so each channel
            ' ends between the values of a and b.
            If Single.IsNaN(amountB) OrElse Single.IsInfinity(amountB) Then amountB = 0.0F
            If amountB < 0.0F Then amountB = 0.0F
            If amountB > 1.0F Then amountB = 1.0F

            Dim amountA As Single = 1.0F - amountB
            ' Each channel is a weighted sum converted by CInt, which rounds halves to even. For a
            ' = (0,0,0,255), b = (200,100,50,55) and amountB 0.25, the result is red 50, green 25,
            ' blue 12 (from 12.5) and alpha 205.
            Dim red As Byte = ClampByte(CInt((a.Red * amountA) + (b.Red * amountB)))
            Dim green As Byte = ClampByte(CInt((a.Green * amountA) + (b.Green * amountB)))
            Dim blue As Byte = ClampByte(CInt((a.Blue * amountA) + (b.Blue * amountB)))
            ' A given alpha overrides the blended one.
            Dim finalAlpha As Byte = If(alpha.HasValue,
                                        alpha.Value,
                                        ClampByte(CInt((a.Alpha * amountA) + (b.Alpha * amountB))))

            Return New SKColor(red, green, blue, finalAlpha)
        End Function

        ''' <summary>
        ''' level is clamped to 1..6 and mapped linearly: 1 gives minValue and 6 gives maxValue.
        ''' Level 3 with a range of 0.2..0.7 gives 0.2 + 0.4 × 0.5 = 0.4.
        ''' </summary>
        Public Shared Function LevelFactor(level As Integer,
                                           minValue As Single,
                                           maxValue As Single) As Single
            If level < 1 Then level = 1
            If level > 6 Then level = 6
            Return minValue + ((level - 1) / 5.0F) * (maxValue - minValue)
        End Function

        ''' <summary>
        ''' When theme is Nothing, this and the following readers return fixed built-in colours
        ''' instead of reading the theme.
        ''' </summary>
        Public Shared Function SurfaceTop(theme As IPanelShellTheme) As SKColor
            Return If(theme Is Nothing,
                      New SKColor(238, 244, 249, 245),
                      theme.Surface.Top)
        End Function

        Public Shared Function SurfaceMid(theme As IPanelShellTheme) As SKColor
            Return If(theme Is Nothing,
                      New SKColor(225, 234, 242, 244),
                      theme.Surface.Mid)
        End Function

        Public Shared Function SurfaceBottom(theme As IPanelShellTheme) As SKColor
            Return If(theme Is Nothing,
                      New SKColor(211, 223, 234, 242),
                      theme.Surface.Bottom)
        End Function

        Public Shared Function Accent(theme As IPanelShellTheme) As SKColor
            Return If(theme Is Nothing,
                      New SKColor(86, 155, 226, 255),
                      theme.Text.Accent)
        End Function

        Private Shared Function ClampByte(value As Integer) As Byte
            If value < 0 Then Return 0
            If value > 255 Then Return 255
            Return CByte(value)
        End Function

    End Class

End Namespace
