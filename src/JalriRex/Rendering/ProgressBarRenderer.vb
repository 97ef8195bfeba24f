' Draws a horizontal progress bar. Draw checks its inputs and sets up a render scope for the
' progress-bar contract. DrawCore then snaps the rect, maps the value to a 0..1 fraction and
' resolves a corner radius from the contract. It paints the rounded track and, when the fraction
' is positive, a vertical-gradient fill clipped to that track and coloured by the visual state.
' Dispose only sets a flag, after which Draw returns without painting.
Imports System
Imports JalriRex.Theming
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Components
Imports JalriRex.Controls
Imports JalriRex.General

Namespace JalriRex.Rendering
Friend NotInheritable Class ProgressBarRenderer
    Implements IDisposable

    Private _disposed As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        _disposed = True
    End Sub

    ''' <summary>
    ''' A missing canvas or theme context returns silently, but a missing contract throws.
    ''' </summary>
    Public Sub Draw(canvas As SKCanvas,
                    ctx As ThemeContext,
                    r As SKRect,
                    minimum As Double,
                    maximum As Double,
                    value As Double,
                    visualState As DRAVOLIOProgressBarState,
                    contract As DRAVOLIOResolvedComponentContract)
        If _disposed OrElse
           canvas Is Nothing OrElse
           ctx Is Nothing Then Return

        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If

        ' Creates a scope for DRAVOLIOProgressBar with the Surface and Border layers, then calls
        ' RequireAnyLayer on it with the same two layers, before any drawing.
        DRAVOLIOArchitectureRuntime _
            .CreateRenderScopeForComponent(Of DRAVOLIOProgressBar)(
                "ProgressBarRenderer",
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border) _
            .RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border)

        DrawCore(canvas,
                 ctx.Dpi,
                 ctx.ProgressTheme,
                 r,
                 minimum,
                 maximum,
                 value,
                 visualState,
                 contract)
    End Sub

    ''' <summary>
    ''' A static drawing path that takes the progress theme and dpi from its caller.
    ''' </summary>
    Private Shared Sub DrawCore(canvas As SKCanvas,
                                dpi As Single,
                                theme As IProgressTheme,
                                r As SKRect,
                                minimum As Double,
                                maximum As Double,
                                value As Double,
                                visualState As DRAVOLIOProgressBarState,
                                contract As DRAVOLIOResolvedComponentContract)
        ' Skips a missing progress theme and any rect 6 px or smaller in width or height.
        If canvas Is Nothing OrElse
           theme Is Nothing OrElse
           r.Width <= 6.0F OrElse
           r.Height <= 6.0F Then Return

        Dim dpiSafe = PixelSnap.SafeDpi(dpi)
        Dim rr = PixelSnap.SnapRectHalf(r)
        ' The fraction is computed from the unsnapped numbers; only the geometry is snapped.
        Dim frac = ResolveFraction(minimum, maximum, value)

        ' The radius is resolved from the contract against the snapped rect and passed through
        ' SafeRadius; the track and the fill both use it.
        Dim radius = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, rr, dpiSafe)
        radius = PixelSnap.SafeRadius(radius)

        DrawTrack(canvas, rr, radius, theme.Track)
        ' A zero fraction draws only the empty track.
        If frac > 0.0F Then
            DrawFill(canvas, rr, radius, frac, theme, visualState)
        End If
    End Sub

    ''' <summary>
    ''' Draws the background fill, then a border stroke whose 1 px width does not change with dpi.
    ''' </summary>
    Private Shared Sub DrawTrack(canvas As SKCanvas, rect As SKRect, radius As Single, theme As ProgressTrackTheme)
        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Color = theme.Background
        }
            canvas.DrawRoundRect(rect, radius, radius, fill)
        End Using

        Using stroke As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = 1.0F,
            .Color = theme.Border
        }
            canvas.DrawRoundRect(rect, radius, radius, stroke)
        End Using
    End Sub

    Private Shared Sub DrawFill(canvas As SKCanvas,
                                rect As SKRect,
                                radius As Single,
                                frac As Single,
                                theme As IProgressTheme,
                                state As DRAVOLIOProgressBarState)
        ' Clamped again, so the fill stays within the track even if a fraction outside 0..1 is
        ' passed in.
        frac = Math.Max(0.0F, Math.Min(1.0F, frac))
        ' The fill width is proportional: a 200 px track at 0.25 gives a 50 px fill from the left
        ' edge.
        Dim fillWidth = rect.Width * frac
        Dim fillRect As New SKRect(rect.Left, rect.Top, rect.Left + fillWidth, rect.Bottom)
        Dim fillState = ResolveFill(theme.Fill, state)

        ' The top, mid and bottom colours run from top to bottom; with Nothing as the positions,
        ' SkiaSharp spaces them evenly at 0, 0.5 and 1.
        Using grad = SKShader.CreateLinearGradient(
            New SKPoint(fillRect.Left, fillRect.Top),
            New SKPoint(fillRect.Left, fillRect.Bottom),
            New SKColor() {fillState.Top, fillState.Mid, fillState.Bottom},
            Nothing,
            SKShaderTileMode.Clamp)

            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Shader = grad
            }
                Using path As New SKPath()
                    ' The fill rect is square, so clipping it to the track's rounded outline keeps
                    ' the left corners round and trims the right end where it meets the rounded
                    ' right side. Save/Restore removes the clip afterwards.
                    path.AddRoundRect(rect, radius, radius, SKPathDirection.Clockwise)
                    canvas.Save()
                    canvas.ClipPath(path, SKClipOperation.Intersect, False)
                    canvas.DrawRect(fillRect, fill)
                    canvas.Restore()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Success, Warning and Danger pick their own fill colours; any other state falls back to
    ''' Normal.
    ''' </summary>
    Private Shared Function ResolveFill(fill As ProgressFillTheme, state As DRAVOLIOProgressBarState) As ProgressFillStateTheme
        Select Case state
            Case DRAVOLIOProgressBarState.Success
                Return fill.Success
            Case DRAVOLIOProgressBarState.Warning
                Return fill.Warning
            Case DRAVOLIOProgressBarState.Danger
                Return fill.Danger
            Case Else
                Return fill.Normal
        End Select
    End Function

    ''' <summary>
    ''' Clamps the value into the range, then normalises it. Minimum 0, maximum 200 and value 50
    ''' give 0.25, and value 250 gives 1. An empty or inverted range (maximum &lt;= minimum) gives
    ''' 0, which means no fill and no division by zero.
    ''' </summary>
    Private Shared Function ResolveFraction(minimum As Double, maximum As Double, value As Double) As Single
        If maximum <= minimum Then Return 0.0F
        If value < minimum Then value = minimum
        If value > maximum Then value = maximum
        Return CSng((value - minimum) / (maximum - minimum))
    End Function
End Class
End Namespace
