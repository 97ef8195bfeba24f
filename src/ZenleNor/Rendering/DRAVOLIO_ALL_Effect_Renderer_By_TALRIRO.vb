' Resolves and paints material surfaces with SkiaSharp. The acrylic resolver reads the theme's
' surface colors and adjusts them with the intensity profile for the contract's surface family,
' giving six palette colors. The crystal-ice painter fills a rounded rect in three layers: a
' vertical gradient, a very faint clipped wash and a top sheen. The input-field painter picks
' colors from the input theme by disabled, read-only or focus state. It then draws the body, a
' clipped wash and three strokes, plus a state overlay when the interactive entry point reports a
' state other than Enabled. The painters keep only a disposed flag, which turns their instance
' drawing calls into no-ops.
Imports System.Drawing.Imaging
Imports SkiaSharp
Imports System.Collections.Concurrent
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices


Imports System.Numerics
Imports ZenleNor.Controls.Buttons
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Holds only shared members, and the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAcrylicEffectPaletteResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Top, Mid and Bot are the gradient stops, Wash is the overlay tint, and the two border
        ''' colors are the outer and inner strokes.
        ''' </summary>
        Friend Structure AcrylicPalette
            Friend Top As SKColor
            Friend Mid As SKColor
            Friend Bot As SKColor
            Friend Wash As SKColor
            Friend BorderOuter As SKColor
            Friend BorderInner As SKColor
        End Structure

        ''' <summary>
        ''' Returns False with pal left at its default when ctx, its theme or the foundation surface
        ''' is missing. A null contract throws, but only after a null ctx has already returned
        ''' False.
        ''' </summary>
        Friend Shared Function TryResolveThemePalette(ctx As JalriRexContext,
                                                      contract As Architecture.DRAVOLIOResolvedComponentContract,
                                                      ByRef pal As AcrylicPalette) As Boolean
            pal = Nothing
            If ctx Is Nothing Then Return False
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' The contract is validated before any theme color is read, so a contract that fails
            ' this check never yields a palette.
            contract.AssertConsumable()

            Dim appTheme = ctx.Theme
            If appTheme Is Nothing Then Return False

            Dim foundation = DRAVOLIOAppThemeContracts.Foundation(appTheme)
            Dim surf = foundation.Surface
            If surf Is Nothing Then Return False

            ' Every adjustment below is driven by this profile, chosen only by the contract's
            ' surface family.
            Dim intensity = DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(contract.SurfaceFamily)

            Dim acrylicTop = surf.SurfaceTop
            Dim acrylicMid = surf.SurfaceMid
            Dim acrylicBot = surf.SurfaceBot
            Dim acrylicWash = surf.MaterialWash
            Dim acrylicBorderOuter = surf.BorderOuter
            Dim acrylicBorderInner = surf.BorderInner

            ' A fully transparent theme border gets a fallback: the primary text color with alpha
            ' argument 52 for the outer border, and white with 34 for the inner one.
            If acrylicBorderOuter.Alpha = 0 Then
                acrylicBorderOuter = ColorMath.WithAlpha(foundation.TextColors.PrimaryText, 52.0F)
            End If
            If acrylicBorderInner.Alpha = 0 Then
                acrylicBorderInner = ColorMath.WithAlpha(SKColors.White, 34.0F)
            End If

            ' Top emphasis lightens the top most and the mid least: with emphasis 1 the mix
            ' amounts toward white are 0.1 for top, 0.04 for mid and 0.06 for wash.
            If intensity.TopBandEmphasis > 0.0F Then
                acrylicTop = ColorMath.Mix(acrylicTop, SKColors.White, intensity.TopBandEmphasis * 0.1F)
                acrylicMid = ColorMath.Mix(acrylicMid, SKColors.White, intensity.TopBandEmphasis * 0.04F)
                acrylicWash = ColorMath.Mix(acrylicWash, SKColors.White, intensity.TopBandEmphasis * 0.06F)
            End If

            ' The bottom stop is mixed toward a darkened copy of itself, so strength 1 gives a mix
            ' amount of 0.2.
            If intensity.BottomAnchorStrength > 0.0F Then
                acrylicBot = ColorMath.Mix(acrylicBot,
                                           ColorMath.TowardBlack(acrylicBot, 0.22F),
                                           intensity.BottomAnchorStrength * 0.2F)
            End If

            ' The sheen needs both the flag and a positive strength, and at strength 1 the wash
            ' mix amount toward white is 0.12.
            If intensity.UseTopSheen AndAlso intensity.SheenStrength > 0.0F Then
                acrylicWash = ColorMath.Mix(acrylicWash,
                                            SKColors.White,
                                            intensity.SheenStrength * 0.12F)
            End If

            ' Border alpha is scaled by 0.72 + strength × 0.56, so strength 0 gives ×0.72, 0.5
            ' leaves it unchanged and 1 gives ×1.28. For example, alpha 52 at strength 1 becomes
            ' round(66.56) = 67. The result is clamped to 0–255 before CByte, so the conversion
            ' cannot overflow.
            acrylicBorderOuter = ColorMath.WithAlpha(
                acrylicBorderOuter,
                CByte(Math.Max(0, Math.Min(255,
                    CInt(Math.Round(acrylicBorderOuter.Alpha * (0.72F + intensity.OuterBorderStrength * 0.56F)))))))

            acrylicBorderInner = ColorMath.WithAlpha(
                acrylicBorderInner,
                CByte(Math.Max(0, Math.Min(255,
                    CInt(Math.Round(acrylicBorderInner.Alpha * (0.72F + intensity.InnerBorderStrength * 0.56F)))))))

            ' The palette is built only after all the adjustments, so the caller never sees a
            ' partly adjusted set.
            pal = New AcrylicPalette With {
                .Top = acrylicTop,
                .Mid = acrylicMid,
                .Bot = acrylicBot,
                .Wash = acrylicWash,
                .BorderOuter = acrylicBorderOuter,
                .BorderInner = acrylicBorderInner
                }

            Return True
        End Function

    End Class

    ''' <summary>
    ''' The instance holds nothing but a disposed flag. Disposal blocks DrawCrystalIceBody, while
    ''' the shared DrawCrystalIceMaterialBody stays callable.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCrystalIceSurfacePainter
        Implements IDisposable

        Private _disposed As Boolean

        ''' <summary>
        ''' Calling Dispose again does nothing, and it releases no resources; it only sets the flag
        ''' that the draw method checks.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
        End Sub



        ''' <summary>
        ''' Checks the flag, then hands the colors to the shared body painter.
        ''' </summary>
        Friend Sub DrawCrystalIceBody(canvas As SKCanvas, baseRect As SKRect, radius As Single, dpi As Single, fam As CommonEnums.SurfaceFamily, topCol As SKColor, midCol As SKColor, botCol As SKColor, wash As SKColor)
            If _disposed Then Exit Sub
            DrawCrystalIceMaterialBody(canvas, baseRect, radius, dpi, topCol, midCol, botCol, wash)
        End Sub

        ''' <summary>
        ''' Paints three layers in order, each later one on top: the gradient fill, a near-invisible
        ''' wash and a top sheen band. The wash and the sheen are clipped to the same rounded
        ''' outline.
        ''' </summary>
        Friend Shared Sub DrawCrystalIceMaterialBody(canvas As SKCanvas, baseRect As SKRect, radius As Single,
                                                      dpi As Single, topCol As SKColor, midCol As SKColor,
                                                      botCol As SKColor, wash As SKColor)
            If canvas Is Nothing Then Exit Sub
            ' A rect 1 px or less in either dimension draws nothing.
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Exit Sub

            ' DPI and radius are normalized first because the sheen height and the fills depend on
            ' them.
            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' The stops are pulled toward each other: top moves 55% toward mid, mid 10% toward
            ' bot, and bot 12% back toward mid. This gives a softer gradient than the raw theme
            ' colors.
            Dim iceTop As SKColor = ColorMath.MixLinear(topCol, midCol, 0.55F)
            Dim iceMid As SKColor = ColorMath.MixLinear(midCol, botCol, 0.1F)
            Dim iceBot As SKColor = ColorMath.MixLinear(botCol, midCol, 0.12F)

            ' The gradient runs top to bottom along the center line, with the middle stop at 46%
            ' of the height. Clamp keeps the end colors beyond the endpoints.
            Using iceGrad As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(baseRect.MidX, baseRect.Top),
                New SKPoint(baseRect.MidX, baseRect.Bottom),
                New SKColor() {iceTop, iceMid, iceBot},
                New Single() {0.0F, 0.46F, 1.0F},
                SKShaderTileMode.Clamp)

                Using fillPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Shader = iceGrad,
                    .Style = SKPaintStyle.Fill
                }
                    canvas.DrawRoundRect(baseRect, radius, radius, fillPaint)
                End Using
            End Using

            ' The wash has alpha 5 of 255, a barely visible tint. It is drawn as a plain rect, so
            ' the clip keeps it inside the rounded corners.
            Dim iceWashColor As SKColor = ColorMath.MixLinear(wash, midCol, 0.34F).WithAlpha(5)
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, baseRect, radius, Sub()
                                                                                         Using iceWashPaint As New SKPaint() With {
                                                                                             .IsAntialias = True,
                                                                                             .IsDither = True,
                                                                                             .Color = iceWashColor,
                                                                                             .Style = SKPaintStyle.Fill,
                                                                                             .BlendMode = SKBlendMode.SrcOver
                                                                                         }
                                                                                             canvas.DrawRect(baseRect, iceWashPaint)
                                                                                         End Using
                                                                                       End Sub)

            ' The sheen height is the larger of 3 px × dpi and 22% of the height, capped at the
            ' rect bottom. At dpi 1, height 40 gives 8.8 and height 10 gives 3.
            Dim iceSheenH As Single = Math.Max(3.0F * dpi, baseRect.Height * 0.22F)
            Dim iceSheen As New SKRect(baseRect.Left, baseRect.Top, baseRect.Right, Math.Min(baseRect.Bottom, baseRect.Top + iceSheenH))

            ' A sheen band 1 px high or less is skipped.
            If iceSheen.Height > 1.0F Then
                ' The sheen fades from alpha 5 at its top edge to the same color at alpha 0 at its
                ' bottom edge.
                Dim iceSheenTopCol As SKColor = ColorMath.MixLinear(topCol, midCol, 0.42F).WithAlpha(5)
                Dim iceSheenBaseCol As SKColor = ColorMath.WithAlpha(iceSheenTopCol, 0.0F)
                ' The clip keeps the rectangular sheen inside the rounded top corners.
                DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, baseRect, radius, Sub()
                                                                                             Using sheenGrad As SKShader = SKShader.CreateLinearGradient(
                                                                                                 New SKPoint(iceSheen.Left, iceSheen.Top),
                                                                                                 New SKPoint(iceSheen.Left, iceSheen.Bottom),
                                                                                                 New SKColor() {iceSheenTopCol, iceSheenBaseCol},
                                                                                                 New Single() {0.0F, 1.0F},
                                                                                                 SKShaderTileMode.Clamp)

                                                                                                 Using sheenPaint As New SKPaint() With {
                                                                                                     .IsAntialias = True,
                                                                                                     .IsDither = True,
                                                                                                     .Shader = sheenGrad,
                                                                                                     .Style = SKPaintStyle.Fill,
                                                                                                     .BlendMode = SKBlendMode.SrcOver
                                                                                                 }
                                                                                                     canvas.DrawRect(iceSheen, sheenPaint)
                                                                                                 End Using
                                                                                             End Using
                                                                                           End Sub)
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Decides which chrome roles count as component chrome. It has only shared members.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentChromeOwnershipPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The four button roles listed here return True, and every other role returns False.
        ''' </summary>
        Friend Shared Function IsComponentChromeRole(role As DRAVOLIOComponentChromeRole) As Boolean
            Select Case role
                Case DRAVOLIOComponentChromeRole.StandardButton,
                     DRAVOLIOComponentChromeRole.DangerButton,
                     DRAVOLIOComponentChromeRole.IconButton,
                     DRAVOLIOComponentChromeRole.ThemeSwitchButton
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Uses exactly the same role set, so changing IsComponentChromeRole changes this result
        ''' too.
        ''' </summary>
        Friend Shared Function RequiresComponentContract(role As DRAVOLIOComponentChromeRole) As Boolean
            Return IsComponentChromeRole(role)
        End Function

    End Class

    ''' <summary>
    ''' Paints text-input chrome. The instance holds only a disposed flag, which makes every
    ''' instance drawing method exit early.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputFieldChromePainter
        Implements IDisposable

        Private _disposed As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
        End Sub

        ''' <summary>
        ''' Hairline is the seventh color and sets this apart from the acrylic palette; it drives a
        ''' third, thinnest stroke.
        ''' </summary>
        Private Structure DRAVOLIOInputFieldChromeSpec
            Friend Top As SKColor
            Friend Mid As SKColor
            Friend Bot As SKColor
            Friend Wash As SKColor
            Friend BorderOuter As SKColor
            Friend BorderInner As SKColor
            Friend Hairline As SKColor
        End Structure

        ''' <summary>
        ''' Draws a field with no hover, press or focus overlay. The colors are built as not
        ''' read-only and not focused, so only disabled changes their look.
        ''' </summary>
        Friend Sub DrawInputFieldChromeFlat(canvas As SKCanvas,
                                            ctx As Theming.JalriRexContext,
                                            r As SKRect,
                                            dpi As Single,
                                            isDisabled As Boolean,
                                            contract As Architecture.DRAVOLIOResolvedComponentContract)
            ' A null ctx exits silently before the contract check, so a null contract throws only
            ' when drawing would otherwise go ahead.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            dpi = PixelSnap.SafeDpi(dpi)

            Dim t = ctx.InputTheme
            If t Is Nothing Then Exit Sub

            Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics = Nothing
            Dim outer As SKRect = Nothing
            ' Exits when the geometry helper cannot produce a usable base rect from r at this DPI.
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, metrics, outer) Then Exit Sub

            ' The radius is resolved against the snapped outer rect, not the raw r, so it matches
            ' the shape that is actually drawn.
            Dim targetOuterR As Single = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(contract, outer, dpi)

            Dim spec As DRAVOLIOInputFieldChromeSpec = BuildDRAVOLIOInputFieldChromeSpec(t, isDisabled:=isDisabled, isReadOnly:=False, hasFocus:=False)
            DrawInputFieldChromeCore(canvas, ctx, outer, targetOuterR, dpi, spec)

        End Sub

        ''' <summary>
        ''' The interactive variant: it draws the same body as the flat one, then overlays the
        ''' hover, pressed, focus or disabled state.
        ''' </summary>
        Friend Sub DrawInputFieldChrome(canvas As SKCanvas,
                                        ctx As Theming.JalriRexContext,
                                        r As SKRect,
                                        dpi As Single,
                                        isHover As Boolean,
                                        isPressed As Boolean,
                                        hasFocus As Boolean,
                                        isDisabled As Boolean,
                                        contract As Architecture.DRAVOLIOResolvedComponentContract,
                                        Optional isReadOnly As Boolean = False)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            dpi = PixelSnap.SafeDpi(dpi)

            Dim t = ctx.InputTheme
            If t Is Nothing Then Exit Sub

            Dim appTheme = ctx.Theme
            If appTheme Is Nothing Then Exit Sub

            ' The rect is snapped with ring metrics for this DPI. The body and the later overlay
            ' then share the same outer rect.
            Dim ringMetrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim outer = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, ringMetrics)

            ' Snapping can shrink the rect, so the 1 px minimum is checked again.
            If outer.Width <= 1.0F OrElse outer.Height <= 1.0F Then Exit Sub

            Dim state = ResolveInputDRAVOLIOState(isDisabled:=isDisabled, isPressed:=isPressed, hasFocus:=hasFocus, isHover:=isHover)

            ' isDisabled and hasFocus feed both the state and the colors. A focused field gets a
            ' focus-tinted border as well as any overlay the state resolver enables.
            Dim spec As DRAVOLIOInputFieldChromeSpec = BuildDRAVOLIOInputFieldChromeSpec(t, isDisabled:=isDisabled, isReadOnly:=isReadOnly, hasFocus:=hasFocus)
            Dim targetOuterR As Single = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(contract, outer, dpi)
            DrawInputFieldChromeCore(canvas, ctx, outer, targetOuterR, dpi, spec)

            ' The Enabled state draws no overlay. Other states draw one only when the built
            ' overlay enables its fill or its ring.
            If state <> Architecture.MelneZaState.Enabled Then
                Dim interactionOverlay = Architecture.MelneZaResolver.Build(contract, state, appTheme, DRAVOLIOVisualInteractionIntent.Normal)
                If interactionOverlay.FillEnabled OrElse interactionOverlay.RingEnabled Then
                    DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, outer, contract, interactionOverlay, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Resolves the state in the order disabled, pressed, focused, hovered, enabled. For
        ''' example, a disabled field that is also hovered and focused resolves to Disabled.
        ''' </summary>
        Private Shared Function ResolveInputDRAVOLIOState(isDisabled As Boolean,
                                                     isPressed As Boolean,
                                                     hasFocus As Boolean,
                                                     isHover As Boolean) As Architecture.MelneZaState
            If isDisabled Then Return Architecture.MelneZaState.Disabled
            If isPressed Then Return Architecture.MelneZaState.Pressed
            If hasFocus Then Return Architecture.MelneZaState.Focused
            If isHover Then Return Architecture.MelneZaState.Hovered
            Return Architecture.MelneZaState.Enabled
        End Function

        ''' <summary>
        ''' Disabled takes precedence over read-only, and focus changes colors only for an editable
        ''' field.
        ''' </summary>
        Private Shared Function BuildDRAVOLIOInputFieldChromeSpec(theme As Theming.IMASInputTheme,
                                                              isDisabled As Boolean,
                                                              isReadOnly As Boolean,
                                                              hasFocus As Boolean) As DRAVOLIOInputFieldChromeSpec
            If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))

            Dim top As SKColor
            Dim mid As SKColor
            Dim bot As SKColor
            ' The wash stays the same in every state. The inner highlight and the hairline start
            ' from the theme, and some branches override them.
            Dim wash As SKColor = theme.Surface.MaterialWash
            Dim borderOuter As SKColor
            Dim borderInner As SKColor = theme.Border.InnerHighlight
            Dim hairline As SKColor = theme.Border.Hairline

            ' Disabled uses one fill color for all three stops, giving a flat body. It dims the
            ' inner highlight to alpha 110 and the hairline to 90.
            If isDisabled Then
                top = theme.States.DisabledFill.Color
                mid = theme.States.DisabledFill.Color
                bot = theme.States.DisabledFill.Color
                borderOuter = theme.Border.DisabledBorder
                borderInner = ColorMath.WithAlpha(theme.Border.InnerHighlight, 110.0F)
                hairline = ColorMath.WithAlpha(theme.Border.Hairline, 90.0F)
            ElseIf isReadOnly Then
                top = theme.Surface.ReadOnlyTop
                mid = theme.Surface.ReadOnlyMid
                bot = theme.Surface.ReadOnlyBot
                borderOuter = theme.Border.ReadOnlyBorder
                borderInner = ColorMath.WithAlpha(theme.Border.InnerHighlight, 150.0F)
            Else
                top = theme.Surface.Top
                mid = theme.Surface.Mid
                bot = theme.Surface.Bot
                borderOuter = theme.Border.Outer
                ' Focus mixes the outer border 34% toward the focus base color and the inner
                ' highlight 35% toward the surface top.
                If hasFocus Then
                    borderOuter = ColorMath.Mix(theme.Border.Outer, theme.Border.FocusBase, 0.34F)
                    borderInner = ColorMath.Mix(theme.Border.InnerHighlight, theme.Surface.Top, 0.35F)
                End If
            End If

            Return New DRAVOLIOInputFieldChromeSpec() With {
                .Top = top,
                .Mid = mid,
                .Bot = bot,
                .Wash = wash,
                .BorderOuter = borderOuter,
                .BorderInner = borderInner,
                .Hairline = hairline
            }
        End Function

        ''' <summary>
        ''' Draws the body through the material gateway first. It falls back to the spec gradient
        ''' only when the gateway reports False. The wash and the outer, inner and hairline strokes
        ''' follow in that order, so the hairline ends up on top.
        ''' </summary>
        Private Sub DrawInputFieldChromeCore(canvas As SKCanvas,
                                             ctx As Theming.JalriRexContext,
                                             outer As SKRect,
                                             radius As Single,
                                             dpi As Single,
                                             spec As DRAVOLIOInputFieldChromeSpec)
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If outer.Width <= 1.0F OrElse outer.Height <= 1.0F Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' The path is used only by the fallback fill, but it is created for every call.
            Using outerPath As New SKPath()
                outerPath.AddRoundRect(outer, radius, radius, SKPathDirection.Clockwise)
                If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawInputFieldMaterialBody(canvas, ctx, outer, "auto", dpi, radius, 1.0F, 3, DRAVOLIOSurfaceFrameStrength.Level3) Then
                    ' The shader is declared outside the Try so the Finally can dispose it even if
                    ' building the paint or drawing throws.
                    Dim grad As SKShader = Nothing
                    Try
                        ' A vertical three-stop gradient, with the middle stop at 48% of the
                        ' height.
                        grad = SKShader.CreateLinearGradient(
                            New SKPoint(outer.Left, outer.Top),
                            New SKPoint(outer.Left, outer.Bottom),
                            New SKColor() {spec.Top, spec.Mid, spec.Bot},
                            New Single() {0.0F, 0.48F, 1.0F},
                            SKShaderTileMode.Clamp)

                        Using paint As New SKPaint() With {
                            .IsAntialias = True,
                            .IsDither = True,
                            .Style = SKPaintStyle.Fill,
                            .Shader = grad
                        }
                            canvas.DrawPath(outerPath, paint)
                        End Using
                    Finally
                        DRAVOLIOVisualPrimitivesPainter.DisposeShader(grad)
                    End Try
                End If

                ' The wash is a plain rect, so the clip keeps it inside the rounded outline.
                DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, outer, radius,
                        Sub()
                            DrawInputFieldWash(canvas, outer, spec.Wash)
                        End Sub)

                DrawOuterStroke(canvas, outer, radius, dpi, spec.BorderOuter)
                DrawInnerStroke(canvas, outer, radius, dpi, spec.BorderInner)
                DrawHairlineStroke(canvas, outer, radius, dpi, spec.Hairline)
            End Using
        End Sub

        ''' <summary>
        ''' Tints the upper 68% of the field, with a minimum of 1 px. The tint fades from alpha
        ''' argument 120 through 46 at 55% of the band to 0, so a 30 px field gets a 20.4 px band.
        ''' </summary>
        Private Shared Sub DrawInputFieldWash(canvas As SKCanvas, outer As SKRect, wash As SKColor)
            If canvas Is Nothing Then Exit Sub
            If outer.Width <= 1.0F OrElse outer.Height <= 1.0F Then Exit Sub
            ' A fully transparent wash draws nothing.
            If wash.Alpha = 0 Then Exit Sub

            Dim washRect As New SKRect(outer.Left, outer.Top, outer.Right, outer.Top + Math.Max(outer.Height * 0.68F, 1.0F))
            Dim grad As SKShader = Nothing
            Try
                grad = SKShader.CreateLinearGradient(
                    New SKPoint(washRect.Left, washRect.Top),
                    New SKPoint(washRect.Left, washRect.Bottom),
                    New SKColor() {ColorMath.WithAlpha(wash, 120.0F), ColorMath.WithAlpha(wash, 46.0F), ColorMath.WithAlpha(wash, 0.0F)},
                    New Single() {0.0F, 0.55F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = grad
                }
                    canvas.DrawRect(washRect, paint)
                End Using
            Finally
                DRAVOLIOVisualPrimitivesPainter.DisposeShader(grad)
            End Try
        End Sub

        ''' <summary>
        ''' The stroke is requested with 0 and max(1.05 × dpi, 1), so dpi 2 gives 2.1 and dpi 0.5
        ''' stays at 1. The helper returns the final rect, radius and width, and draws nothing when
        ''' it has no value.
        ''' </summary>
        Private Shared Sub DrawOuterStroke(canvas As SKCanvas, outer As SKRect, radius As Single, dpi As Single, color As SKColor)
            If canvas Is Nothing Then Exit Sub
            ' A transparent border color is skipped, which lets a theme turn this stroke off.
            If color.Alpha = 0 Then Exit Sub

            Dim strokeInfo = DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(outer, radius, dpi, 0.0F, Math.Max(1.05F * dpi, 1.0F))

            If strokeInfo.HasValue Then
                ' Dithering is off for strokes, unlike the gradient fills.
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = False,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeJoin = SKStrokeJoin.Round,
                    .StrokeCap = SKStrokeCap.Round,
                    .StrokeWidth = strokeInfo.StrokeWidth,
                    .Color = color
                }
                    canvas.DrawRoundRect(strokeInfo.Rect, strokeInfo.Radius, strokeInfo.Radius, paint)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Requests the inner stroke with 1 × dpi and max(1, 0.9 × dpi); at dpi 1.5 these are 1.5
        ''' and 1.35.
        ''' </summary>
        Private Shared Sub DrawInnerStroke(canvas As SKCanvas, outer As SKRect, radius As Single, dpi As Single, color As SKColor)
            If canvas Is Nothing Then Exit Sub
            If color.Alpha = 0 Then Exit Sub

            Dim strokeInfo = DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(outer, radius, dpi, 1.0F * dpi, Math.Max(1.0F, 0.9F * dpi))

            If strokeInfo.HasValue Then
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = False,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeJoin = SKStrokeJoin.Round,
                    .StrokeCap = SKStrokeCap.Round,
                    .StrokeWidth = strokeInfo.StrokeWidth,
                    .Color = color
                }
                    canvas.DrawRoundRect(strokeInfo.Rect, strokeInfo.Radius, strokeInfo.Radius, paint)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' The hairline is requested with 0 and a fixed 1. Unlike the other strokes, this value is
        ''' not scaled by DPI.
        ''' </summary>
        Private Shared Sub DrawHairlineStroke(canvas As SKCanvas, outer As SKRect, radius As Single, dpi As Single, color As SKColor)
            If canvas Is Nothing Then Exit Sub
            If color.Alpha = 0 Then Exit Sub

            Dim strokeInfo = DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(outer, radius, dpi, 0.0F, 1.0F)

            If strokeInfo.HasValue Then
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = False,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeJoin = SKStrokeJoin.Round,
                    .StrokeCap = SKStrokeCap.Round,
                    .StrokeWidth = strokeInfo.StrokeWidth,
                    .Color = color
                }
                    canvas.DrawRoundRect(strokeInfo.Rect, strokeInfo.Radius, strokeInfo.Radius, paint)
                End Using
            End If
        End Sub

    End Class

End Namespace
