' Paints a radio button in a fixed stack of layers: the acrylic surface behind the bullet, a
' tinted fill and ring when checked, a state-driven interaction overlay, the center dot, and the
' label. All geometry comes from RadioButtonLayoutHelper, so the painted rectangles line up with
' the ones the control hit-tests. A single shared fill paint is recolored before each oval it
' draws. The painter owns its surface, shadow and fill helpers and releases all of them in
' Dispose.
Option Strict On
Option Explicit On

Imports System
Imports JalriRex.Architecture
Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Components
    Friend NotInheritable Class RadioButtonPainter
        Implements IDisposable

        Private _disposed As Boolean

        Private ReadOnly _surface As New SurfacePrimitivesPainter()
        Private ReadOnly _shadow As New SurfaceShadowPainter()
        ''' <summary>
        ''' Reused for every oval. Each draw sets Color first, so no color carries over from a
        ''' previous call.
        ''' </summary>
        Private ReadOnly _fill As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }

        Public Sub Draw(
            canvas As SKCanvas,
            ctx As ThemeContext,
            boundsPx As SKRect,
            text As String,
            dpi As Single,
            isHover As Boolean,
            isPressed As Boolean,
            hasFocus As Boolean,
            isEnabled As Boolean,
            isChecked As Boolean,
            contract As DRAVOLIOResolvedComponentContract)

            ' After Dispose, and with no canvas or context, drawing silently does nothing. A
            ' missing contract, by contrast, throws.
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return

            If contract Is Nothing Then
                Throw New ArgumentNullException("contract")
            End If

            If boundsPx.Width <= 1 OrElse boundsPx.Height <= 1 Then Return

            ' The render scope is opened with every layer this painter may touch and checked with
            ' RequireAnyLayer before anything is drawn. Its return value is not kept.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIORadioButton)(
                "RadioButtonPainter",
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus)

            ' The dpi is passed through SafeDpi again here because Draw is public, and a caller's
            ' value may not have been sanitized already.
            dpi = General.PixelSnap.SafeDpi(dpi)

            Dim layout As RadioButtonLayoutHelper.LayoutInfo = RadioButtonLayoutHelper.BuildLayout(ctx, boundsPx, text)
            If layout.BulletRect.Width <= 1 OrElse layout.BulletRect.Height <= 1 Then Return

            Dim theme As IAppTheme = ctx.Theme
            Dim rbTheme As IRadioButtonTheme = ctx.RadioButtonTheme
            ' If any required theme piece is missing, the whole control is skipped, label
            ' included, instead of being drawn partially.
            If theme Is Nothing OrElse rbTheme Is Nothing OrElse rbTheme.Text Is Nothing OrElse rbTheme.Selection Is Nothing Then Return

            Dim surfaceTheme As IAcrylicSurfaceTheme = theme.Surface

            _surface.DrawAcrylicSurface(canvas, ctx, layout.BulletRect, dpi, contract)

            ' Layer order matters here: the value base sits beneath the state overlay, and the dot
            ' is drawn after the overlay, so hover or press tints never cover it.
            If isChecked Then
                DrawValueBase(canvas, layout.BulletRect, contract, dpi, rbTheme, isEnabled)
            End If

            ' Example: a checked, hovered, enabled button resolves to Hovered, so its checked look
            ' comes only from the value base and the dot.
            Dim dravolioState As MelneZaState =
            ResolveRadioMelneZaState(isEnabled, isHover, isPressed, hasFocus, isChecked)

            Dim overlaySpec As InteractionOverlaySpec =
            MelneZaResolver.Build(contract, dravolioState, theme, InteractionIntent.Normal)

            If overlaySpec.FillEnabled OrElse overlaySpec.RingEnabled Then
                SurfaceRing.DrawOverlay(canvas, layout.BulletRect, contract, overlaySpec, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            End If

            If isChecked Then
                DrawDot(canvas, layout.BulletRect, dpi, rbTheme, isEnabled, isPressed)
            End If

            DrawLabel(canvas, ctx, layout.TextRect, dpi, text, rbTheme, isEnabled)
        End Sub

        Private Sub DrawValueBase(
        canvas As SKCanvas,
        bulletRect As SKRect,
        contract As DRAVOLIOResolvedComponentContract,
        dpi As Single,
        rbTheme As IRadioButtonTheme,
        isEnabled As Boolean)

            If canvas Is Nothing Then Return
            If contract Is Nothing Then
                Throw New ArgumentNullException("contract")
            End If
            If rbTheme Is Nothing OrElse rbTheme.Selection Is Nothing Then Return
            If bulletRect.Width <= 1 OrElse bulletRect.Height <= 1 Then Return

            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIORadioButton)(
                "RadioButtonPainter",
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border)

            ' The selection fill is mixed with white by 0.14 and drawn at alpha 52. When disabled,
            ' alpha drops by 20 but not below 40, so 52 becomes 40.
            Dim valueBase As SKColor = ColorMath.Mix(rbTheme.Selection.FillBase, SKColors.White, 0.14F)

            Dim alpha As Byte = 52
            If Not isEnabled Then
                alpha = CByte(Math.Max(40, alpha - 20))
            End If

            ' At dpi 2, the oval is inset 2.5 px from each bullet edge before half-pixel snapping.
            Dim inset As Single = 1.25F * dpi
            Dim valueRect As SKRect = General.PixelSnap.SnapRectHalf(General.PixelSnap.InsetAll(bulletRect, inset))
            If valueRect.Width <= 1 OrElse valueRect.Height <= 1 Then Return

            _fill.Color = valueBase.WithAlpha(alpha)
            canvas.DrawOval(valueRect, _fill)

            ' The ring is mixed with white by 0.08, drawn at alpha 88 and inset a further 1 px per
            ' dpi, so it sits just inside the bullet's edge.
            Dim ringBase As SKColor = ColorMath.Mix(rbTheme.Selection.RingBase, SKColors.White, 0.08F)

            Dim valueOverlay As New InteractionOverlaySpec With {
                .FillEnabled = False,
                .RingEnabled = True,
                .Fill = SKColors.Transparent,
                .Ring = ringBase.WithAlpha(88),
                .FillBlendMode = SKBlendMode.SrcOver,
                .ExtraFillInsetPx = 0.0F,
                .ExtraRingInsetPx = 1.0F * dpi,
                .Shape = InteractionOverlayShape.Closed
            }

            SurfaceRing.DrawOverlay(canvas, bulletRect, contract, valueOverlay, dpi, 0.0F, 0.0F, 1.0F, 1.0F)
        End Sub

        Private Sub DrawDot(
            canvas As SKCanvas,
            bulletRect As SKRect,
            dpi As Single,
            rbTheme As IRadioButtonTheme,
            isEnabled As Boolean,
            isPressed As Boolean)

            If canvas Is Nothing Then Return
            If rbTheme Is Nothing OrElse rbTheme.Selection Is Nothing Then Return
            If bulletRect.Width <= 1 OrElse bulletRect.Height <= 1 Then Return

            Dim dotColor As SKColor = rbTheme.Selection.DotColor
            ' A disabled dot keeps its color but drops to alpha 120.
            If Not isEnabled Then
                dotColor = dotColor.WithAlpha(120)
            End If

            ' Example: at dpi 1, the dot is 7 px wide and shrinks to 6.58 px while pressed. It is
            ' centered on the bullet and then snapped.
            Dim dotDiameterPx As Single = 7.0F * dpi
            If isPressed Then
                dotDiameterPx *= 0.94F
            End If

            Dim dotRect As New SKRect(
                bulletRect.MidX - (dotDiameterPx * 0.5F),
                bulletRect.MidY - (dotDiameterPx * 0.5F),
                bulletRect.MidX + (dotDiameterPx * 0.5F),
                bulletRect.MidY + (dotDiameterPx * 0.5F))

            dotRect = General.PixelSnap.SnapRectHalf(dotRect)

            _fill.Color = dotColor
            canvas.DrawOval(dotRect, _fill)
        End Sub

        Private Sub DrawLabel(
            canvas As SKCanvas,
            ctx As ThemeContext,
            textRect As SKRect,
            dpi As Single,
            text As String,
            rbTheme As IRadioButtonTheme,
            isEnabled As Boolean)

            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If textRect.Width <= 1 OrElse textRect.Height <= 1 Then Return
            If String.IsNullOrEmpty(text) Then Return
            If rbTheme Is Nothing OrElse rbTheme.Text Is Nothing Then Return

            ' Only the color changes when disabled; position and style stay the same.
            Dim textColor As SKColor = If(isEnabled, rbTheme.Text.Normal, rbTheme.Text.Disabled)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                textRect,
                dpi,
                Typography.TextStyle.Body,
                textColor,
                TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Set before the helpers are released, so a second Dispose does nothing and later Draw
            ' calls return early, even if releasing a helper below fails.
            _disposed = True

            ' Each helper gets its own Try, so one failing Dispose does not leave the others
            ' undisposed.
            Try
                _surface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _fill.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        Private Shared Function ResolveRadioMelneZaState(
        isEnabled As Boolean,
        isHover As Boolean,
        isPressed As Boolean,
        hasFocus As Boolean,
        isChecked As Boolean) As MelneZaState

            ' The checks run in priority order: disabled, pressed, focused, hovered, checked, then
            ' plain enabled. The first flag that is set decides the state.
            If Not isEnabled Then
                Return MelneZaState.Disabled
            End If

            If isPressed Then
                Return MelneZaState.Pressed
            End If

            If hasFocus Then
                Return MelneZaState.Focused
            End If

            If isHover Then
                Return MelneZaState.Hovered
            End If

            If isChecked Then
                Return MelneZaState.Checked
            End If

            Return MelneZaState.Enabled
        End Function
    End Class
End Namespace
