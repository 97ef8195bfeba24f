' Draws a rounded "woven slate" panel in two steps: first a dark shadow shifted below the
' rectangle, then the texture painted into the rectangle. The shadow painter is one shared
' instance, while a texture painter is created and disposed for each call.
Option Strict On
Option Explicit On
Imports SkiaSharp

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOWovenSlateSurface

        Private Shared ReadOnly _shadowPainter As New ZenleNor.Rendering.DRAVOLIOShadowPainter()

        Private Sub New()
        End Sub

        Friend Shared Sub Draw(
            canvas As SKCanvas,
            rectPx As SKRect,
            dpi As Single,
            Optional cornerRadiusDip As Single = 11.0F)

            If canvas Is Nothing OrElse rectPx.IsEmpty OrElse rectPx.Width <= 0 OrElse rectPx.Height <= 0 Then
                Return
            End If

            dpi = General.PixelSnap.SafeDpi(dpi)
            rectPx = General.PixelSnap.SnapRectHalf(rectPx)

            ' Floored at 4 px. For example, the default 11 DIP at dpi 1 gives 11 px, while 2 DIP
            ' gives 4 px.
            Dim outerRadiusPx As Single =
            Math.Max(4.0F, cornerRadiusDip * dpi)

            ' Same width as the panel, but pushed down by 0.8 × dpi at the top and 2.2 × dpi at
            ' the bottom, so more shadow shows below than above.
            Dim shadowRect As New SKRect(
            rectPx.Left,
            rectPx.Top + (0.8F * dpi),
            rectPx.Right,
            rectPx.Bottom + (2.2F * dpi))

            _shadowPainter.DrawShadow(
            canvas,
            shadowRect,
            outerRadiusPx,
            dpi,
            New SKColor(10, 18, 30),
            ZenleNor.Rendering.DRAVOLIOAmbientSurfaceShadowProfiles.ResolveWovenSlate())

            ' Receives the unscaled cornerRadiusDip, so the 4 px floor applied to the shadow
            ' radius does not apply here.
            Using texturePainter As New ZenleNor.Rendering.DRAVOLIOWovenSlateTexturePainter()
                texturePainter.Draw(
                canvas,
                rectPx,
                dpi,
                cornerRadiusDip)
            End Using
        End Sub

    End Class

End Namespace
