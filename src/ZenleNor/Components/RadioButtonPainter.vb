' Paints one radio button onto a Skia canvas, drawing layers in a fixed order. The order is the
' acrylic bullet surface, then a tinted base and soft ring when checked, then the interaction
' overlay planned by MelneZaResolver, then the selection dot with its highlight, and finally the
' label. Draw is the entry point: it checks its inputs, builds the layout, resolves the theme
' parts and then calls the private helpers, each of which repeats its own null and size checks.
' The painter owns two helper painters and one fill paint, and Dispose releases all three once.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports SkiaSharp
Imports ZenleNor.Runtime
Imports ZenleNor.Diagnostics
Imports ZenleNor.Architecture
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.General
Imports ZenleNor.Values

Namespace ZenleNor.Components

    Friend NotInheritable Class RadioButtonPainter
        Implements IDisposable
        Private _disposed As Boolean
        Private ReadOnly _surface As New DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Reused for every filled oval; its Color is set immediately before each DrawOval, so no
        ''' color carries over from one shape to the next.
        ''' </summary>
        Private ReadOnly _fill As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The flag makes Dispose idempotent and also turns Draw into a no-op afterwards.
            If _disposed Then Return
            _disposed = True
            ' Each resource is released in its own Try, so a failure in one is passed to the
            ' exception silencer and the others are still disposed.
            Try : _surface.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Inputs\RadioButton\RadioButtonPainter.vb", 35) : End Try
            Try : _shadow.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Inputs\RadioButton\RadioButtonPainter.vb", 40) : End Try
            Try : _fill.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Inputs\RadioButton\RadioButtonPainter.vb", 45) : End Try
        End Sub

        Friend Sub Draw(canvas As SKCanvas,
                                ctx As JalriRexContext,
                                boundsPx As SKRect,
                                text As String,
                                dpi As Single,
                                isHover As Boolean,
                                isPressed As Boolean,
                                hasFocus As Boolean,
                                isEnabled As Boolean,
                                isChecked As Boolean,
                                contract As DRAVOLIOResolvedComponentContract)

            ' A missing canvas or context, or a disposed painter, skips the frame quietly, whereas
            ' a missing contract throws.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' Bounds of 1 pixel or less in either direction draw nothing.
            If boundsPx.Width <= 1 OrElse boundsPx.Height <= 1 Then Return

            ' Declares the seven layers this painter may render for the radio button component,
            ' and the next call requires at least one of them.
            Dim radioButtonScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIORadioButton)(NameOf(RadioButtonPainter), contract, _
                New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Border, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed, DRAVOLIORenderLayer.Focus})
            radioButtonScope.RequireAnyLayer(New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Border, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed, DRAVOLIORenderLayer.Focus})

            ' The dpi value passes through SafeDpi before any size is scaled by it.
            dpi = PixelSnap.SafeDpi(dpi)

            ' The layout splits the bounds into a bullet rectangle and a text rectangle; a bullet
            ' too small to see ends the draw.
            Dim info = RadioButtonLayoutHelper.BuildLayout(ctx, boundsPx, text)
            If info.BulletRect.Width <= 1 OrElse info.BulletRect.Height <= 1 Then Return

            ' UI-only: Theme Kontratları
            ' Use AppThemeContracts to get the foundation Surface contract
            Dim appTheme = ctx.Theme
            Dim surface As IMASFoundationSurfaceTheme = Nothing
            Dim rbTheme = ctx.RadioButtonTheme
            ' If the app theme or the radio button theme's text or selection part is missing,
            ' nothing is drawn, not even the surface.
            If appTheme Is Nothing OrElse rbTheme Is Nothing OrElse rbTheme.Text Is Nothing OrElse rbTheme.Selection Is Nothing Then Exit Sub
            surface = DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface

            ' 1) Acrylic baseline
            _surface.DrawAcrylicSurface(canvas, ctx, info.BulletRect, dpi, contract)

            ' 2) Value Base
            If isChecked Then DrawValueBase(canvas, info.BulletRect, contract, dpi, rbTheme, isEnabled)

            ' 3) Interaction Layer
            Dim interactionState = ResolveRadioMelneZaState(isEnabled, isHover, isPressed, hasFocus, isChecked)
            ' The plan is built from the contract, the single resolved interaction state and the
            ' app theme; the overlay is drawn only if the plan enables a fill or a ring.
            Dim plan = MelneZaResolver.Build(contract, interactionState, appTheme, DRAVOLIOVisualInteractionIntent.Normal)

            If plan.FillEnabled OrElse plan.RingEnabled Then
                DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, info.BulletRect, contract, plan, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            End If

            ' 4) Selection dot
            If isChecked Then DrawDot(canvas, info.BulletRect, dpi, rbTheme, isEnabled, isPressed)

            ' 5) Label
            DrawLabel(canvas, ctx, info.TextRect, dpi, text, rbTheme, isEnabled)

        End Sub

        Private Sub DrawValueBase(canvas As SKCanvas,
                                              bulletRect As SKRect,
                                              contract As DRAVOLIOResolvedComponentContract,
                                              dpi As Single,
                                              rbTheme As IMASRadioButtonTheme,
                                              isEnabled As Boolean)

            ' Boş Tema ve Pasif Renk Koruması
            If canvas Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            If rbTheme Is Nothing OrElse rbTheme.Selection Is Nothing Then Return
            If bulletRect.Width <= 1 OrElse bulletRect.Height <= 1 Then Return

            ' Opens a narrower scope limited to the surface and border layers that this fill and
            ' ring use.
            Dim renderScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIORadioButton)(NameOf(RadioButtonPainter), contract, DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Border)
            renderScope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Border)

            ' Selection renginden belirgin ama patlamaya kaçmayan selected base'i kuruyoruz
            Dim baseColor As SKColor = ColorMath.Mix(rbTheme.Selection.FillBase, SKColors.White, 0.14F)
            Dim baseAlpha As Byte = RadioButtonTokens.CheckedFillAlpha
            ' A disabled control uses the checked alpha lowered by 20 but never below 40: 100
            ' gives 80, and 50 gives 40.
            If Not isEnabled Then baseAlpha = CByte(Math.Max(40, baseAlpha - 20))

            ' The fill sits 1.25 units inside the bullet edge, scaled by dpi (2.5 pixels at dpi
            ' 2), before it is snapped to half pixels.
            Dim inset As Single = 1.25F * dpi

            Dim snapped As SKRect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(bulletRect, inset))

            If snapped.Width <= 1 OrElse snapped.Height <= 1 Then Return

            _fill.Color = baseColor.WithAlpha(baseAlpha)
            canvas.DrawOval(snapped, _fill)

            Dim ringSoft As SKColor = ColorMath.Mix(rbTheme.Selection.RingBase, SKColors.White, 0.08F)

            ' A ring-only overlay in the softened ring color, inset a further unit scaled by dpi,
            ' outlines the tinted base.
            Dim valuePlan = New DRAVOLIOVisualInteractionOverlaySpec() With {
                .FillEnabled = False,
                .RingEnabled = True,
                .Fill = SKColors.Transparent,
                .Ring = ringSoft.WithAlpha(RadioButtonTokens.CheckedRingAlpha),
                .FillBlendMode = SKBlendMode.SrcOver,
                .ExtraFillInsetPx = 0F,
                .ExtraRingInsetPx = 1F * dpi,
                .Shape = DRAVOLIOVisualInteractionOverlayShape.Closed
            }

            DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, bulletRect, contract, valuePlan, dpi, 0F, 0F, 1F, 1F)

        End Sub

        Private Sub DrawDot(canvas As SKCanvas,
                                    bulletRect As SKRect,
                                    dpi As Single,
                                    rbTheme As IMASRadioButtonTheme,
                                    isEnabled As Boolean,
                                isPressed As Boolean)

            If canvas Is Nothing OrElse rbTheme Is Nothing OrElse rbTheme.Selection Is Nothing Then Return
            If bulletRect.Width <= 1 OrElse bulletRect.Height <= 1 Then Return

            Dim dotColor As SKColor = rbTheme.Selection.DotColor
            If Not isEnabled Then
                dotColor = dotColor.WithAlpha(RadioButtonTokens.DotDisabledAlpha)
            End If

            ' The dot is centered on the bullet with a diameter of DotSize times dpi, scaled by
            ' DotPressedScale while pressed, and snapped to half pixels.
            Dim dotRect =
        ResolvePremiumDotRect(bulletRect, dpi, isPressed)
            If dotRect.Width <= 1 OrElse dotRect.Height <= 1 Then Return

            ' Ana dot gövdesi
            _fill.Color = dotColor
            canvas.DrawOval(dotRect, _fill)

            ' Üstte küçük highlight
            Dim hlSize As Single = Math.Min(dotRect.Width, dotRect.Height) * 0.38F
            Dim hlRect = New SKRect(
        dotRect.Left + dotRect.Width * 0.2F,
        dotRect.Top + dotRect.Height * 0.18F,
        dotRect.Left + dotRect.Width * 0.2F + hlSize,
        dotRect.Top + dotRect.Height * 0.18F + hlSize)
            hlRect = SnapRectHalfLocal(hlRect)

            ' Mixes the dot color with white at 0.35 and caps the alpha at 110, or at the dot's
            ' own alpha if that is lower, so a faded disabled dot keeps a faded highlight.
            Dim hl = ColorMath.Mix(dotColor, SKColors.White, 0.35F).WithAlpha(CByte(Math.Min(110, CInt(dotColor.Alpha))))
            _fill.Color = hl
            canvas.DrawOval(hlRect, _fill)
        End Sub

        Private Shared Function ResolvePremiumDotRect(bulletRect As SKRect, dpi As Single, isPressed As Boolean) As SKRect
            If bulletRect.Width <= 1 OrElse bulletRect.Height <= 1 Then
                Return SKRect.Empty
            End If

            Dim dotDiameter As Single = RadioButtonTokens.DotSize * dpi
            If isPressed Then dotDiameter *= RadioButtonTokens.DotPressedScale

            Dim dotRect = New SKRect(
        bulletRect.MidX - dotDiameter * 0.5F,
        bulletRect.MidY - dotDiameter * 0.5F,
        bulletRect.MidX + dotDiameter * 0.5F,
        bulletRect.MidY + dotDiameter * 0.5F)
            Return SnapRectHalfLocal(dotRect)
        End Function

        Private Shared Function SnapRectHalfLocal(r As SKRect) As SKRect
            ' Rounds each edge to the nearest half pixel, so 3.3 becomes 3.5. Math.Round sends
            ' halves to the even number: 3.25 is 6.5 half steps, which rounds to 6, giving 3.0.
            Return New SKRect(
        CSng(Math.Round(r.Left / 0.5F) * 0.5),
        CSng(Math.Round(r.Top / 0.5F) * 0.5),
        CSng(Math.Round(r.Right / 0.5F) * 0.5),
        CSng(Math.Round(r.Bottom / 0.5F) * 0.5))
        End Function

        Private Sub DrawLabel(canvas As SKCanvas,
                                    ctx As JalriRexContext,
                                    textRect As SKRect,
                                    dpi As Single,
                                    text As String,
                                    rbTheme As IMASRadioButtonTheme,
                                    isEnabled As Boolean)

            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If textRect.Width <= 1 OrElse textRect.Height <= 1 Then Return
            If String.IsNullOrEmpty(text) Then Return
            If rbTheme Is Nothing OrElse rbTheme.Text Is Nothing Then Exit Sub

            ' Enabled controls use the theme's normal text color and disabled controls its
            ' disabled color; empty text has already returned above.
            Dim c = If(isEnabled, rbTheme.Text.Normal, rbTheme.Text.Disabled)

            TypographyTextPrimitives.DrawSingleLineText(canvas,
                ctx, text, textRect, dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                c,
                TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing)
        End Sub

        Private Shared Function ResolveRadioMelneZaState(
            isEnabled As Boolean,
            isHover As Boolean,
            isPressed As Boolean,
            hasFocus As Boolean,
            isChecked As Boolean) As MelneZaState

            ' Returns exactly one state in priority order: disabled, pressed, focused, hovered,
            ' checked, then enabled. A checked button under the pointer reports Hovered, and its
            ' checked look comes from the value base and the dot instead.
            If Not isEnabled Then Return MelneZaState.Disabled
            If isPressed Then Return MelneZaState.Pressed
            If hasFocus Then Return MelneZaState.Focused
            If isHover Then Return MelneZaState.Hovered
            If isChecked Then Return MelneZaState.Checked

            Return MelneZaState.Enabled
        End Function
    End Class
End Namespace
