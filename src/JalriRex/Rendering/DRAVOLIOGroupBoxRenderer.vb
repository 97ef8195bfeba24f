' Draws a GroupBox with SkiaSharp in a fixed back-to-front order: outer shadow, base surface,
' frame border, floating title plate with its text, then a separator line. Render checks its
' inputs, registers a render scope for the layers the spec needs, resolves the base rect and
' corner radius, and then builds one TitleLayout. That layout is shared by the border pass, which
' cuts a notch around the plate, and by the title pass. The renderer owns three painter instances
' and releases them in Dispose. After Dispose, Render draws nothing. The title plate can take its
' radius from a separate contract.
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Values


Namespace JalriRex.Rendering

''' <summary>
''' Shared rendering pipeline for the DRAVOLIO GroupBox control surface.
''' </summary>
Friend NotInheritable Class DRAVOLIOGroupBoxRenderer
    Implements IDisposable

    ''' <summary>
    ''' Chooses the base surface in Render. TransparentFrame draws no fill and also turns off the
    ''' outer shadow, in both Render and BuildRequiredLayers.
    ''' </summary>
    Friend Enum GroupBoxRenderSurfaceSource
        Acrylic = 0
        Plain = 1
        TransparentFrame = 2
    End Enum

    Friend Enum GroupBoxRenderBorderRecipe
        ListSurface = 0
        AcrylicSurface = 1
    End Enum

    ''' <summary>
    ''' Mapped to theme variants by ResolveTitlePlateVisual. Any value other than Soft or Strong
    ''' falls back to Premium.
    ''' </summary>
    Friend Enum GroupBoxRenderTitlePlateStrength
        Soft = 0
        Premium = 1
        Strong = 2
    End Enum

    ''' <summary>
    ''' Passed by value, so a caller's copy never changes during rendering. TitleLift is clamped to
    ''' 0..1 by BuildTitleLayout, and a result of 0 or less is replaced with 0.38. TitleNotchEnabled
    ''' has an effect only when DrawPremiumBorder is set.
    ''' </summary>
    Friend Structure RenderSpec
        Public Title As String
        Public SurfaceSource As GroupBoxRenderSurfaceSource
        Public BorderRecipe As GroupBoxRenderBorderRecipe
        Public BorderStrength As FrameSurfaceStrength
        Public DrawShadow As Boolean
        Public DrawSeparator As Boolean
        Public DrawPremiumBorder As Boolean
        Public Enabled As Boolean
        Public TitleNotchEnabled As Boolean
        Public TitlePlateStrength As GroupBoxRenderTitlePlateStrength
        Public TitleLift As Single
    End Structure

    ''' <summary>
    ''' Built once per Render. When HasValue is False, no title is drawn and the border is not
    ''' notched. CutRect is the plate grown a little and is used as the border clip.
    ''' </summary>
    Private Structure TitleLayout
        Public HasValue As Boolean
        Public PlateRect As SKRect
        Public TextRect As SKRect
        Public CutRect As SKRect
        Public PlateRadiusPx As Single
    End Structure

    ''' <summary>
    ''' These painters are owned by this renderer and disposed together in Dispose.
    ''' </summary>
    Private ReadOnly _surface As New SurfacePrimitivesPainter()
    Private ReadOnly _shadow As New SurfaceShadowPainter()
    Private ReadOnly _frameBorder As New FrameSurfaceBorderPainter()
    ''' <summary>
    ''' Set by Dispose. It makes Render a no-op and keeps Dispose from running twice.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Renders a GroupBox surface to the provided canvas.
    '''
    ''' Pipeline:
    '''   1. Resolve the component render scope.
    '''   2. Draw the outer shadow (optional).
    '''   3. Draw the base surface (Acrylic, Plain, or transparent frame).
    '''   4. Draw the premium frame border (optional).
    '''   5. Draw the floating title plate and title text (optional).
    '''   6. Draw the separator line beneath the header area (optional).
    '''
    ''' The canvas is expected to already be positioned at the client origin.
    ''' All rects are in device pixels.
    ''' </summary>
    ''' <param name="canvas">Target SKCanvas.</param>
    ''' <param name="ctx">Active theme context.</param>
    ''' <param name="contract">Resolved component contract used for radius and scope.</param>
    ''' <param name="boundsPx">GroupBox bounds in device pixels.</param>
    ''' <param name="spec">Declarative render specification.</param>
    ''' <param name="titlePlateContract">
    ''' Optional contract used to resolve the floating title plate radius.
    ''' When omitted, <paramref name="contract"/> is reused.
    ''' </param>
    Public Sub Render(canvas As SKCanvas,
                      ctx As Theming.ThemeContext,
                      contract As DRAVOLIOResolvedComponentContract,
                      boundsPx As SKRect,
                      spec As RenderSpec,
                      Optional titlePlateContract As DRAVOLIOResolvedComponentContract = Nothing)

        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing Then Return
        ' Bounds of 2 px or less in either direction are too small to hold a surface, so nothing
        ' is drawn.
        If boundsPx.Width <= 2.0F OrElse boundsPx.Height <= 2.0F Then Return

        ' The returned scope is not kept; the call registers the component with the layers the
        ' spec actually uses.
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of JalriRex.Controls.DRAVOLIOGroupBox)(
            "DRAVOLIOGroupBoxRenderer",
            contract,
            BuildRequiredLayers(spec)
        )

        ' Without a separate plate contract, the main contract also sizes the plate and notch
        ' radii. A separate contract gets its own scope only when there is a title to draw.
        If titlePlateContract Is Nothing Then
            titlePlateContract = contract
        ElseIf HasTitle(spec.Title) Then
            Dim titlePlateScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of JalriRex.Controls.DRAVOLIOGroupBox)(
                "DRAVOLIOGroupBoxRenderer",
                titlePlateContract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Text
            )
            titlePlateScope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Text)
        End If

        Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
        Dim baseRect As SKRect
        Dim metrics As SurfaceRing.Metrics

        ' If no base rect can be resolved from the bounds at this DPI, the whole render stops
        ' before anything is painted.
        If Not SurfacePrimitivesPainter.TryResolveBaseRect(boundsPx, dpi, metrics, baseRect) Then Return

        Dim radius = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseRect, dpi)
        radius = PixelSnap.SafeRadius(radius)

        ' The shadow uses the full boundsPx, while the Plain fill and border use the inset
        ' baseRect.
        If spec.DrawShadow AndAlso spec.SurfaceSource <> GroupBoxRenderSurfaceSource.TransparentFrame Then
            _shadow.DrawLayeredShadow(canvas, boundsPx, contract, dpi, ctx.SurfaceTheme)
        End If

        ' Acrylic is painted from boundsPx and contract, while Plain uses baseRect and the snapped
        ' radius.
        Select Case spec.SurfaceSource
            Case GroupBoxRenderSurfaceSource.Acrylic
                _surface.DrawAcrylicSurface(canvas, ctx, boundsPx, dpi, contract)

            Case GroupBoxRenderSurfaceSource.Plain
                DrawPlainSurface(canvas, ctx, baseRect, radius, dpi, spec.Enabled)

            Case GroupBoxRenderSurfaceSource.TransparentFrame
                ' No base surface. Border and title remain available.

        End Select

        ' The layout must exist before the border is drawn, because the border notch is clipped
        ' from layout.CutRect.
        Dim layout = BuildTitleLayout(ctx,
                                      baseRect,
                                      dpi,
                                      spec.Title,
                                      spec.TitleLift,
                                      titlePlateContract)

        ' The border is drawn before the title, so the plate always sits on top of the frame line.
        If spec.DrawPremiumBorder Then
            DrawFrameBorder(canvas, ctx, baseRect, radius, dpi, spec, layout, titlePlateContract)
        End If

        ' Called without a flag; it returns early on its own when the layout has no value.
        DrawFloatingTitle(canvas, ctx, dpi, spec, layout)

        If spec.DrawSeparator Then
            DrawSeparator(canvas, ctx, baseRect, dpi, spec.Enabled)
        End If
    End Sub

    ''' <summary>
    ''' Builds the layer list for the render scope, using the same conditions Render uses to draw.
    ''' Example: Plain, shadow on, title "Options" gives Surface, Shadow, Text. TransparentFrame
    ''' with no title gives Surface alone.
    ''' </summary>
    Private Shared Function BuildRequiredLayers(spec As RenderSpec) As DRAVOLIORenderLayer()
        Dim layers As New System.Collections.Generic.List(Of DRAVOLIORenderLayer) From {
            DRAVOLIORenderLayer.Surface
        }

        If spec.DrawShadow AndAlso spec.SurfaceSource <> GroupBoxRenderSurfaceSource.TransparentFrame Then
            layers.Add(DRAVOLIORenderLayer.Shadow)
        End If

        If HasTitle(spec.Title) Then
            layers.Add(DRAVOLIORenderLayer.Text)
        End If

        Return layers.ToArray()
    End Function

    ''' <summary>
    ''' Whitespace-only titles count as absent, which matches the trimming in BuildTitleLayout and
    ''' DrawFloatingTitle.
    ''' </summary>
    Private Shared Function HasTitle(title As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(title)
    End Function

    Private Sub DrawFrameBorder(canvas As SKCanvas,
                                ctx As Theming.ThemeContext,
                                baseRect As SKRect,
                                radius As Single,
                                dpi As Single,
                                spec As RenderSpec,
                                layout As TitleLayout,
                                titlePlateContract As DRAVOLIOResolvedComponentContract)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return

        Dim borderSpec = BuildFrameBorderSpec(ctx,
                                              spec.BorderRecipe,
                                              spec.BorderStrength,
                                              spec.Enabled)

        ' Stroke widths, inset and blur from the theme are scaled by DPI here, before the painter
        ' draws.
        borderSpec = ScaleBorderSpec(borderSpec, dpi)

        ' With the notch off, or with no title layout, the border is drawn as a closed ring.
        If Not spec.TitleNotchEnabled OrElse Not layout.HasValue Then
            _frameBorder.Draw(canvas, baseRect, radius, dpi, borderSpec)
            Return
        End If

        ' Save and RestoreToCount in Finally keep the difference clip from leaking into the title
        ' and separator passes, even if drawing throws. Using disposes the path.
        Using cutPath = BuildTitleCutPath(layout, dpi, titlePlateContract)
            Dim stateIndex = canvas.Save()
            Try
                ' Difference removes the rounded cut area from the drawable region, so the border
                ' breaks around the plate. The last argument requests an antialiased clip edge.
                canvas.ClipPath(cutPath, SKClipOperation.Difference, True)
                _frameBorder.Draw(canvas, baseRect, radius, dpi, borderSpec)
            Finally
                canvas.RestoreToCount(stateIndex)
            End Try
        End Using
    End Sub

    Private Shared Function BuildFrameBorderSpec(ctx As Theming.ThemeContext,
                                                 recipe As GroupBoxRenderBorderRecipe,
                                                 strength As FrameSurfaceStrength,
                                                 enabled As Boolean) As FrameSurfaceBorderSpec
        ' When the theme or its frame material is missing, the function returns Nothing, which is
        ' the default value of the spec type.
        If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse ctx.Theme.FrameSurface Is Nothing Then
            Return Nothing
        End If

        ' FrameSurfaceMaterialTheme does not currently expose dedicated GroupBox or
        ' Acrylic border-frame recipes. Use the current shared frame material as the
        ' visual source while keeping renderer-local GroupBox semantics explicit.
        Dim fss = FrameSurfaceFactory.Build(ctx.Theme.FrameSurface,
                                            FrameSurfaceStrength.Level5,
                                            strength,
                                            1.0F)

        Dim spec = fss.Border

        ' A disabled box fades each border colour by its own factor. Glow fades the most (0.35)
        ' and the outer stroke the least (0.55).
        If Not enabled Then
            spec.OuterColor = ColorMath.ScaleAlpha(spec.OuterColor, 0.55F)
            spec.InnerColor = ColorMath.ScaleAlpha(spec.InnerColor, 0.45F)
            spec.HairlineColor = ColorMath.ScaleAlpha(spec.HairlineColor, 0.5F)
            spec.GlowColor = ColorMath.ScaleAlpha(spec.GlowColor, 0.35F)
        End If

        Return spec
    End Function

    ''' <summary>
    ''' Multiplies each size by DPI and then applies a floor, so thin lines never vanish. Example:
    ''' an OuterStrokePx of 0.3 at DPI 1 becomes 0.55, and 1.0 at DPI 1.5 becomes 1.5. Blur sigma
    ''' only has a floor of 0.
    ''' </summary>
    Private Shared Function ScaleBorderSpec(spec As FrameSurfaceBorderSpec, dpi As Single) As FrameSurfaceBorderSpec
        dpi = PixelSnap.SafeDpi(dpi)
        spec.OuterStrokePx = Math.Max(0.55F, spec.OuterStrokePx * dpi)
        spec.InnerStrokePx = Math.Max(0.5F, spec.InnerStrokePx * dpi)
        spec.HairlineStrokePx = Math.Max(0.6F, spec.HairlineStrokePx * dpi)
        spec.GlowStrokePx = Math.Max(0.55F, spec.GlowStrokePx * dpi)
        spec.InnerInsetPx = Math.Max(0.5F, spec.InnerInsetPx * dpi)
        spec.GlowBlurSigmaPx = Math.Max(0.0F, spec.GlowBlurSigmaPx * dpi)
        Return spec
    End Function

    Private Shared Sub DrawFloatingTitle(canvas As SKCanvas,
                                         ctx As Theming.ThemeContext,
                                         dpi As Single,
                                         spec As RenderSpec,
                                         layout As TitleLayout)
        ' Both Typography and GroupBoxTheme are required. Without them, neither the plate nor the
        ' text is drawn.
        If Not layout.HasValue OrElse ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse ctx.GroupBoxTheme Is Nothing Then Return

        ' The title is trimmed here in the same way as in BuildTitleLayout, so the text drawn
        ' matches the width that was measured.
        Dim title = If(spec.Title, String.Empty).Trim()
        If title.Length = 0 Then Return

        DrawFloatingTitlePlate(canvas, ctx, layout.PlateRect, layout.PlateRadiusPx, dpi, spec.Enabled, spec.TitlePlateStrength)

        Dim textColor = If(spec.Enabled, ctx.GroupBoxTheme.Text.Title, ctx.GroupBoxTheme.Text.TitleDisabled)

        ' Draws left-aligned text in the Button style, the same style BuildTitleLayout measures
        ' with, inside TextRect, which is already inset by the horizontal padding.
        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            title,
            layout.TextRect,
            dpi,
            JalriRex.Values.Typography.TextStyle.Button,
            textColor,
            TypographyTextPrimitives.TextAlign.Left,
            False,
            Nothing,
            0.6F,
            CByte(18),
            CByte(0),
            0.75F,
            Nothing,
            Nothing
        )
    End Sub

    ''' <summary>
    ''' Places the plate across the top edge of baseRect. Example at DPI 1: baseRect
    ''' (10,30,410,230), a title 60 px wide, lift 0. Lift becomes 0.38, padX 7, height 19, width 74,
    ''' left 28, top 30 − 7.22 = 22.78, and right min(102, 398) = 102. The rect is then half-pixel
    ''' snapped.
    ''' </summary>
    Private Shared Function BuildTitleLayout(ctx As Theming.ThemeContext,
                                             baseRect As SKRect,
                                             dpi As Single,
                                             title As String,
                                             lift As Single,
                                             titlePlateContract As DRAVOLIOResolvedComponentContract) As TitleLayout
        Dim result As New TitleLayout() With {
            .HasValue = False,
            .PlateRect = SKRect.Empty,
            .TextRect = SKRect.Empty,
            .CutRect = SKRect.Empty,
            .PlateRadiusPx = 0.0F
        }

        Dim resolvedTitle = If(title, String.Empty).Trim()
        If resolvedTitle.Length = 0 Then
            Return result
        End If

        If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
            Return result
        End If

        lift = Clamp01(lift)
        ' A lift of 0, or a NaN or infinite lift (which Clamp01 maps to 0), falls back to the 0.38
        ' default.
        If lift <= 0.0F Then
            lift = 0.38F
        End If

        ' The paint is used only to measure width, so the colour passed in does not affect the
        ' layout.
        Dim p = ctx.Typography.GetPaint(JalriRex.Values.Typography.TextStyle.Button, SKColors.White)

        If p Is Nothing Then
            Return result
        End If

        Dim measuredWidth = JalriRex.TextRendering.DRAVOLIOShapedText.MeasureWidth(resolvedTitle, p)
        Dim padX = 7.0F * dpi
        Dim minHeight = 19.0F * dpi
        Dim preferredWidth = measuredWidth + (padX * 2.0F)
        Dim left = baseRect.Left + (18.0F * dpi)
        ' Despite its name, this value is the plate's top edge. The plate rises above baseRect.Top
        ' by lift × plate height, so about 38% of it sits outside with the default lift.
        Dim centerY = baseRect.Top - (minHeight * lift)
        ' Keeps the plate at least 12 px (DPI-scaled) from the right edge of the base. On a narrow
        ' box, right can fall at or below left, and the size check that follows then rejects the
        ' plate.
        Dim right = Math.Min(left + preferredWidth, baseRect.Right - (12.0F * dpi))
        Dim plateRect = PixelSnap.SnapRectHalf(New SKRect(left, centerY, right, centerY + minHeight))

        If plateRect.Width <= 2.0F OrElse plateRect.Height <= 2.0F Then
            Return result
        End If

        Dim textRect = New SKRect(plateRect.Left + padX, plateRect.Top, plateRect.Right - padX, plateRect.Bottom)

        ' The cut rect is wider than the plate by 4 px on each side, and taller by 2 px above and
        ' below. This leaves a small gap between the border ends and the plate.
        Dim cutInsetX = 4.0F * dpi
        Dim cutInsetY = 2.0F * dpi
        Dim cutExtendBottom = 2.0F * dpi
        Dim cutRect = PixelSnap.SnapRectHalf(New SKRect(
            plateRect.Left - cutInsetX,
            plateRect.Top - cutInsetY,
            plateRect.Right + cutInsetX,
            plateRect.Bottom + cutExtendBottom))

        result.HasValue = True
        result.PlateRect = plateRect
        result.TextRect = textRect
        result.CutRect = cutRect
        ' The radius comes from the plate contract, so the plate can be shaped differently from
        ' the box itself.
        result.PlateRadiusPx = DRAVOLIORadiusResolver.ResolveSurfacePx(titlePlateContract, plateRect, dpi)

        Return result
    End Function

    ''' <summary>
    ''' Returns an empty path when there is no layout. The caller owns and disposes the path. The
    ''' cut radius is resolved from CutRect, so it follows the larger rect.
    ''' </summary>
    Private Shared Function BuildTitleCutPath(layout As TitleLayout, dpi As Single, titlePlateContract As DRAVOLIOResolvedComponentContract) As SKPath
        Dim path As New SKPath()
        If Not layout.HasValue Then Return path

        Dim cutRadius = DRAVOLIORadiusResolver.ResolveSurfacePx(titlePlateContract, layout.CutRect, dpi)

        path.AddRoundRect(layout.CutRect, cutRadius, cutRadius, SKPathDirection.Clockwise)
        Return path
    End Function

    ''' <summary>
    ''' Paints four layers in order: a blurred shadow, a vertical gradient fill, an outer stroke,
    ''' and an inner stroke inset by 1 px. Each colour is taken from the enabled or disabled variant
    ''' of the chosen strength.
    ''' </summary>
    Private Shared Sub DrawFloatingTitlePlate(canvas As SKCanvas,
                                              ctx As Theming.ThemeContext,
                                              r As SKRect,
                                              radius As Single,
                                              dpi As Single,
                                              enabled As Boolean,
                                              strength As GroupBoxRenderTitlePlateStrength)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.GroupBoxTheme Is Nothing Then Return
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

        Dim theme = ResolveTitlePlateVisual(ctx.GroupBoxTheme.TitlePlate, strength)
        Dim shadow = If(enabled, theme.Shadow, theme.DisabledShadow)
        Dim top = If(enabled, theme.Top, theme.DisabledTop)
        Dim bottom = If(enabled, theme.Bottom, theme.DisabledBottom)
        Dim outerStroke = If(enabled, theme.OuterStroke, theme.DisabledOuterStroke)
        Dim innerStroke = If(enabled, theme.InnerStroke, theme.DisabledInnerStroke)

        ' GroupBox title plates are local floating micro-surfaces, not master FramePanel/Acrylic frames.
        ' Therefore they must not resolve FrameSurface recipes. This preserves the independent UI rhythm:
        ' soft shadow + dark gradient base + transparent stroke + internal glass stroke.
        Dim shadowRect As SKRect

        ' A fully transparent shadow colour skips the blur filter and the paint. The shadow rect
        ' is raised 1.4 px at the top and 0.2 px at the bottom, so the glow shows mostly above the
        ' plate.
        If shadow.Alpha > 0 Then
            Using shadowBlur = SKImageFilter.CreateBlur(1.2F * dpi, 1.2F * dpi),
                  shadowPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = shadow,
                .ImageFilter = shadowBlur
            }
                shadowRect = New SKRect(r.Left, r.Top - 1.4F * dpi, r.Right, r.Bottom - 0.2F * dpi)
                canvas.DrawRoundRect(shadowRect, radius, radius, shadowPaint)
            End Using
        End If

        Using shader = SKShader.CreateLinearGradient(
            New SKPoint(r.Left, r.Top),
            New SKPoint(r.Left, r.Bottom),
            New SKColor() {top, bottom},
            New Single() {0.0F, 1.0F},
            SKShaderTileMode.Clamp)

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader
            }
                canvas.DrawRoundRect(r, radius, radius, paint)
            End Using
        End Using

        ' Stroke width is never below 1 px, even when DPI is less than 1.
        If outerStroke.Alpha > 0 Then
            Using stroke As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = outerStroke
            }
                canvas.DrawRoundRect(r, radius, radius, stroke)
            End Using
        End If

        ' The inner ring is inset by 1 px (DPI-scaled) and snapped. Its radius is reduced to match
        ' through ResolveInsetRadiusPx, and it is skipped when the inset rect is 2 px or smaller.
        Dim innerRect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(r, 1.0F * dpi))
        If innerStroke.Alpha > 0 AndAlso innerRect.Width > 2.0F AndAlso innerRect.Height > 2.0F Then
            Using inner As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(0.75F, 0.65F * dpi),
                .Color = innerStroke
            }
                Dim innerRadius = JalriRex.General.CornerRadii.ResolveInsetRadiusPx(radius, 1.0F * dpi)
                canvas.DrawRoundRect(innerRect, innerRadius, innerRadius, inner)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Case Else handles Premium and any out-of-range enum value.
    ''' </summary>
    Private Shared Function ResolveTitlePlateVisual(theme As GroupBoxTitlePlateTheme,
                                                    strength As GroupBoxRenderTitlePlateStrength) As GroupBoxTitlePlateVisualTheme
        Select Case strength
            Case GroupBoxRenderTitlePlateStrength.Soft
                Return theme.Soft

            Case GroupBoxRenderTitlePlateStrength.Strong
                Return theme.Strong

            Case Else
                Return theme.Premium

        End Select
    End Function

    ''' <summary>
    ''' Fills baseRect with a three-stop vertical gradient whose middle colour sits at 56% of the
    ''' height. When disabled, all three colours are faded by PlainDisabledAlphaScale after clamping
    ''' to 0..1, and a NaN scale becomes 0.
    ''' </summary>
    Private Shared Sub DrawPlainSurface(canvas As SKCanvas,
                                        ctx As Theming.ThemeContext,
                                        r As SKRect,
                                        radius As Single,
                                        dpi As Single,
                                        enabled As Boolean)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.GroupBoxTheme Is Nothing Then Return
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

        Dim surface = ctx.GroupBoxTheme.Surface
        Dim top = surface.PlainTop
        Dim mid = surface.PlainMid
        Dim bottom = surface.PlainBottom

        If Not enabled Then
            Dim scale = Clamp01(surface.PlainDisabledAlphaScale)
            top = ColorMath.ScaleAlpha(top, scale)
            mid = ColorMath.ScaleAlpha(mid, scale)
            bottom = ColorMath.ScaleAlpha(bottom, scale)
        End If

        Using shader = SKShader.CreateLinearGradient(
            New SKPoint(r.Left, r.Top),
            New SKPoint(r.Left, r.Bottom),
            New SKColor() {top, mid, bottom},
            New Single() {0.0F, 0.56F, 1.0F},
            SKShaderTileMode.Clamp)

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader
            }
                canvas.DrawRoundRect(r, radius, radius, paint)
            End Using
        End Using
    End Sub

    Private Shared Sub DrawSeparator(canvas As SKCanvas,
                                     ctx As Theming.ThemeContext,
                                     baseRect As SKRect,
                                     dpi As Single,
                                     enabled As Boolean)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.GroupBoxTheme Is Nothing OrElse baseRect.Width <= 1.0F Then Return

        Dim y = PixelSnap.SnapHalf(baseRect.Top + (34.0F * dpi))
        Dim lineColor = If(enabled, ctx.GroupBoxTheme.Separator.Color, ctx.GroupBoxTheme.Separator.DisabledColor)
        If lineColor.Alpha = 0 Then Return

        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = lineColor
        }
            canvas.DrawLine(baseRect.Left + (12.0F * dpi), y, baseRect.Right - (12.0F * dpi), y, paint)
        End Using
    End Sub

    ''' <summary>
    ''' NaN and both infinities map to 0, so positive infinity gives 0 rather than 1.
    ''' </summary>
    Private Shared Function Clamp01(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        If value < 0.0F Then Return 0.0F
        If value > 1.0F Then Return 1.0F
        Return value
    End Function

    ''' <summary>
    ''' Each painter is disposed in its own Try, so a failure in one does not stop the others.
    ''' _disposed is set first, which keeps a second call from repeating the work.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return

        _disposed = True

        Try
            _surface.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
        End Try

        Try
            _shadow.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
        End Try

        Try
            _frameBorder.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
        End Try
    End Sub
End Class

End Namespace
