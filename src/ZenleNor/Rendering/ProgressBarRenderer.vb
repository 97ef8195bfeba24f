' Draws a determinate progress bar: an optional contained-field container, a rounded track, and a
' vertical-gradient fill whose width is the value's fraction of the minimum..maximum range. Draw
' checks the context and contract, opens a render scope and normalizes the frame mode. It then
' hands everything, including its shadow painter, to the shared DrawCore. DrawCore snaps the rect,
' derives the track rect, which is inset only in ContainedField mode, and paints the container,
' then the track, then the fill, so each layer covers the one before. Non-finite or empty ranges
' give an empty bar, and any partial fill is widened to at least the theme's minimum visible
' width.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Imports ZenleNor.Architecture
Imports ZenleNor.General
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Theming

Namespace ZenleNor.Rendering

    Friend NotInheritable Class ProgressBarRenderer
        Implements IDisposable

        ' ------------------------------------------------------------
        ' State
        ' ------------------------------------------------------------

        Private ReadOnly _shadow As DRAVOLIOShadowPainter
        ''' <summary>
        ''' Set by the first Dispose; afterwards Draw returns immediately and the shadow painter is
        ''' not disposed a second time.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New()
            _shadow = New DRAVOLIOShadowPainter()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Me._disposed Then Return
            Me._disposed = True

            If Me._shadow IsNot Nothing Then Me._shadow.Dispose()
        End Sub

        Friend Sub Draw(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            r As SKRect,
            minimum As Double,
            maximum As Double,
            value As Double,
            visualState As DRAVOLIOProgressBarState,
            frameMode As DRAVOLIOProgressBarFrameMode,
            containerSurfaceMaterialKey As String,
            containerBorderStrength As DRAVOLIOSurfaceStrength,
            containerSurfaceStrength As DRAVOLIOSurfaceStrength,
            contract As DRAVOLIOResolvedComponentContract
            )

            ' A disposed renderer, a missing canvas or a missing context draws nothing; only a
            ' missing contract throws.
            If Me._disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            ' A render scope for DRAVOLIOProgressBar is opened on the contract with the Surface,
            ' Border and Shadow layers, and any one of them is required.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOProgressBar)(
                NameOf(ProgressBarRenderer),
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Shadow
                ).RequireAnyLayer(
                    DRAVOLIORenderLayer.Surface,
                    DRAVOLIORenderLayer.Border,
                    DRAVOLIORenderLayer.Shadow
                )

            ' DPI and progress theme are taken from the context. Frame-mode values other than None
            ' and ContainedField are turned into None here, so DrawCore sees only those two.
            DrawCore(
                canvas,
                ctx,
                ctx.Dpi,
                ctx.ProgressTheme,
                r,
                minimum,
                maximum,
                value,
                visualState,
                NormalizeFrameMode(frameMode),
                containerSurfaceMaterialKey,
                containerBorderStrength,
                containerSurfaceStrength,
                contract,
                _shadow
                )
        End Sub

        ''' <summary>
        ''' Shared and stateless: the shadow painter is passed in rather than read from a field. A
        ''' missing theme or a rect of 6 px or less on either side draws nothing, not even the
        ''' track.
        ''' </summary>
        Private Shared Sub DrawCore(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            dpi As Single,
            theme As IMASProgressTheme,
            r As SKRect,
            minimum As Double,
            maximum As Double,
            value As Double,
            visualState As DRAVOLIOProgressBarState,
            frameMode As DRAVOLIOProgressBarFrameMode,
            containerSurfaceMaterialKey As String,
            containerBorderStrength As DRAVOLIOSurfaceStrength,
            containerSurfaceStrength As DRAVOLIOSurfaceStrength,
            contract As DRAVOLIOResolvedComponentContract,
            shadow As DRAVOLIOShadowPainter
            )

            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If theme Is Nothing Then Return
            If r.Width <= 6 OrElse r.Height <= 6 Then Return

            dpi = PixelSnap.SafeDpi(dpi)

            ' The outer radius belongs to the snapped container rect; the track gets its own
            ' radius below.
            Dim pixelRect As SKRect = PixelSnap.SnapRectHalf(r)
            Dim radius As Single =
                DRAVOLIORadiusResolver.ResolveSurfacePx(contract, pixelRect, dpi)

            radius = PixelSnap.SafeRadius(radius)

            ' In None mode the track is the whole snapped rect; in ContainedField mode it is inset
            ' by the container padding.
            Dim trackRect As SKRect = ResolveTrackRect(
                pixelRect,
                dpi,
                frameMode
                )

            ' A track of 1 px or less makes the whole bar, including the container, draw nothing.
            If trackRect.Width <= 1 OrElse trackRect.Height <= 1 Then Return

            ' The radius is resolved again for the smaller track rect, so the track's corners
            ' follow its own size, not the container's.
            Dim trackRadius As Single =
                DRAVOLIORadiusResolver.ResolveSurfacePx(contract, trackRect, dpi)

            trackRadius = PixelSnap.SafeRadius(trackRadius)

            ' Only a contained field gets a container with shadow and material surface behind the
            ' track.
            If frameMode = DRAVOLIOProgressBarFrameMode.ContainedField Then
                DrawContainer(
                    canvas,
                    ctx,
                    pixelRect,
                    radius,
                    containerSurfaceMaterialKey,
                    containerBorderStrength,
                    containerSurfaceStrength,
                    contract,
                    shadow,
                    dpi
                    )
            End If

            Dim frac As Single =
                ResolveFraction(
                    minimum,
                    maximum,
                    value
                    )

            ' The track is drawn for any fraction, so a bar at its minimum value still shows an
            ' empty track.
            DrawTrack(
                canvas,
                trackRect,
                trackRadius,
                theme.Track
                )

            ' A zero fraction draws no fill; this also covers invalid ranges, which
            ' ResolveFraction maps to 0.
            If frac <= 0.0F Then Return

            DrawFill(
                canvas,
                trackRect,
                trackRadius,
                frac,
                theme,
                visualState,
                dpi
                )
        End Sub

        ''' <summary>
        ''' Resolves strength levels, frame strength and material key the same way the operation
        ''' progress box renderer does. It then draws the shadow and then the surface, both on the
        ''' container rect and radius.
        ''' </summary>
        Private Shared Sub DrawContainer(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            rect As SKRect,
            radius As Single,
            materialKey As String,
            borderStrength As DRAVOLIOSurfaceStrength,
            surfaceStrength As DRAVOLIOSurfaceStrength,
            contract As DRAVOLIOResolvedComponentContract,
            shadow As DRAVOLIOShadowPainter,
            dpi As Single
            )

            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If contract Is Nothing Then Return
            ' A container of 1 px or less on either axis is skipped, though the track and fill are
            ' still drawn by DrawCore.
            If rect.Width <= 1 OrElse rect.Height <= 1 Then Return

            Dim surfaceTheme As DRAVOLIOSurfaceThemeProfile =
                DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)

            Dim resolvedBorderStrengthLevel As Integer =
                ResolveStrengthLevel(
                    borderStrength,
                    surfaceTheme,
                    True
                    )

            Dim resolvedSurfaceStrengthLevel As Integer =
                ResolveStrengthLevel(
                    surfaceStrength,
                    surfaceTheme,
                    False
                    )

            Dim frameStrength As DRAVOLIOSurfaceFrameStrength =
                ToFrameStrength(
                    resolvedBorderStrengthLevel
                    )

            ' Null, blank or "auto" in any case is not explicit; only null or blank is replaced by
            ' the platform default key.
            Dim explicitMaterial As Boolean =
                HasExplicitMaterialKey(
                    materialKey
                    )

            Dim resolvedMaterialKey As String =
                NormalizeMaterialKey(
                    materialKey
                    )

            ' With no shadow painter, the surface is still drawn, just without a shadow.
            If shadow IsNot Nothing Then
                DrawContainerShadow(
                    canvas,
                    rect,
                    radius,
                    contract,
                    shadow,
                    dpi,
                    surfaceTheme
                    )
            End If

            DRAVOLIOSurfaceMaterialComponentGateway.TryDrawProgressSurface(
                canvas,
                ctx,
                rect,
                resolvedMaterialKey,
                dpi,
                radius,
                explicitMaterial,
                1.0F,
                resolvedSurfaceStrengthLevel,
                resolvedBorderStrengthLevel,
                frameStrength
                )
        End Sub

        ''' <summary>
        ''' The layer geometry comes from the contract's layered spec and the colour from the theme,
        ''' and the shadow is drawn under the same rect and radius as the surface.
        ''' </summary>
        Private Shared Sub DrawContainerShadow(
            canvas As SKCanvas,
            rect As SKRect,
            radius As Single,
            contract As DRAVOLIOResolvedComponentContract,
            shadow As DRAVOLIOShadowPainter,
            dpi As Single,
            surfaceTheme As DRAVOLIOSurfaceThemeProfile
            )

            If canvas Is Nothing Then Return
            If shadow Is Nothing Then Return
            If contract Is Nothing Then Return

            Dim shadowSpec As DRAVOLIOLayeredShadowSpec =
                DRAVOLIOShadowResolver.ResolveLayered(contract)

            Dim baseShadowColor As SKColor =
                ResolveContainerShadowBase(surfaceTheme)

            shadow.DrawLayeredShadow(
                canvas,
                rect,
                radius,
                dpi,
                baseShadowColor,
                shadowSpec
                )
        End Sub

        ''' <summary>
        ''' Returns the first theme shadow colour with a nonzero alpha, checking Chrome.ShadowBase,
        ''' Chrome.ShadowAmbient, Chrome.ShadowContact, then Frame.ShadowBase; otherwise it returns
        ''' the core ShadowBase.
        ''' </summary>
        Private Shared Function ResolveContainerShadowBase(
            surfaceTheme As DRAVOLIOSurfaceThemeProfile
            ) As SKColor

            If surfaceTheme IsNot Nothing Then
                If surfaceTheme.Chrome.ShadowBase.Alpha <> 0 Then
                    Return surfaceTheme.Chrome.ShadowBase
                End If

                If surfaceTheme.Chrome.ShadowAmbient.Alpha <> 0 Then
                    Return surfaceTheme.Chrome.ShadowAmbient
                End If

                If surfaceTheme.Chrome.ShadowContact.Alpha <> 0 Then
                    Return surfaceTheme.Chrome.ShadowContact
                End If

                If surfaceTheme.Frame.ShadowBase.Alpha <> 0 Then
                    Return surfaceTheme.Frame.ShadowBase
                End If
            End If

            Return Values.Color.Core.ShadowBase
        End Function

        ''' <summary>
        ''' An explicit strength is cast and clamped to 1..6. Auto uses the theme's chrome default
        ''' for border or surface, or 3 when there is no theme.
        ''' </summary>
        Private Shared Function ResolveStrengthLevel(
            value As DRAVOLIOSurfaceStrength,
            surfaceTheme As DRAVOLIOSurfaceThemeProfile,
            isBorder As Boolean
            ) As Integer

            If value <> DRAVOLIOSurfaceStrength.Auto Then
                Return ClampStrength(CInt(value))
            End If

            If surfaceTheme IsNot Nothing Then
                If isBorder Then
                    Return ClampStrength(surfaceTheme.Chrome.DefaultBorderStrengthLevel)
                End If

                Return ClampStrength(surfaceTheme.Chrome.DefaultSurfaceStrengthLevel)
            End If

            Return 3
        End Function

        ''' <summary>
        ''' For example, -2 becomes 1, 8 becomes 6 and 5 stays 5.
        ''' </summary>
        Private Shared Function ClampStrength(value As Integer) As Integer
            If value < 1 Then Return 1
            If value > 6 Then Return 6
            Return value
        End Function

        Private Shared Function NormalizeMaterialKey(value As String) As String
            Dim key As String = If(value, String.Empty).Trim()

            If key.Length = 0 Then
                Return "surface.material.platform-default"
            End If

            Return key
        End Function

        Private Shared Function HasExplicitMaterialKey(value As String) As Boolean
            Dim key As String = If(value, String.Empty).Trim()

            Return (
                key.Length > 0 AndAlso
                Not String.Equals(
                    key,
                    "auto",
                    StringComparison.OrdinalIgnoreCase
                )
            )
        End Function

        ''' <summary>
        ''' Clamping first means every integer lands on Level1..Level6.
        ''' </summary>
        Private Shared Function ToFrameStrength(value As Integer) As DRAVOLIOSurfaceFrameStrength
            Select Case ClampStrength(value)
                Case 1 : Return DRAVOLIOSurfaceFrameStrength.Level1
                Case 2 : Return DRAVOLIOSurfaceFrameStrength.Level2
                Case 3 : Return DRAVOLIOSurfaceFrameStrength.Level3
                Case 4 : Return DRAVOLIOSurfaceFrameStrength.Level4
                Case 5 : Return DRAVOLIOSurfaceFrameStrength.Level5
                Case Else : Return DRAVOLIOSurfaceFrameStrength.Level6
            End Select
        End Function

        ''' <summary>
        ''' Fills the rounded track with the theme background, then strokes a 1 px border in the
        ''' theme border colour. The stroke is centred on the rect edge, so half of it lies outside
        ''' the track.
        ''' </summary>
        Private Shared Sub DrawTrack(
            canvas As SKCanvas,
            rect As SKRect,
            radius As Single,
            theme As DRAVOLIOProgressTrackTheme
            )

            Using backgroundPaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = theme.Background
            }

                canvas.DrawRoundRect(rect, radius, radius, backgroundPaint)
            End Using

            Using borderPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = 1.0F,
                .Color = theme.Border
            }

                canvas.DrawRoundRect(rect, radius, radius, borderPaint)
            End Using
        End Sub

        ''' <summary>
        ''' The fill is a plain rect whose width is frac times the track width, clipped to the
        ''' track's rounded outline. Both ends therefore follow the track's corners, and the clip
        ''' also confines the fill to the track.
        ''' </summary>
        Private Shared Sub DrawFill(
            canvas As SKCanvas,
            rect As SKRect,
            radius As Single,
            frac As Single,
            theme As IMASProgressTheme,
            state As DRAVOLIOProgressBarState,
            dpi As Single
            )

            ' The fraction is clamped again here, so values outside 0..1 cannot make the fill
            ' wider than the track.
            frac = Math.Max(0.0F, Math.Min(1.0F, frac))
            Dim w As Single = rect.Width * frac

            Dim minFillW As Single = ResolveMinimumVisibleFillWidthPx(theme, dpi)
            ' Only partial fills are widened, and never past the track. For example, a 200 px
            ' track at 0.01 gives 2 px; with a 6 dip minimum at dpi 1.5 it becomes 9 px. A full
            ' bar keeps the exact track width.
            If (frac > 0.0F AndAlso frac < 1.0F) AndAlso minFillW > 0.0F Then
                w = Math.Min(rect.Width, Math.Max(w, minFillW))
            End If

            ' A fill a quarter pixel or narrower is not drawn.
            If w <= 0.25F OrElse rect.Height <= 0.25F Then Return

            Dim fillRect As New SKRect(rect.Left, rect.Top, rect.Left + w, rect.Bottom)
            ' The success, warning and danger states pick their own fill colours; every other
            ' state uses Normal.
            Dim fillTheme As ProgressFillStateTheme = ResolveFill(theme.Fill, state)

            ' The gradient runs top to bottom across the fill's height with three evenly spaced
            ' stops, since no positions are given. Clamp holds the end colours beyond the two
            ' points.
            Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(fillRect.Left, fillRect.Top),
                New SKPoint(fillRect.Left, fillRect.Bottom),
                New SKColor() {fillTheme.Top, fillTheme.Mid, fillTheme.Bottom},
                Nothing,
                SKShaderTileMode.Clamp
            )

                Using p As New SKPaint() With {
                    .IsAntialias = True,
                    .Shader = shader
                }

                    ' Save and Restore keep the clip limited to this fill; the clip is set with
                    ' antialiasing off.
                    Using clipPath As New SKPath()
                        clipPath.AddRoundRect(rect, radius, radius, SKPathDirection.Clockwise)

                        canvas.Save()
                        canvas.ClipPath(clipPath, SKClipOperation.Intersect, False)
                        canvas.DrawRect(fillRect, p)
                        canvas.Restore()
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Returns the container rect unchanged in None mode, when the padding is zero, or when the
        ''' inset would leave 1 px or less; otherwise the container is shrunk on all four sides and
        ''' snapped.
        ''' </summary>
        Private Shared Function ResolveTrackRect(
            containerRect As SKRect,
            dpi As Single,
            frameMode As DRAVOLIOProgressBarFrameMode
            ) As SKRect

            If frameMode <> DRAVOLIOProgressBarFrameMode.ContainedField Then
                Return containerRect
            End If

            Dim inset As Single = ResolveContainerPaddingPx(containerRect, dpi)
            If inset <= 0.0F Then Return containerRect

            Dim trackRect As SKRect = containerRect
            trackRect.Inflate(-inset, -inset)

            If trackRect.Width <= 1 OrElse trackRect.Height <= 1 Then
                Return containerRect
            End If

            Return PixelSnap.SnapRectHalf(trackRect)
        End Function

        ''' <summary>
        ''' The desired padding is the ContainerPadding token times dpi. It is capped so the track
        ''' keeps at least 8 * dpi of height and 48 * dpi of width, and is never negative. For
        ''' example, at dpi 1 a 200 x 12 container allows at most (12 - 8) / 2 = 2 px, whatever the
        ''' token is.
        ''' </summary>
        Private Shared Function ResolveContainerPaddingPx(
            containerRect As SKRect,
            dpi As Single
            ) As Single

            dpi = PixelSnap.SafeDpi(dpi)

            Dim desired As Single = ZenleNor.Values.ProgressBarTokens.ContainerPadding * dpi
            ' The subtraction can go negative for small containers; Max with 0 turns that into no
            ' inset.
            Dim maxYInset As Single =
                Math.Max(
                    0.0F,
                    (containerRect.Height - (8.0F * dpi)) * 0.5F
                    )

            Dim maxXInset As Single =
                Math.Max(
                    0.0F,
                    (containerRect.Width - (48.0F * dpi)) * 0.5F
                    )

            Return Math.Max(
                0.0F,
                Math.Min(
                    desired,
                    Math.Min(
                        maxYInset,
                        maxXInset
                    )
                )
            )
        End Function

        ''' <summary>
        ''' Known modes pass through; any other value, such as an out-of-range cast, is drawn as
        ''' None.
        ''' </summary>
        Private Shared Function NormalizeFrameMode(value As DRAVOLIOProgressBarFrameMode) As DRAVOLIOProgressBarFrameMode
            Select Case value
                Case DRAVOLIOProgressBarFrameMode.None,
                     DRAVOLIOProgressBarFrameMode.ContainedField
                    Return value

                Case Else
                    Return DRAVOLIOProgressBarFrameMode.None
            End Select
        End Function

        ''' <summary>
        ''' The theme's minimum fill width is in DIPs and is scaled by dpi. A missing theme, or a
        ''' NaN, infinite, zero or negative value, gives 0, which turns the minimum off.
        ''' </summary>
        Private Shared Function ResolveMinimumVisibleFillWidthPx(
            theme As IMASProgressTheme,
            dpi As Single) As Single

            If theme Is Nothing Then Return 0.0F

            Dim minFillDip As Single = theme.Metrics.MinimumVisibleFillWidthDip
            If Single.IsNaN(minFillDip) OrElse Single.IsInfinity(minFillDip) OrElse minFillDip <= 0.0F Then Return 0.0F

            Return minFillDip * PixelSnap.SafeDpi(dpi)
        End Function

        Private Shared Function ResolveFill(
            fill As DRAVOLIOProgressFillTheme,
            state As DRAVOLIOProgressBarState
            ) As ProgressFillStateTheme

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
        ''' Maps the value to 0..1 within minimum..maximum. For example, 0..200 with a value of 50
        ''' gives 0.25. A non-finite bound, or maximum &lt;= minimum, gives 0.
        ''' </summary>
        Private Shared Function ResolveFraction(
            minimum As Double,
            maximum As Double,
            value As Double
            ) As Single

            If Double.IsNaN(minimum) OrElse Double.IsInfinity(minimum) Then Return 0.0F
            If Double.IsNaN(maximum) OrElse Double.IsInfinity(maximum) Then Return 0.0F

            ' A non-finite value is treated as the minimum, so it shows an empty bar instead of
            ' failing.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                value = minimum
            End If

            If maximum <= minimum Then Return 0.0F

            ' The value is clamped into the range before dividing, so 250 in 0..200 gives 1 and -5
            ' gives 0.
            If value < minimum Then value = minimum
            If value > maximum Then value = maximum

            Dim f As Double = (value - minimum) / (maximum - minimum)

            ' This guards against a non-finite result, for example when maximum - minimum
            ' overflows to infinity for finite but extreme bounds.
            If Double.IsNaN(f) OrElse Double.IsInfinity(f) Then Return 0.0F
            If f < 0.0 Then Return 0.0F
            If f > 1.0 Then Return 1.0F

            Return CSng(f)
        End Function

    End Class

End Namespace
