' Draws a group box in a fixed layer order: an optional layered shadow, then the surface fill,
' then a frame border, then a floating title plate with its text, then an optional header
' separator. The fill first tries a named surface material; if that draws nothing, it falls back
' to the acrylic painter or a plain three-stop gradient. Render is the only entry point: it checks
' its inputs, registers render scopes for the contracts, and resolves the base rectangle and
' corner radius once for the private steps to share. The title layout is also computed once per
' call and shared by two steps: the border step clips a rounded notch out of the border around the
' plate, and the title step paints inside that notch. The three painter fields belong to the
' renderer and are released in Dispose, after which Render does nothing.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.General
Imports ZenleNor.Controls
Imports ZenleNor.Architecture
Imports ZenleNor.Values

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' SurfaceKit GroupBox renderer.
    ''' GroupBox provides the title plate, surface policy, and optional frame-carrier policy.
    ''' Surface decides whether Acrylic, Plain Surface, or TransparentFrame is used.
    ''' SurfaceKit draws the title on top of the surface and resolves the premium
    ''' border (specifically for the title notch) separately here.
    ''' </summary>
    ''' <remarks>
    ''' GroupBoxRenderer centralizes rendering policy only.
    ''' It does not reimplement shadow, frame border primitives, or title border/plate decisions
    ''' inline inside the GroupBox control.
    ''' </remarks>
    Friend NotInheritable Class DRAVOLIOGroupBoxRenderer
        Implements IDisposable

        ''' <summary>
        ''' Concrete border recipe selected by GroupBox for the current mode.
        ''' </summary>
        Friend Enum GroupBoxRenderBorderRecipe
            ListSurface = 0
            AcrylicSurface = 1
        End Enum

        ''' <summary>
        ''' ResolveTitlePlateVisual maps Soft and Strong to the matching theme visual, and any other
        ''' value, Premium included, to the Premium visual.
        ''' </summary>
        Friend Enum GroupBoxRenderTitlePlateStrength
            Soft = 0
            Premium = 1
            Strong = 2
        End Enum

        ''' <summary>
        ''' Acrylic and Plain only matter when the surface material gateway did not draw.
        ''' TransparentFrame skips the shadow, the material attempt and any fill, so only the
        ''' border, title and separator remain.
        ''' </summary>
        Friend Enum GroupBoxRenderSurfaceSource
            Acrylic = 0
            Plain = 1
            TransparentFrame = 2
        End Enum

        ''' <summary>
        ''' Per-call drawing options supplied by the GroupBox. The structure is passed by value, so
        ''' Render never changes the caller's copy.
        ''' </summary>
        Friend Structure RenderSpec
            ''' <summary>
            ''' The title is trimmed before it is measured and drawn. A null, empty or
            ''' whitespace-only title means no title layout, no Text render layer and no notch.
            ''' </summary>
            Friend Title As String
            Friend SurfaceSource As GroupBoxRenderSurfaceSource
            Friend BorderRecipe As GroupBoxRenderBorderRecipe
            ''' <summary>
            ''' Used twice: the material gateway gets it both as the enum and as a 1 to 6 level from
            ''' ResolveBorderStrengthLevel, and the frame factory gets it as the second strength
            ''' argument.
            ''' </summary>
            Friend BorderStrength As DRAVOLIOSurfaceFrameStrength
            ''' <summary>
            ''' Key passed to the surface material gateway. If the gateway reports that it did not
            ''' draw, SurfaceSource picks the fallback fill.
            ''' </summary>
            Friend SurfaceMaterialKey As String
            Friend DrawShadow As Boolean
            Friend DrawSeparator As Boolean
            Friend DrawPremiumBorder As Boolean
            ''' <summary>
            ''' When False, the border, plate, title, plain surface and separator all switch to
            ''' their disabled colors or faded alphas.
            ''' </summary>
            Friend Enabled As Boolean
            ''' <summary>
            ''' Only takes effect when DrawPremiumBorder is set and a title layout exists.
            ''' </summary>
            Friend TitleNotchEnabled As Boolean
            Friend TitlePlateStrength As GroupBoxRenderTitlePlateStrength
            ''' <summary>
            ''' Fraction of the plate height that is raised above the top edge of the base
            ''' rectangle. It is clamped to 0..1, and anything that ends up at 0 (zero, negative,
            ''' NaN or infinite) is replaced by GroupBoxTokens.FloatingTitleDefaultLift.
            ''' </summary>
            Friend TitleLift As Single
        End Structure

        ''' <summary>
        ''' Pixel geometry of the floating title, produced by BuildTitleLayout. When HasValue is
        ''' False, no title is drawn and the border is not notched.
        ''' </summary>
        Private Structure TitleLayout
            Friend HasValue As Boolean
            Friend PlateRect As SKRect
            Friend TextRect As SKRect
            ''' <summary>
            ''' The plate grown by the cut padding tokens. This area is removed from the frame
            ''' border so the stroke stops short of the plate on every side.
            ''' </summary>
            Friend CutRect As SKRect
            Friend PlateRadiusPx As Single
        End Structure

        ''' <summary>
        ''' Painters owned by this instance. They are created with the renderer, never replaced, and
        ''' disposed in Dispose.
        ''' </summary>
        Private ReadOnly _surface As New DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
        Private ReadOnly _frameBorder As New DRAVOLIOSurfaceFrameBorderPainter()
        ''' <summary>
        ''' Set once by Dispose; from then on Render returns at its first line.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Render the final GroupBox visual.
        ''' Surface is the base. Shadow, Frame Border, and Title Notch are resolved separately.
        ''' In TransparentFrame mode, GroupBox DOES NOT draw the background surface.
        ''' </summary>
        Friend Sub Render(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            contract As DRAVOLIOResolvedComponentContract,
            boundsPx As SKRect,
            spec As RenderSpec,
            Optional titlePlateContract As DRAVOLIOResolvedComponentContract = Nothing)
            If _disposed Then Exit Sub
            If canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing Then Exit Sub
            ' Bounds of 2 px or less in either direction end the call before any render scope is
            ' created.
            If boundsPx.Width <= 2.0F OrElse boundsPx.Height <= 2.0F Then Exit Sub

            ' Declares the layers this call will paint: Surface always, Shadow only when a shadow
            ' will really be drawn (same test as below), and Text only when there is a title.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOGroupBox)(
                NameOf(DRAVOLIOGroupBoxRenderer), contract, BuildRequiredLayers(spec))

            ' Without a separate title plate contract, the main contract is reused for the plate
            ' and notch radii. A separate contract is scoped only when there is a title, and it
            ' must allow the Surface or Text layer.
            If titlePlateContract Is Nothing Then
                titlePlateContract = contract
            ElseIf HasTitle(spec.Title) Then
                DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOGroupBox)(
                    NameOf(DRAVOLIOGroupBoxRenderer),
                    titlePlateContract,
                    New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Text}).
                    RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Text)
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics = Nothing
            Dim baseRect As SKRect
            ' If no base rectangle can be derived from the bounds, nothing at all is drawn. The
            ' shadow and acrylic steps still take the raw bounds; every other step uses baseRect.
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(boundsPx, dpi, metrics, baseRect) Then Exit Sub

            ' Resolved once and shared by the material, the plain fill and the border, so their
            ' corners match.
            Dim radius As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseRect, dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' Painted first so the surface drawn next covers its inner part. TransparentFrame
            ' never gets a shadow, even when DrawShadow is set.
            If spec.DrawShadow AndAlso spec.SurfaceSource <> GroupBoxRenderSurfaceSource.TransparentFrame Then
                _shadow.DrawLayeredShadow(canvas, boundsPx, contract, dpi, ctx.SurfaceTheme)
            End If

            Dim drewMaterial As Boolean = False
            If spec.SurfaceSource <> GroupBoxRenderSurfaceSource.TransparentFrame Then
                ' A True result means the material painted the fill, so the fallback below is
                ' skipped. The gateway receives both the numeric and the enum form of the border
                ' strength.
                drewMaterial = DRAVOLIOSurfaceMaterialComponentGateway.TryDrawGroupBoxSurface(canvas, ctx, baseRect, spec.SurfaceMaterialKey, dpi, radius, 1.0F, 4, ResolveBorderStrengthLevel(spec.BorderStrength), spec.BorderStrength)
            End If

            ' Fallback fill. TransparentFrame draws nothing here, Acrylic uses the shared painter
            ' on the raw bounds, and Plain draws the theme gradient on baseRect.
            If Not drewMaterial Then
                Select Case spec.SurfaceSource
                    Case GroupBoxRenderSurfaceSource.TransparentFrame

                    Case GroupBoxRenderSurfaceSource.Acrylic
                        _surface.DrawAcrylicSurface(canvas, ctx, boundsPx, dpi, contract)
                    Case GroupBoxRenderSurfaceSource.Plain
                        DrawPlainSurface(canvas, ctx, baseRect, radius, dpi, spec.Enabled)
                End Select
            End If

            ' Built before the border even when the border is off, because the title step needs it
            ' too. Building it once keeps the notch and the plate on the same rectangles.
            Dim layout As TitleLayout = BuildTitleLayout(ctx, baseRect, dpi, spec.Title, spec.TitleLift, titlePlateContract)

            If spec.DrawPremiumBorder Then
                DrawFrameBorder(canvas, ctx, baseRect, radius, dpi, spec, layout, titlePlateContract)
            End If

            ' Drawn after the border so the plate and text sit on top of the border stroke.
            DrawFloatingTitle(canvas, ctx, dpi, spec, layout)

            If spec.DrawSeparator Then
                ' Painted last, above the surface, the border and the title.
                DrawSeparator(canvas, ctx, baseRect, dpi, spec.Enabled)
            End If
        End Sub

        ''' <summary>
        ''' Converts the frame strength into the integer the material gateway takes: Level1 to
        ''' Level5 become 1 to 5, and any other value becomes 6.
        ''' </summary>
        Private Shared Function ResolveBorderStrengthLevel(value As DRAVOLIOSurfaceFrameStrength) As Integer
            Select Case value
                Case DRAVOLIOSurfaceFrameStrength.Level1 : Return 1
                Case DRAVOLIOSurfaceFrameStrength.Level2 : Return 2
                Case DRAVOLIOSurfaceFrameStrength.Level3 : Return 3
                Case DRAVOLIOSurfaceFrameStrength.Level4 : Return 4
                Case DRAVOLIOSurfaceFrameStrength.Level5 : Return 5
                Case Else : Return 6
            End Select
        End Function


        ''' <summary>
        ''' Uses the same conditions as Render, so the declared layers match what is drawn. For
        ''' example, a titled Plain box with DrawShadow gives Surface, Shadow and Text, while an
        ''' untitled TransparentFrame gives only Surface.
        ''' </summary>
        Private Shared Function BuildRequiredLayers(spec As RenderSpec) As DRAVOLIORenderLayer()
            Dim layers As New List(Of DRAVOLIORenderLayer) From {DRAVOLIORenderLayer.Surface}
            If spec.DrawShadow AndAlso spec.SurfaceSource <> GroupBoxRenderSurfaceSource.TransparentFrame Then layers.Add(DRAVOLIORenderLayer.Shadow)
            If HasTitle(spec.Title) Then layers.Add(DRAVOLIORenderLayer.Text)
            Return layers.ToArray()
        End Function

        ''' <summary>
        ''' A whitespace-only title counts as absent, which agrees with the trim-and-length checks
        ''' in BuildTitleLayout and DrawFloatingTitle.
        ''' </summary>
        Private Shared Function HasTitle(title As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(title)
        End Function

        ''' <summary>
        ''' Builds the themed border spec and scales it to pixels. It then draws the border either
        ''' whole, or with the title's rounded cut rectangle clipped out.
        ''' </summary>
        Private Sub DrawFrameBorder(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            baseRect As SKRect,
            radius As Single,
            dpi As Single,
            spec As RenderSpec,
            layout As TitleLayout,
            titlePlateContract As DRAVOLIOResolvedComponentContract)

            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub

            Dim borderSpec As DRAVOLIOSurfaceFrameBorderSpec = BuildFrameBorderSpec(ctx, spec.BorderRecipe, spec.BorderStrength, spec.Enabled)
            borderSpec = ScaleBorderSpec(borderSpec, dpi)

            ' With no notch requested or no title layout, the full border is drawn without a clip.
            If Not spec.TitleNotchEnabled OrElse Not layout.HasValue Then
                _frameBorder.Draw(canvas, baseRect, radius, dpi, borderSpec)
                Exit Sub
            End If

            Using clipPath As SKPath = BuildTitleCutPath(layout, dpi, titlePlateContract)
                ' Save and RestoreToCount keep the difference clip limited to this one border
                ' draw, so the plate and separator drawn later are not clipped. The Finally
                ' restores the canvas even if drawing throws.
                Dim saveCount As Integer = canvas.Save()
                Try
                    ' An antialiased difference clip removes the rounded cut area, leaving a
                    ' smooth gap in the border around the plate.
                    canvas.ClipPath(clipPath, SKClipOperation.Difference, True)
                    _frameBorder.Draw(canvas, baseRect, radius, dpi, borderSpec)
                Finally
                    canvas.RestoreToCount(saveCount)
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Gets the border from the theme's frame-surface family through the factory, passing
        ''' Level5 as the first strength argument and the caller's strength as the second. Without a
        ''' theme or a frame-surface family it returns Nothing.
        ''' </summary>
        Private Shared Function BuildFrameBorderSpec(ctx As JalriRexContext, recipe As GroupBoxRenderBorderRecipe, strength As DRAVOLIOSurfaceFrameStrength, enabled As Boolean) As DRAVOLIOSurfaceFrameBorderSpec
            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(ctx.Theme).FrameSurface Is Nothing Then
                Return Nothing
            End If

            Dim border As DRAVOLIOSurfaceFrameBorderSpec = DRAVOLIOSurfaceFrameFactory.Build(
                DRAVOLIOAppThemeContracts.Families(ctx.Theme).FrameSurface,
                DRAVOLIOSurfaceFrameStrength.Level5,
                strength,
                1.0F).Border

            ' Disabled borders keep their hues but each color is faded by its own factor: the glow
            ' the most (0.35), the outer stroke the least (0.55).
            If Not enabled Then
                border.OuterColor = ColorMath.ScaleAlpha(border.OuterColor, 0.55F)
                border.InnerColor = ColorMath.ScaleAlpha(border.InnerColor, 0.45F)
                border.HairlineColor = ColorMath.ScaleAlpha(border.HairlineColor, 0.5F)
                border.GlowColor = ColorMath.ScaleAlpha(border.GlowColor, 0.35F)
            End If

            Return border
        End Function

        ''' <summary>
        ''' Multiplies stroke widths, the inner inset and the glow blur by dpi, with floors so thin
        ''' strokes never vanish. For example, a 0.4 outer stroke becomes 0.55 at dpi 1.0 and 0.8 at
        ''' dpi 2.0. The blur floor is 0, so the blur can end up at zero.
        ''' </summary>
        Private Shared Function ScaleBorderSpec(spec As DRAVOLIOSurfaceFrameBorderSpec, dpi As Single) As DRAVOLIOSurfaceFrameBorderSpec
            dpi = PixelSnap.SafeDpi(dpi)
            spec.OuterStrokePx = Math.Max(0.55F, spec.OuterStrokePx * dpi)
            spec.InnerStrokePx = Math.Max(0.5F, spec.InnerStrokePx * dpi)
            spec.HairlineStrokePx = Math.Max(0.6F, spec.HairlineStrokePx * dpi)
            spec.GlowStrokePx = Math.Max(0.55F, spec.GlowStrokePx * dpi)
            spec.InnerInsetPx = Math.Max(0.5F, spec.InnerInsetPx * dpi)
            spec.GlowBlurSigmaPx = Math.Max(0.0F, spec.GlowBlurSigmaPx * dpi)
            Return spec
        End Function

        ''' <summary>
        ''' Paints the plate, then the single-line title inside the layout's text rectangle. It
        ''' needs a layout, typography and a group box theme; without any of them nothing is drawn.
        ''' </summary>
        Private Shared Sub DrawFloatingTitle(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            dpi As Single,
            spec As RenderSpec,
            layout As TitleLayout)

            If Not layout.HasValue OrElse ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse ctx.GroupBoxTheme Is Nothing Then Exit Sub

            ' Trimmed the same way as in BuildTitleLayout, so the string drawn is the one that was
            ' measured.
            Dim title As String = If(spec.Title, String.Empty).Trim()
            If title.Length = 0 Then Exit Sub

            DrawFloatingTitlePlate(canvas, ctx, layout.PlateRect, layout.PlateRadiusPx, dpi, spec.Enabled, spec.TitlePlateStrength)

            Dim titleColor As SKColor = If(spec.Enabled, ctx.GroupBoxTheme.Text.Title, ctx.GroupBoxTheme.Text.TitleDisabled)
            ' Uses the Button style, the same style BuildTitleLayout measured with, so the plate
            ' width computed there fits this text. The color follows the enabled state.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, title, layout.TextRect, dpi,
                ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
                titleColor,
                TypographyTextPrimitives.TextAlign.Left,
                False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Places the plate at the base rectangle's left edge plus the inset token and raises it by
        ''' lift × plate height above the top edge. Its width is the measured text plus twice the
        ''' horizontal padding, capped by the right inset. Say, at dpi 1, with a 60 px title, a
        ''' padding of 8, a height of 20 and a lift of 0.5: the plate is 76 wide and starts 10 px
        ''' above baseRect.Top.
        ''' </summary>
        Private Shared Function BuildTitleLayout(ctx As JalriRexContext, baseRect As SKRect,
                                                 dpi As Single, title As String, lift As Single,
                                                 titlePlateContract As DRAVOLIOResolvedComponentContract) As TitleLayout
            Dim result As New TitleLayout() With {.HasValue = False, .PlateRect = SKRect.Empty, .TextRect = SKRect.Empty, .CutRect = SKRect.Empty, .PlateRadiusPx = 0.0F}

            Dim titleText As String = If(title, String.Empty).Trim()
            If titleText.Length = 0 OrElse ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return result

            ' After clamping, NaN, infinite, negative and zero lifts all reach 0 and are replaced
            ' by the default lift, so the plate always overlaps the top edge by some fraction.
            lift = Clamp01(lift)
            If lift <= 0.0F Then lift = GroupBoxTokens.FloatingTitleDefaultLift

            ' The paint is used only to measure the text width; its white color is never drawn.
            Dim font As SKPaint = ctx.Typography.GetPaint(Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Button, SKColors.White)
            If font Is Nothing Then Return result

            Dim textSize As Single = TextRendering.DRAVOLIOShapedText.MeasureWidth(titleText, font)
            Dim hPad As Single = GroupBoxTokens.FloatingTitlePadX * dpi
            Dim plateH As Single = GroupBoxTokens.FloatingTitleHeight * dpi
            Dim plateW As Single = textSize + hPad * 2.0F

            Dim plateX As Single = baseRect.Left + GroupBoxTokens.FloatingTitleInsetX * dpi
            Dim plateY As Single = baseRect.Top - plateH * lift
            ' The right edge is the smaller of the natural width and the right-inset limit, so a
            ' long title gets a narrower plate, and its text rectangle shrinks with it.
            Dim plateRect As New SKRect(plateX, plateY, Math.Min(plateX + plateW, baseRect.Right - GroupBoxTokens.FloatingTitleRightInset * dpi), plateY + plateH)
            plateRect = PixelSnap.SnapRectHalf(plateRect)
            ' After half-pixel snapping, a plate 2 px or less in either direction gives no layout,
            ' so neither the notch nor the title is drawn. This includes a very narrow box whose
            ' right limit falls before plateX.
            If plateRect.Width <= 2.0F OrElse plateRect.Height <= 2.0F Then Return result

            ' The text area is the plate minus the horizontal padding on each side, at full plate
            ' height.
            Dim textRect As New SKRect(plateRect.Left + hPad, plateRect.Top, plateRect.Right - hPad, plateRect.Bottom)

            Dim cutPadX As Single = GroupBoxTokens.FloatingTitleCutPadX * dpi
            Dim cutPadTop As Single = GroupBoxTokens.FloatingTitleCutPadTop * dpi
            Dim cutPadBot As Single = GroupBoxTokens.FloatingTitleCutPadBottom * dpi
            ' The cut rectangle uses separate side, top and bottom paddings, so the border gap can
            ' be larger below the plate than above it.
            Dim cutRect As SKRect = PixelSnap.SnapRectHalf(New SKRect(
                plateRect.Left - cutPadX, plateRect.Top - cutPadTop,
                plateRect.Right + cutPadX, plateRect.Bottom + cutPadBot))

            result.HasValue = True
            result.PlateRect = plateRect
            result.TextRect = textRect
            result.CutRect = cutRect
            ' Resolved from the title plate contract and the plate rectangle, so it can differ
            ' from the main surface radius.
            result.PlateRadiusPx = DRAVOLIORadiusResolver.ResolveSurfacePx(titlePlateContract, plateRect, dpi)
            Return result
        End Function

        ''' <summary>
        ''' Returns an empty path when there is no layout; otherwise one clockwise rounded rectangle
        ''' over CutRect, with a radius resolved for that rectangle. The caller owns and disposes
        ''' the path.
        ''' </summary>
        Private Shared Function BuildTitleCutPath(layout As TitleLayout, dpi As Single,
                                                  titlePlateContract As DRAVOLIOResolvedComponentContract) As SKPath
            Dim path As New SKPath()
            If Not layout.HasValue Then Return path

            Dim r As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(titlePlateContract, layout.CutRect, dpi)
            path.AddRoundRect(layout.CutRect, r, r, SKPathDirection.Clockwise)
            Return path
        End Function

        ''' <summary>
        ''' Paints the plate in four passes: a blurred shadow, a vertical top-to-bottom gradient
        ''' fill, an outer stroke, and a thinner inner stroke. The enabled flag picks each color,
        ''' and the shadow and stroke passes are skipped when their color has zero alpha.
        ''' </summary>
        Private Shared Sub DrawFloatingTitlePlate(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            r As SKRect,
            radius As Single,
            dpi As Single,
            enabled As Boolean,
            strength As GroupBoxRenderTitlePlateStrength)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.GroupBoxTheme Is Nothing Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            Dim visual As GroupBoxTitlePlateVisualTheme = ResolveTitlePlateVisual(ctx.GroupBoxTheme.TitlePlate, strength)

            Dim shadowColor As SKColor = If(enabled, visual.Shadow, visual.DisabledShadow)
            Dim topColor As SKColor = If(enabled, visual.Top, visual.DisabledTop)
            Dim bottomColor As SKColor = If(enabled, visual.Bottom, visual.DisabledBottom)
            Dim outerStroke As SKColor = If(enabled, visual.OuterStroke, visual.DisabledOuterStroke)
            Dim innerStroke As SKColor = If(enabled, visual.InnerStroke, visual.DisabledInnerStroke)

            If shadowColor.Alpha > 0 Then
                ' Keeps the plate's left and right edges but moves the top up by the highlight
                ' offset and the bottom up by the shadow lift, then blurs with a dpi-scaled sigma.
                Dim shadowRect As New SKRect(r.Left, r.Top - GroupBoxTokens.TitlePlateHighlightOffsetY * dpi, r.Right, r.Bottom - GroupBoxTokens.TitlePlateShadowLiftY * dpi)
                DRAVOLIOShadowPainter.DrawImmediateBlurredRoundRectShadow(canvas, shadowRect, radius, GroupBoxTokens.TitlePlateBlurSigma * dpi, shadowColor)
            End If

            Using gradient As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top),
                New SKPoint(r.Left, r.Bottom),
                {topColor, bottomColor},
                {0.0F, 1.0F},
                SKShaderTileMode.Clamp)
                Using p As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = gradient
                    }
                    canvas.DrawRoundRect(r, radius, radius, p)
                End Using
            End Using

            If outerStroke.Alpha > 0 Then
                ' The width scales with dpi but never drops below 1 px: 1.5 px at dpi 1.5, and
                ' still 1 px at dpi 0.75.
                Using stroke As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                        .Color = outerStroke
                    }
                    canvas.DrawRoundRect(r, radius, radius, stroke)
                End Using
            End If

            ' Inset by 1 px × dpi and snapped. ResolveInsetRadiusPx reduces the radius by the same
            ' inset so both outlines stay concentric, and the pass is skipped when the inset
            ' rectangle is 2 px or less.
            Dim innerRect As SKRect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(r, 1.0F * dpi))
            If innerStroke.Alpha > 0 AndAlso innerRect.Width > 2.0F AndAlso innerRect.Height > 2.0F Then
                ' The width is at least 0.75 px: 0.75 at dpi 1 and 1.3 at dpi 2, so it stays
                ' thinner than the outer stroke.
                Using stroke As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(0.75F, 0.65F * dpi),
                        .Color = innerStroke
                    }
                    Dim innerRad As Single = CornerRadii.ResolveInsetRadiusPx(radius, 1.0F * dpi)
                    canvas.DrawRoundRect(innerRect, innerRad, innerRad, stroke)
                End Using
            End If
        End Sub

        Private Shared Function ResolveTitlePlateVisual(
            theme As DRAVOLIOGroupBoxTitlePlateTheme,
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
        ''' Fallback fill for a Plain surface: a three-stop vertical gradient from the group box
        ''' theme, with the middle stop at 56 % of the height.
        ''' </summary>
        Private Shared Sub DrawPlainSurface(canvas As SKCanvas, ctx As JalriRexContext, r As SKRect, radius As Single, dpi As Single, enabled As Boolean)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.GroupBoxTheme Is Nothing Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            Dim surface As DRAVOLIOGroupBoxSurfaceTheme = ctx.GroupBoxTheme.Surface
            Dim top0 As SKColor = surface.PlainTop
            Dim mid0 As SKColor = surface.PlainMid
            Dim bottom0 As SKColor = surface.PlainBottom
            If Not enabled Then
                ' The disabled alpha scale is clamped to 0..1, so a theme value of 1.4 acts as 1
                ' and a NaN acts as 0.
                Dim a As Single = Clamp01(surface.PlainDisabledAlphaScale)
                top0 = ColorMath.ScaleAlpha(top0, a)
                mid0 = ColorMath.ScaleAlpha(mid0, a)
                bottom0 = ColorMath.ScaleAlpha(bottom0, a)
            End If

            Using gradient As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top),
                New SKPoint(r.Left, r.Bottom),
                {top0, mid0, bottom0},
                {0.0F, 0.56F, 1.0F},
                SKShaderTileMode.Clamp)
                Using p As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = gradient
                    }
                    canvas.DrawRoundRect(r, radius, radius, p)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws a horizontal rule at HeaderHeight × dpi below the top of the base rectangle, inset
        ''' by SeparatorInsetX at both ends. Nothing is drawn for a fully transparent color or a
        ''' base rectangle 1 px wide or less.
        ''' </summary>
        Private Shared Sub DrawSeparator(canvas As SKCanvas, ctx As JalriRexContext, baseRect As SKRect, dpi As Single, enabled As Boolean)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.GroupBoxTheme Is Nothing Then Exit Sub
            If baseRect.Width <= 1.0F Then Exit Sub

            ' Snapped to a half pixel so the 1 px stroke is centred on a pixel row.
            Dim separatorY As Single = PixelSnap.SnapHalf(baseRect.Top + GroupBoxTokens.HeaderHeight * dpi)
            Dim separatorColor As SKColor = If(enabled, ctx.GroupBoxTheme.Separator.Color, ctx.GroupBoxTheme.Separator.DisabledColor)
            If separatorColor.Alpha = 0 Then Exit Sub

            Using p As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                    .Color = separatorColor
                }
                canvas.DrawLine(baseRect.Left + GroupBoxTokens.SeparatorInsetX * dpi, separatorY, baseRect.Right - GroupBoxTokens.SeparatorInsetX * dpi, separatorY, p)
            End Using
        End Sub

        ''' <summary>
        ''' NaN and infinities become 0. That makes a bad lift fall back to the default lift, and a
        ''' bad disabled alpha scale become 0.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value
        End Function

        ''' <summary>
        ''' Safe to call more than once. Each painter is disposed in its own Try so one failure does
        ''' not skip the others, and any exception goes to the silencer instead of propagating.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            Try : _surface.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Container\GroupBox\DRAVOLIOGroupBoxRenderer.vb", 659) : End Try
            Try : _shadow.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Container\GroupBox\DRAVOLIOGroupBoxRenderer.vb", 665) : End Try
            Try : _frameBorder.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Container\GroupBox\DRAVOLIOGroupBoxRenderer.vb", 671) : End Try
        End Sub
    End Class

End Namespace
