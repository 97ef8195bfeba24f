' Paints a toggle switch in four passes on one canvas: the pill-shaped track, an optional
' interaction overlay over the track, the round thumb, then the left-aligned label. Geometry comes
' from ToggleSwitchLayoutHelper.BuildLayout, colours from the context's toggle-switch theme, and
' the overlay from MelneZaResolver using one state picked by priority from the control's flags.
' Draw either paints every pass or returns early when the canvas, context, bounds, layout or theme
' sections are missing; only a null contract throws. One fill paint lives across calls and is
' disposed with the painter, while gradient and stroke paints are created and disposed per call.
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components
''' <summary>
''' Internal painter that encapsulates all SkiaSharp drawing, layout math,
''' and theme-token resolution for <see cref="DRAVOLIOToggleSwitch"/>.
''' Handles track, thumb and label.
''' </summary>
Friend NotInheritable Class ToggleSwitchPainter
    Implements IDisposable

    ''' <summary>
    ''' Set by the first Dispose. Afterwards Draw returns silently, and further Dispose calls do
    ''' nothing.
    ''' </summary>
    Private _disposed As Boolean
    Private ReadOnly _shadow As New DRAVOLIOShadowPainter()

    ' ── Persistent paints ────────────────────────────────────────────────────
    Private ReadOnly _fill As New SKPaint() With {
        .IsAntialias = True, .IsDither = True,
        .Style = SKPaintStyle.Fill
    }

    ''' <summary>
    ''' _disposed is set before releasing anything, so a repeated call returns at once. Each
    ''' resource is disposed in its own Try, so a failure in the shadow painter still lets the fill
    ''' paint be released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        Try
            _shadow.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
        End Try
        Try
            _fill.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
        End Try
    End Sub

    ' ══ Public entry point ───────────────────────────────────────────────────

    Public Sub Draw(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal boundsPx As SKRect, ByVal text As String, ByVal dpi As Single, ByVal isHover As Boolean, ByVal isPressed As Boolean, ByVal hasFocus As Boolean, ByVal isEnabled As Boolean, ByVal isChecked As Boolean, ByVal contract As DRAVOLIOResolvedComponentContract)
        ' A null canvas, a null context or a disposed painter are silent no-ops, but a null
        ' contract is treated as a caller error and throws.
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        ' Bounds of 1 px or less in either dimension draw nothing; the same 1 px threshold is
        ' reused for the track, thumb and text rects.
        If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return
        ' The same seven layers are passed both as the scope's layer list and to RequireAnyLayer.
        ' This runs before the theme and layout checks, so it happens even when nothing ends up
        ' drawn.
        DRAVOLIOArchitectureRuntime.
            CreateRenderScopeForComponent(Of DRAVOLIOToggleSwitch)(
                "ToggleSwitchPainter",
                contract,
                New DRAVOLIORenderLayer() {
                    DRAVOLIORenderLayer.Surface,
                    DRAVOLIORenderLayer.Shadow,
                    DRAVOLIORenderLayer.Text,
                    DRAVOLIORenderLayer.Border,
                    DRAVOLIORenderLayer.Hover,
                    DRAVOLIORenderLayer.Pressed,
                    DRAVOLIORenderLayer.Focus}).
            RequireAnyLayer(
                New DRAVOLIORenderLayer() {
                    DRAVOLIORenderLayer.Surface,
                    DRAVOLIORenderLayer.Shadow,
                    DRAVOLIORenderLayer.Text,
                    DRAVOLIORenderLayer.Border,
                    DRAVOLIORenderLayer.Hover,
                    DRAVOLIORenderLayer.Pressed,
                    DRAVOLIORenderLayer.Focus})

        ' Normalised once here and then passed to the overlay and the label, so every pass uses
        ' the same dpi.
        dpi = PixelSnap.SafeDpi(dpi)

        ' Layout depends on the text and on the pressed and checked flags as well as the bounds.
        ' If the track or thumb comes out at 1 px or less, nothing is drawn, including the label.
        Dim layout As ToggleSwitchLayoutHelper.LayoutInfo = ToggleSwitchLayoutHelper.BuildLayout(ctx, boundsPx, dpi, text, isPressed, isChecked)
        If layout.TrackRect.Width <= 1.0F OrElse layout.TrackRect.Height <= 1.0F OrElse
           layout.ThumbRect.Width <= 1.0F OrElse layout.ThumbRect.Height <= 1.0F Then Return

        Dim theme As IMASAppTheme = ctx.Theme
        Dim tsTheme As IMASToggleSwitchTheme = ctx.ToggleSwitchTheme
        ' Any missing theme section aborts the whole paint, which lets the helpers below read
        ' tsTheme.Track, Thumb and Text without null checks.
        If theme Is Nothing OrElse tsTheme Is Nothing OrElse
           tsTheme.Track Is Nothing OrElse tsTheme.Thumb Is Nothing OrElse tsTheme.Text Is Nothing Then Return

        DrawTrack(canvas, layout.TrackRect, tsTheme, isEnabled, isChecked)

        ' The overlay is drawn after the track and before the thumb, so hover, press and focus
        ' styling sits on the track while the thumb stays on top.
        Dim interactionState As MelneZaState = ResolveSwitchMelneZaState(isEnabled, isHover, isPressed, hasFocus, isChecked)
        Dim interactionSpec As DRAVOLIOVisualInteractionOverlaySpec = MelneZaResolver.Build(
            contract,
            interactionState,
            theme,
            DRAVOLIOVisualInteractionIntent.Normal)

        ' Only drawn when the resolved spec enables a fill or a ring; otherwise the track is left
        ' as painted.
        If interactionSpec.FillEnabled OrElse interactionSpec.RingEnabled Then
            DRAVOLIOSurfaceInteractionRing.DrawOverlay(
                canvas,
                layout.TrackRect,
                contract,
                interactionSpec,
                dpi,
                -1.0F,
                -1.0F,
                -1.0F,
                -1.0F)
        End If

        DrawThumb(canvas, layout.ThumbRect, tsTheme, isEnabled, isChecked)
        DrawLabel(canvas, ctx, layout.TextRect, dpi, text, tsTheme, isEnabled)
    End Sub

    ' ══ Draw helpers ────────────────────────────────────────────────────────

    Private Sub DrawTrack(ByVal canvas As SKCanvas, ByVal trackRect As SKRect, ByVal tsTheme As IMASToggleSwitchTheme, ByVal isEnabled As Boolean, ByVal isChecked As Boolean)
        ' Disabled colours take precedence over checked ones, so a disabled switch that is on
        ' still uses the Disabled set.
        If canvas Is Nothing OrElse trackRect.Width <= 1.0F OrElse trackRect.Height <= 1.0F Then Return

        Dim top As SKColor
        Dim bottom As SKColor
        Dim border As SKColor
        If Not isEnabled Then
            top = tsTheme.Track.DisabledTop : bottom = tsTheme.Track.DisabledBottom : border = tsTheme.Track.DisabledBorder
        ElseIf isChecked Then
            top = tsTheme.Track.OnTop : bottom = tsTheme.Track.OnBottom : border = tsTheme.Track.OnBorder
        Else
            top = tsTheme.Track.OffTop : bottom = tsTheme.Track.OffBottom : border = tsTheme.Track.OffBorder
        End If

        ' Vertical gradient from the top colour at the top edge to the bottom colour at the bottom
        ' edge; Clamp holds the end colours beyond that span. The shader and its paint are created
        ' and disposed on every call.
        Using fill = SKShader.CreateLinearGradient(
            New SKPoint(trackRect.Left, trackRect.Top),
            New SKPoint(trackRect.Left, trackRect.Bottom),
            New SKColor() {top, bottom},
            New Single() {0.0F, 1.0F},
            SKShaderTileMode.Clamp),
            gradientPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = fill
            }
            ' A corner radius of half the height makes a pill shape: a 40 x 20 track gets radius
            ' 10, so both ends are full semicircles.
            canvas.DrawRoundRect(trackRect, trackRect.Height * 0.5F, trackRect.Height * 0.5F, gradientPaint)
        End Using

        Using borderPaint = New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = 1.0F,
            .Color = border
        }
            ' The 1 px border is stroked after the fill on the same rounded rect, so it lies over
            ' the gradient's edge.
            canvas.DrawRoundRect(trackRect, trackRect.Height * 0.5F, trackRect.Height * 0.5F, borderPaint)
        End Using
    End Sub

    Private Sub DrawThumb(ByVal canvas As SKCanvas, ByVal thumbRect As SKRect, ByVal tsTheme As IMASToggleSwitchTheme, ByVal isEnabled As Boolean, ByVal isChecked As Boolean)
        If canvas Is Nothing OrElse thumbRect.Width <= 1.0F OrElse thumbRect.Height <= 1.0F Then Return

        Dim fillColor As SKColor
        Dim borderColor As SKColor
        If Not isEnabled Then
            fillColor = tsTheme.Thumb.DisabledFill : borderColor = tsTheme.Thumb.DisabledBorder
        ElseIf isChecked Then
            fillColor = tsTheme.Thumb.OnFill : borderColor = tsTheme.Thumb.OnBorder
        Else
            fillColor = tsTheme.Thumb.OffFill : borderColor = tsTheme.Thumb.OffBorder
        End If

        ' The shared _fill paint is recoloured on every call, so it always carries the current
        ' thumb state's colour. Only the border paint is allocated per call, and disabled again
        ' takes precedence over checked.
        _fill.Color = fillColor
        canvas.DrawOval(thumbRect, _fill)
        Using borderPaint = New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = 1.0F,
            .Color = borderColor
        }
            canvas.DrawOval(thumbRect, borderPaint)
        End Using
    End Sub

    Private Sub DrawLabel(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal textRect As SKRect, ByVal dpi As Single, ByVal text As String, ByVal tsTheme As IMASToggleSwitchTheme, ByVal isEnabled As Boolean)
        ' Null or empty text draws nothing, and the label is skipped when its rect is 1 px or
        ' less.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse textRect.Width <= 1.0F OrElse textRect.Height <= 1.0F OrElse String.IsNullOrEmpty(text) Then Return

        ' Unlike the track and thumb, the label has only normal and disabled colours, so the
        ' checked state does not change it.
        Dim textColor As SKColor = If(isEnabled, tsTheme.Text.Normal, tsTheme.Text.Disabled)

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            text,
            textRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
            textColor,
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

    ''' <summary>
    ''' Picks one state by fixed priority: Disabled, then Pressed, Focused, Hovered, Checked, and
    ''' Enabled last. For example, a switch that is enabled, focused, hovered and checked resolves
    ''' to Focused, so the overlay shows only the focus styling while focus is held.
    ''' </summary>
    Private Shared Function ResolveSwitchMelneZaState(
    ByVal isEnabled As Boolean,
    ByVal isHover As Boolean,
    ByVal isPressed As Boolean,
    ByVal hasFocus As Boolean,
    ByVal isChecked As Boolean) As MelneZaState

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
