' Provides stateless drawing helpers for surface materials. They build a rounded rectangle with a
' bounded radius, replace or blend colors, map a strength level onto a value range, and read body
' colors from a surface theme profile, with fixed fallback colors when the profile is null.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialPaintUtils

        Private Sub New()
        End Sub

        Friend Shared Function RoundRect(rectPx As SKRect, radiusPx As Single) As SKRoundRect
            Dim rr As New SKRoundRect()
            Dim r As Single = radiusPx

            If Single.IsNaN(r) OrElse Single.IsInfinity(r) OrElse r < 0.0F Then
                r = 0.0F
            End If

            ' The radius is limited to half the shorter side, so for a 40×20 rect a requested 15
            ' becomes 10 and the ends are fully round; a negative width or height makes the limit
            ' 0.
            Dim maxRadius As Single = Math.Max(0.0F, Math.Min(rectPx.Width, rectPx.Height) * 0.5F)

            If r > maxRadius Then
                r = maxRadius
            End If

            ' All four corners get the same circular radius.
            rr.SetRectRadii(
                rectPx,
                New SKPoint() {
                    New SKPoint(r, r),
                    New SKPoint(r, r),
                    New SKPoint(r, r),
                    New SKPoint(r, r)
                }
            )

            Return rr
        End Function

        ''' <summary>
        ''' Keeps the RGB channels and replaces only alpha.
        ''' </summary>
        Friend Shared Function WithAlpha(color As SKColor, alpha As Byte) As SKColor
            Return New SKColor(color.Red, color.Green, color.Blue, alpha)
        End Function

        ''' <summary>
        ''' Blends linearly from a toward b by amountB, which is clamped to 0–1, with NaN or
        ''' infinity treated as 0 (pure a). With a red of 200, b red of 100 and amountB 0.25, the
        ''' result is round(150 + 25) = 175.
        ''' </summary>
        Friend Shared Function Mix(a As SKColor,
                                   b As SKColor,
                                   amountB As Single,
                                   Optional alpha As Byte? = Nothing) As SKColor
            Dim t As Single = amountB

            If Single.IsNaN(t) OrElse Single.IsInfinity(t) Then
                t = 0.0F
            End If

            If t < 0.0F Then
                t = 0.0F
            End If

            If t > 1.0F Then
                t = 1.0F
            End If

            Dim u As Single = 1.0F - t

            Dim r As Byte = ClampByte(CInt(Math.Round(a.Red * u + b.Red * t)))
            Dim g As Byte = ClampByte(CInt(Math.Round(a.Green * u + b.Green * t)))
            Dim bb As Byte = ClampByte(CInt(Math.Round(a.Blue * u + b.Blue * t)))
            Dim cc As Byte

            ' A supplied alpha replaces the blended alpha entirely; otherwise alpha blends like
            ' the color channels.
            If alpha.HasValue Then
                cc = alpha.Value
            Else
                cc = ClampByte(CInt(Math.Round(a.Alpha * u + b.Alpha * t)))
            End If

            Return New SKColor(r, g, bb, cc)
        End Function

        ''' <summary>
        ''' Clamps the level to 1–6 and maps it linearly from minValue to maxValue. Level 3 with a
        ''' range of 0.2–0.7 gives t = 0.4 and 0.2 + 0.5 × 0.4 = 0.4. Passing minValue above
        ''' maxValue makes the result fall as the level rises.
        ''' </summary>
        Friend Shared Function LevelFactor(level As Integer,
                                           minValue As Single,
                                           maxValue As Single) As Single
            Dim safeLevel As Integer = level

            If safeLevel < 1 Then
                safeLevel = 1
            End If

            If safeLevel > 6 Then
                safeLevel = 6
            End If

            Dim t As Single = CSng(safeLevel - 1) / 5.0F
            Return minValue + (maxValue - minValue) * t
        End Function

        ''' <summary>
        ''' SurfaceTop, SurfaceMid, SurfaceBottom and Accent return the profile's Material colors,
        ''' or a fixed color each when the profile is null.
        ''' </summary>
        Friend Shared Function SurfaceTop(profile As DRAVOLIOSurfaceThemeProfile) As SKColor
            If profile Is Nothing Then
                Return New SKColor(238, 244, 249, 245)
            End If

            Return profile.Material.Top
        End Function

        Friend Shared Function SurfaceMid(profile As DRAVOLIOSurfaceThemeProfile) As SKColor
            If profile Is Nothing Then
                Return New SKColor(225, 234, 242, 244)
            End If

            Return profile.Material.Mid
        End Function

        Friend Shared Function SurfaceBottom(profile As DRAVOLIOSurfaceThemeProfile) As SKColor
            If profile Is Nothing Then
                Return New SKColor(211, 223, 234, 242)
            End If

            Return profile.Material.Bottom
        End Function

        Friend Shared Function Accent(profile As DRAVOLIOSurfaceThemeProfile) As SKColor
            If profile Is Nothing Then
                Return New SKColor(86, 155, 226, 255)
            End If

            Return profile.Material.Accent
        End Function

        ''' <summary>
        ''' Clamps to 0–255 before the byte conversion so CByte cannot overflow.
        ''' </summary>
        Private Shared Function ClampByte(value As Integer) As Byte
            If value < 0 Then
                Return 0
            End If

            If value > 255 Then
                Return 255
            End If

            Return CByte(value)
        End Function

    End Class
End Namespace
