' Paints an input-field surface: a vertical gradient body, a wash weighted toward the top, then
' outer, inner and hairline strokes, with colours chosen from the input theme according to state.
' The flat entry point resolves its rect through TryResolveBaseRect and never draws interaction
' overlays. The interactive one snaps the rect through SurfaceRing, picks a single interaction
' state by priority, draws the same core and then adds a SurfaceRing overlay unless the state is
' Enabled. BuildInputFieldMaterialSpec turns theme and flags into a colour struct that the core
' consumes. In both entry points a null contract throws only after the silent checks on canvas,
' context and rect have passed.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Values
Imports JalriRex.Theming
Imports JalriRex.General

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Shared internal input-field surface painter.
    ''' </summary>
    Friend NotInheritable Class InputFieldMaterialPainter
        Implements IDisposable

        ''' <summary>
        ''' Set by Dispose and checked by both public draws and by the core method, which then draw
        ''' nothing.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
        End Sub

        ''' <summary>
        ''' Draws the input material for the resting or disabled look, without interaction overlays.
        ''' </summary>
        Public Sub DrawInputFieldMaterial_Flat(ByVal canvas As SKCanvas,
                                               ByVal ctx As Theming.ThemeContext,
                                               ByVal r As SKRect,
                                               ByVal dpi As Single,
                                               ByVal isDisabled As Boolean,
                                               ByVal contract As DRAVOLIOResolvedComponentContract)
            ' Silent returns come first, so a null contract throws only when drawing would
            ' otherwise go ahead.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' The contract's own check runs before any theme lookup or drawing.
            contract.AssertConsumable()

            dpi = PixelSnap.SafeDpi(dpi)
            Dim theme = ctx.InputTheme
            If theme Is Nothing Then Return

            Dim metrics As General.SurfaceRing.Metrics = Nothing
            Dim baseRect As SKRect = Nothing
            ' A False result means there is no drawable area, and nothing is painted.
            If Not SurfacePrimitivesPainter.TryResolveBaseRect(r, dpi, metrics, baseRect) Then Return

            ' The radius comes from the contract together with the resolved rect, not from the
            ' theme.
            Dim radius As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseRect, dpi)
            ' Read-only and focus are passed as False, so this path can yield only the disabled or
            ' the normal palette.
            Dim spec = BuildInputFieldMaterialSpec(theme, isDisabled, False, False)
            DrawInputFieldMaterialCore(canvas, baseRect, radius, dpi, spec)
        End Sub

        ''' <summary>
        ''' Draws the full input material and then an interaction overlay. isReadOnly changes only
        ''' the colours and has no effect on which overlay state is chosen.
        ''' </summary>
        Public Sub DrawInputFieldMaterial(ByVal canvas As SKCanvas,
                                          ByVal ctx As Theming.ThemeContext,
                                          ByVal r As SKRect,
                                          ByVal dpi As Single,
                                          ByVal isHover As Boolean,
                                          ByVal isPressed As Boolean,
                                          ByVal hasFocus As Boolean,
                                          ByVal isDisabled As Boolean,
                                          ByVal contract As DRAVOLIOResolvedComponentContract,
                                          Optional ByVal isReadOnly As Boolean = False)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            dpi = PixelSnap.SafeDpi(dpi)
            Dim theme = ctx.InputTheme
            If theme Is Nothing Then Return
            Dim appTheme = ctx.Theme
            ' The app theme is used only for the overlay, but because it is checked before
            ' drawing, a missing one suppresses the whole field.
            If appTheme Is Nothing Then Return

            Dim metrics = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim baseRect = SurfaceRing.SnapBaseRect(r, metrics)
            ' Snapping can shrink the rect, so the size is checked again after it.
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return

            Dim state = ResolveInputDRAVOLIOState(isDisabled, isPressed, hasFocus, isHover)
            ' Colours and overlay are resolved separately. A field that is both pressed and
            ' focused gets focus-tinted borders from the spec and the Pressed overlay from the
            ' state.
            Dim spec = BuildInputFieldMaterialSpec(theme, isDisabled, isReadOnly, hasFocus)
            Dim radius = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseRect, dpi)

            DrawInputFieldMaterialCore(canvas, baseRect, radius, dpi, spec)

            ' In the Enabled state the material alone is the finished look.
            If state = MelneZaState.Enabled Then Return

            Dim overlay = MelneZaResolver.Build(contract, state, appTheme, InteractionIntent.Normal)
            ' The overlay call is made only when the resolved overlay has a fill or a ring to
            ' draw.
            If overlay.FillEnabled OrElse overlay.RingEnabled Then
                SurfaceRing.DrawOverlay(canvas, baseRect, contract, overlay, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            End If
        End Sub

        ''' <summary>
        ''' Maps the flags to one state by fixed priority: Disabled, then Pressed, Focused, Hovered,
        ''' and Enabled last. For example, hover together with focus gives Focused, and any
        ''' combination that includes isDisabled gives Disabled.
        ''' </summary>
        Private Shared Function ResolveInputDRAVOLIOState(ByVal isDisabled As Boolean,
                                                     ByVal isPressed As Boolean,
                                                     ByVal hasFocus As Boolean,
                                                     ByVal isHover As Boolean) As MelneZaState
            If isDisabled Then Return MelneZaState.Disabled
            If isPressed Then Return MelneZaState.Pressed
            If hasFocus Then Return MelneZaState.Focused
            If isHover Then Return MelneZaState.Hovered
            Return MelneZaState.Enabled
        End Function

        Private Shared Function BuildInputFieldMaterialSpec(ByVal theme As Theming.IInputTheme,
                                                            ByVal isDisabled As Boolean,
                                                            ByVal isReadOnly As Boolean,
                                                            ByVal hasFocus As Boolean) As InputFieldMaterialSpec
            ' Both callers return earlier when the theme is Nothing, so this throw is reached only
            ' on direct misuse.
            If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))

            Dim topCol As SKColor
            Dim midCol As SKColor
            Dim botCol As SKColor
            ' The wash is the same in every state, while the inner highlight and hairline start
            ' from theme defaults and are overridden in some branches below.
            Dim wash = theme.Surface.MaterialWash
            Dim outerBorder As SKColor
            Dim innerStroke = theme.Border.InnerHighlight
            Dim hairline = theme.Border.Hairline

            ' Disabled is checked before read-only, so a field with both flags gets the disabled
            ' palette. All three gradient stops use the same colour here, which makes the body a
            ' flat fill.
            If isDisabled Then
                topCol = theme.States.DisabledFill.Color
                midCol = theme.States.DisabledFill.Color
                botCol = theme.States.DisabledFill.Color
                outerBorder = theme.Border.DisabledBorder
                innerStroke = ColorMath.WithAlpha(theme.Border.InnerHighlight, 110.0F)
                ' The hairline is dimmed only in the disabled state; the other branches keep the
                ' theme value.
                hairline = ColorMath.WithAlpha(theme.Border.Hairline, 90.0F)
            ElseIf isReadOnly Then
                topCol = theme.Surface.ReadOnlyTop
                midCol = theme.Surface.ReadOnlyMid
                botCol = theme.Surface.ReadOnlyBot
                outerBorder = theme.Border.ReadOnlyBorder
                innerStroke = ColorMath.WithAlpha(theme.Border.InnerHighlight, 150.0F)
            Else
                topCol = theme.Surface.Top
                midCol = theme.Surface.Mid
                botCol = theme.Surface.Bot
                outerBorder = theme.Border.Outer
                ' Focus blends the outer border with FocusBase at 0.34 and the inner highlight
                ' with the surface top at 0.35, which tints both rather than replacing them.
                If hasFocus Then
                    outerBorder = ColorMath.Mix(theme.Border.Outer, theme.Border.FocusBase, 0.34F)
                    innerStroke = ColorMath.Mix(theme.Border.InnerHighlight, theme.Surface.Top, 0.35F)
                End If
            End If

            Return New InputFieldMaterialSpec With {
                .Top = topCol,
                .Mid = midCol,
                .Bot = botCol,
                .Wash = wash,
                .BorderOuter = outerBorder,
                .BorderInner = innerStroke,
                .Hairline = hairline
            }
        End Function

        ''' <summary>
        ''' Shared by both entry points. It fills the body, clips the wash to the rounded shape,
        ''' then strokes outer, inner and hairline in that order, so the hairline ends up on top.
        ''' </summary>
        Private Sub DrawInputFieldMaterialCore(ByVal canvas As SKCanvas,
                                               ByVal outer As SKRect,
                                               ByVal radius As Single,
                                               ByVal dpi As Single,
                                               ByVal spec As InputFieldMaterialSpec)
            If _disposed OrElse canvas Is Nothing OrElse outer.Width <= 1.0F OrElse outer.Height <= 1.0F Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' The path is released by Using, and the shader is released in Finally so that it is
            ' disposed even if creating the paint or drawing throws.
            Using roundRectPath As New SKPath()
                roundRectPath.AddRoundRect(outer, radius, radius, SKPathDirection.Clockwise)

                Dim bodyShader As SKShader = Nothing
                Try
                    ' The gradient runs top to bottom along the left edge, which gives the same
                    ' result as any vertical line. The middle stop sits at 0.48.
                    bodyShader = SKShader.CreateLinearGradient(New SKPoint(outer.Left, outer.Top),
                                                               New SKPoint(outer.Left, outer.Bottom),
                                                               New SKColor() {spec.Top, spec.Mid, spec.Bot},
                                                               New Single() {0.0F, 0.48F, 1.0F},
                                                               SKShaderTileMode.Clamp)

                    Using bodyFillPaint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = bodyShader
                    }
                        canvas.DrawPath(roundRectPath, bodyFillPaint)
                    End Using
                Finally
                    SurfacePrimitivesPainter.DisposeShader(bodyShader)
                End Try

                ' The wash rect has square corners, so the rounded clip keeps it inside the body
                ' outline.
                SurfacePrimitivesPainter.WithClipRoundRect(canvas, outer, radius, Sub() DrawMaterialWash(canvas, outer, spec.Wash))
                DrawOuterStroke(canvas, outer, radius, dpi, spec.BorderOuter)
                DrawInnerStroke(canvas, outer, radius, dpi, spec.BorderInner)
                DrawHairlineStroke(canvas, outer, radius, dpi, spec.Hairline)
            End Using
        End Sub

        Private Shared Sub DrawMaterialWash(ByVal canvas As SKCanvas,
                                          ByVal outer As SKRect,
                                          ByVal wash As SKColor)
            ' A fully transparent wash is skipped before any shader is built.
            If canvas Is Nothing OrElse outer.Width <= 1.0F OrElse outer.Height <= 1.0F OrElse wash.Alpha = 0 Then Return

            ' The wash covers the top 68% of the height, with at least 1 unit. A 30-tall field
            ' gets a band 20.4 tall.
            Dim washRect As New SKRect(outer.Left, outer.Top, outer.Right, outer.Top + Math.Max(outer.Height * 0.68F, 1.0F))
            Dim washShader As SKShader = Nothing
            Try
                ' The wash alpha is set to 120 at the top, 46 at 55% of the band and 0 at its
                ' bottom, so it fades out before the lower third of the field.
                washShader = SKShader.CreateLinearGradient(New SKPoint(washRect.Left, washRect.Top),
                                                           New SKPoint(washRect.Left, washRect.Bottom),
                                                           New SKColor() {ColorMath.WithAlpha(wash, 120.0F),
                                                                          ColorMath.WithAlpha(wash, 46.0F),
                                                                          ColorMath.WithAlpha(wash, 0.0F)},
                                                           New Single() {0.0F, 0.55F, 1.0F},
                                                           SKShaderTileMode.Clamp)

                Using washPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = washShader
                }
                    canvas.DrawRect(washRect, washPaint)
                End Using
            Finally
                SurfacePrimitivesPainter.DisposeShader(washShader)
            End Try
        End Sub

        ''' <summary>
        ''' Strokes the outermost ring. The last two values passed to BuildStrokeRoundRectInfo are 0
        ''' and max(1.05×dpi, 1), so at dpi 2 the second is 2.1.
        ''' </summary>
        Private Shared Sub DrawOuterStroke(ByVal canvas As SKCanvas,
                                           ByVal outer As SKRect,
                                           ByVal radius As Single,
                                           ByVal dpi As Single,
                                           ByVal color As SKColor)
            ' A transparent colour skips the stroke entirely, so a theme can turn it off through
            ' alpha alone.
            If canvas Is Nothing OrElse color.Alpha = 0 Then Return
            Dim strokeInfo As SurfacePrimitivesPainter.StrokeRoundRectInfo = SurfacePrimitivesPainter.BuildStrokeRoundRectInfo(outer, radius, dpi, 0.0F, Math.Max(1.05F * dpi, 1.0F))
            ' A result without a value means the stroke geometry could not be built, and nothing
            ' is drawn.
            If Not strokeInfo.HasValue Then Return

            ' Stroke paints turn dithering off, while the gradient fills turn it on.
            Using outerBorderPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeWidth = strokeInfo.StrokeWidth,
                .Color = color
            }
                canvas.DrawRoundRect(strokeInfo.Rect, strokeInfo.Radius, strokeInfo.Radius, outerBorderPaint)
            End Using
        End Sub

        Private Shared Sub DrawInnerStroke(ByVal canvas As SKCanvas,
                                           ByVal outer As SKRect,
                                           ByVal radius As Single,
                                           ByVal dpi As Single,
                                           ByVal color As SKColor)
            If canvas Is Nothing OrElse color.Alpha = 0 Then Return
            ' Uses 1×dpi and max(1, 0.9×dpi) where the outer stroke uses 0 and max(1.05×dpi, 1).
            ' At dpi 1.5 these values are 1.5 and 1.35.
            Dim strokeInfo As SurfacePrimitivesPainter.StrokeRoundRectInfo = SurfacePrimitivesPainter.BuildStrokeRoundRectInfo(outer, radius, dpi, 1.0F * dpi, Math.Max(1.0F, 0.9F * dpi))
            If Not strokeInfo.HasValue Then Return

            Using innerStrokePaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeWidth = strokeInfo.StrokeWidth,
                .Color = color
            }
                canvas.DrawRoundRect(strokeInfo.Rect, strokeInfo.Radius, strokeInfo.Radius, innerStrokePaint)
            End Using
        End Sub

        Private Shared Sub DrawHairlineStroke(ByVal canvas As SKCanvas,
                                              ByVal outer As SKRect,
                                              ByVal radius As Single,
                                              ByVal dpi As Single,
                                              ByVal color As SKColor)
            If canvas Is Nothing OrElse color.Alpha = 0 Then Return
            ' The last value is a fixed 1 instead of a dpi-scaled width, unlike the outer and
            ' inner strokes.
            Dim strokeInfo As SurfacePrimitivesPainter.StrokeRoundRectInfo = SurfacePrimitivesPainter.BuildStrokeRoundRectInfo(outer, radius, dpi, 0.0F, 1.0F)
            If Not strokeInfo.HasValue Then Return

            Using hairlinePaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeWidth = strokeInfo.StrokeWidth,
                .Color = color
            }
                canvas.DrawRoundRect(strokeInfo.Rect, strokeInfo.Radius, strokeInfo.Radius, hairlinePaint)
            End Using
        End Sub

        ''' <summary>
        ''' A value type holding the seven colours for one state. It is built by
        ''' BuildInputFieldMaterialSpec and read by the core draw and its wash and stroke helpers.
        ''' </summary>
        Private Structure InputFieldMaterialSpec
            Public Top As SKColor
            Public Mid As SKColor
            Public Bot As SKColor
            Public Wash As SKColor
            Public BorderOuter As SKColor
            Public BorderInner As SKColor
            Public Hairline As SKColor
        End Structure

    End Class

End Namespace
