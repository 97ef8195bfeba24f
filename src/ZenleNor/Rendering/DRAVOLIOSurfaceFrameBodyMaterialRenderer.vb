' Draws the body of a surface frame and an optional lift highlight near its top, from a rectangle,
' corner radius, DPI scale and a spec object. DrawBody layers up to three passes on one rounded
' rectangle: a vertical three-stop gradient, then a diagonal soft-light wash when the wash color
' is visible, then a screen-blended cold tint band over the upper part, clipped to the body.
' DrawLift paints a separate inset band whose colors are the spec's colors with reduced alpha,
' also clipped to the body shape. Neither method keeps state between calls.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceFrameBodyMaterialRenderer

        ''' <summary>
        ''' The private constructor leaves only the shared methods usable.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Sub DrawBody(canvas As SKCanvas,
                                   r As SKRect,
                                   radius As Single,
                                   dpi As Single,
                                   spec As DRAVOLIOSurfaceFrameBodySpec)
            If canvas Is Nothing Then
                Return
            End If

            ' Rectangles one pixel or less wide or tall are skipped entirely, including the wash
            ' and tint passes.
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then
                Return
            End If

            Using bodyPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }
                ' The middle color sits at 46% of the height, just above centre; Clamp holds the
                ' end colors at the rect's top and bottom edges.
                Using bodyShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(r.Left, r.Top),
                    New SKPoint(r.Left, r.Bottom),
                    New SKColor() {
                        spec.TopColor,
                        spec.MidColor,
                        spec.BottomColor
                    },
                    New Single() {
                        0.0F,
                        0.46F,
                        1.0F
                    },
                    SKShaderTileMode.Clamp
                )
                    bodyPaint.Shader = bodyShader

                    canvas.DrawRoundRect(
                        r,
                        radius,
                        radius,
                        bodyPaint
                    )
                End Using
            End Using

            ' A fully transparent wash color skips the whole pass, including creating its shader.
            If spec.WashColor.Alpha > 0 Then
                Using washPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .BlendMode = SKBlendMode.SoftLight
                }
                    ' The wash runs diagonally from the top-left to the bottom-right corner and
                    ' fades to transparent; SoftLight blending shifts the body's tones under it
                    ' rather than covering them.
                    Using washShader As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(r.Left, r.Top),
                        New SKPoint(r.Right, r.Bottom),
                        New SKColor() {
                            spec.WashColor,
                            SKColors.Transparent
                        },
                        New Single() {
                            0.0F,
                            1.0F
                        },
                        SKShaderTileMode.Clamp
                    )
                        washPaint.Shader = washShader

                        canvas.DrawRoundRect(
                            r,
                            radius,
                            radius,
                            washPaint
                        )
                    End Using
                End Using
            End If

            ' The tint needs the flag set and both the color's own alpha and ColdTintAlpha above
            ' zero; the paint uses the tint color with its alpha replaced by ColdTintAlpha.
            If spec.DrawColdTint AndAlso
               spec.ColdTintColor.Alpha > 0 AndAlso
               spec.ColdTintAlpha > 0 Then

                Using tintPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .BlendMode = SKBlendMode.Screen,
                    .Color = Global.ZenleNor.Values.ColorMath.WithAlpha(spec.ColdTintColor, spec.ColdTintAlpha)
                }
                    ' The band spans the full width from the top and is the larger of 8 px × dpi
                    ' and 42% of the height; at dpi 1 a 100 px body gives 42 px, a 15 px body
                    ' gives 8 px.
                    Dim tintRect As New SKRect(
                        r.Left,
                        r.Top,
                        r.Right,
                        r.Top + Math.Max(8.0F * dpi, r.Height * 0.42F)
                    )

                    ' Save before clipping so the matching Restore removes the clip and later
                    ' drawing on this canvas is not confined to the body shape.
                    canvas.Save()

                    ' The clip keeps the band inside the body's rounded top corners, even where
                    ' the band's own corners are tighter.
                    Using clip As New SKPath()
                        clip.AddRoundRect(r, radius, radius, SKPathDirection.Clockwise)
                        canvas.ClipPath(clip, SKClipOperation.Intersect, True)

                        ' Band corners use the body radius, capped at 35% of the band height and
                        ' never below 1 px; radius 12 with a 42 px band stays 12, with an 8 px
                        ' band it becomes 2.8.
                        Dim tintRadius As Single = Math.Max(
                            1.0F,
                            Math.Min(radius, tintRect.Height * 0.35F)
                        )

                        canvas.DrawRoundRect(
                            tintRect,
                            tintRadius,
                            tintRadius,
                            tintPaint
                        )
                    End Using

                    canvas.Restore()
                End Using
            End If
        End Sub

        Friend Shared Sub DrawLift(canvas As SKCanvas,
                                   r As SKRect,
                                   radius As Single,
                                   dpi As Single,
                                   spec As DRAVOLIOSurfaceFrameLiftSpec)
            If canvas Is Nothing Then
                Return
            End If

            If Not spec.Draw Then
                Return
            End If

            ' When both the top and mid colors are fully transparent the lift gradient would be
            ' invisible, so nothing is drawn.
            If spec.TopColor.Alpha = 0 AndAlso spec.MidColor.Alpha = 0 Then
                Return
            End If

            ' Bodies 8 px or less in either direction are too small to hold an inset band.
            If r.Width <= 8.0F OrElse r.Height <= 8.0F Then
                Return
            End If

            ' Insets scale with dpi but never drop below 5 px at the sides and 2 px at the top, so
            ' a zero inset in the spec still keeps the band off the body's edges.
            Dim insetX As Single = Math.Max(spec.InsetXPx * dpi, 5.0F)
            Dim insetTop As Single = Math.Max(spec.InsetTopPx * dpi, 2.0F)
            Dim liftHeight As Single

            ' A positive HeightPx is used as given, scaled by dpi. Otherwise the height is the
            ' larger of 8 px × dpi and 12% of the body height, then capped at 18%. At dpi 1 a 200
            ' px body gives max(8, 24) = 24, under the cap of 36. A 30 px body gives max(8, 3.6) =
            ' 8, then min(8, 5.4) = 5.4, so the cap wins over the floor.
            If spec.HeightPx > 0.0F Then
                liftHeight = spec.HeightPx * dpi
            Else
                liftHeight = Math.Max(8.0F * dpi, r.Height * 0.12F)
                liftHeight = Math.Min(liftHeight, r.Height * 0.18F)
            End If

            Dim liftRect As New SKRect(r.Left + insetX,
                                       r.Top + insetTop,
                                       r.Right - insetX,
                                       r.Top + insetTop + liftHeight)

            ' Wide insets on a narrow body can leave an empty or inverted band, and any band 4 px
            ' wide or 2 px tall or less is skipped.
            If liftRect.Width <= 4.0F OrElse liftRect.Height <= 2.0F Then
                Return
            End If

            ' The lift keeps the spec's RGB but reduces alpha to a third at the top and a quarter
            ' at the mid stop; for example, alphas 240 and 200 become 80 and 50.
            Dim topLift As SKColor = Global.ZenleNor.Values.ColorMath.WithAlpha(
                spec.TopColor,
                CType(Math.Min(255, Math.Max(0, spec.TopColor.Alpha \ 3)), Byte))

            Dim midLift As SKColor = Global.ZenleNor.Values.ColorMath.WithAlpha(
                spec.MidColor,
                CType(Math.Min(255, Math.Max(0, spec.MidColor.Alpha \ 4)), Byte))

            Using liftPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }
                ' The gradient fades from topLift through midLift at 42% to transparent at the
                ' band's bottom, so the band merges into the body without a hard edge.
                Using liftShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(liftRect.Left, liftRect.Top),
                    New SKPoint(liftRect.Left, liftRect.Bottom),
                    New SKColor() {
                        topLift,
                        midLift,
                        SKColors.Transparent
                    },
                    New Single() {
                        0.0F,
                        0.42F,
                        1.0F
                    },
                    SKShaderTileMode.Clamp
                )
                    liftPaint.Shader = liftShader

                    canvas.Save()

                    Using clipPath As New SKPath()
                        clipPath.AddRoundRect(r, radius, radius, SKPathDirection.Clockwise)
                        canvas.ClipPath(clipPath, SKClipOperation.Intersect, True)

                        ' Lift corners use 72% of the body radius, capped at 45% of the band
                        ' height and at least 1 px; radius 10 with a 24 px band gives min(7.2,
                        ' 10.8) = 7.2.
                        Dim liftRadius As Single = Math.Max(
                            1.0F,
                            Math.Min(radius * 0.72F, liftRect.Height * 0.45F)
                        )

                        canvas.DrawRoundRect(
                            liftRect,
                            liftRadius,
                            liftRadius,
                            liftPaint
                        )
                    End Using

                    canvas.Restore()
                End Using
            End Using
        End Sub

    End Class
End Namespace
