' Measures and paints a panel shell on a SkiaSharp canvas. Draw first measures through the layout
' engine, so callers still get geometry when nothing is painted. It then opens a render scope,
' resolves the style from theme and spec, and paints in order: shadow, material surface, border
' layers, then header. A material can take over the shadow or border through its feature flags,
' which skips the matching step here.
Option Strict On
Option Explicit On

Imports JalriRex.Architecture
Imports JalriRex.General
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Draws the shell's shadow, material surface and borders, and delegates header painting to
    ''' DRAVOLIOPanelShellHeaderPainter.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellRenderer

        ''' <summary>
        ''' Resolved once when the type is first used; the Friend Measure and Draw hand this
        ''' contract to the layout engine and header painter.
        ''' </summary>
        Private Shared ReadOnly _ShellContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPanelShellContract))

        Private Sub New()
        End Sub

        Friend Shared Function Measure(dpi As Single,
                                        spec As DRAVOLIOPanelShellSpec,
                                        contract As DRAVOLIOResolvedComponentContract) As DRAVOLIOPanelShellResult

            Return DRAVOLIOPanelShellLayoutEngine.Measure(dpi, spec, _ShellContract)
        End Function

        Friend Shared Function Draw(canvas As SKCanvas,
                                    ctx As ThemeContext,
                                    dpi As Single,
                                    spec As DRAVOLIOPanelShellSpec,
                                    contract As DRAVOLIOResolvedComponentContract) As DRAVOLIOPanelShellResult

            ' Measuring comes before the canvas and spec checks, so a null canvas still returns
            ' layout and a null spec returns the engine's empty result.
            Dim result As DRAVOLIOPanelShellResult = Measure(dpi, spec, _ShellContract)
            If canvas Is Nothing OrElse spec Is Nothing Then Return result
            If Not PixelSnap.HasArea(result.BaseRectPx, 1.0F) Then Return result

            Dim renderScope As DRAVOLIORenderScope = DRAVOLIOArchitectureRuntime.CreateRenderScope("DRAVOLIOPanelShellRenderer",
                _ShellContract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text)
            renderScope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text)

            dpi = PixelSnap.SafeDpi(dpi)

            Dim style As DRAVOLIOPanelShellResolvedStyle = Nothing
            ' Without a panel-shell theme or a resolvable material nothing is painted, but the
            ' measured result is still returned.
            If Not DRAVOLIOPanelShellResolvedStyle.TryCreate(ctx, spec, style) Then Return result

            DrawMaterialSurface(canvas, ctx, dpi, spec, result, style)

            ' The header is painted after the surface so its content sits on top.
            If result.HasHeader Then
                DRAVOLIOPanelShellHeaderPainter.Draw(canvas, ctx, dpi, style, spec, result, _ShellContract)
            End If

            Return result
        End Function


        Private Shared Sub DrawMaterialSurface(canvas As SKCanvas,
                                               ctx As ThemeContext,
                                               dpi As Single,
                                               spec As DRAVOLIOPanelShellSpec,
                                               result As DRAVOLIOPanelShellResult,
                                               style As DRAVOLIOPanelShellResolvedStyle)

            If canvas Is Nothing OrElse style Is Nothing OrElse style.Material Is Nothing Then Return

            ' The shadow goes down before the surface, so the surface covers the part of the blur
            ' beneath it.
            If Not style.Material.Features.DrawsOwnShadow Then
                DrawShellShadow(canvas, result, style, dpi)
            End If

            Dim materialCtx As New PanelShellMaterialContext(ctx, style.ShellTheme, spec.Density, style.BorderStrengthLevel, style.SurfaceStrengthLevel, dpi)
            style.Material.Draw(canvas, result.BaseRectPx, result.RadiusPx, materialCtx)

            ' The border is drawn after the surface so it stays visible on top of it.
            If Not style.Material.Features.DrawsOwnBorder Then
                DrawShellBorder(canvas, ctx, spec, result, style, dpi)
            End If

        End Sub

        Private Shared Sub DrawShellShadow(canvas As SKCanvas,
                                           result As DRAVOLIOPanelShellResult,
                                           style As DRAVOLIOPanelShellResolvedStyle,
                                           dpi As Single)

            If canvas Is Nothing OrElse result Is Nothing OrElse style Is Nothing OrElse
               style.ShellTheme Is Nothing OrElse Not PixelSnap.HasArea(result.BaseRectPx, 1.0F) Then Return

            dpi = PixelSnap.SafeDpi(dpi)

            ' Strength is clamped to 1..6 and drives alpha, blur and offset together. Example:
            ' level 3 gives alpha 26, blur 9.05 dip and a 1.64 dip downward offset, while level 6
            ' gives alpha 44, blur 13.1 and offset 2.48 dip.
            Dim surfaceLevel As Integer = Math.Max(1, Math.Min(6, style.SurfaceStrengthLevel))
            Dim alpha As Byte = CByte(Math.Max(8, Math.Min(44, 8 + surfaceLevel * 6)))
            Dim blur As Single = (5.0F + surfaceLevel * 1.35F) * dpi
            Dim offsetY As Single = (0.8F + surfaceLevel * 0.28F) * dpi

            Dim shadowRect As SKRect = result.BaseRectPx
            shadowRect.Offset(0.0F, offsetY)

            Dim shadowColor As New SKColor(0, 0, 0, alpha)
            Using shadowPaint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = shadowColor,
                .MaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, blur)}

                Dim rr As SKRoundRect = PanelShellMaterialPaintUtils.RoundRect(shadowRect, result.RadiusPx)
                canvas.DrawRoundRect(rr, shadowPaint)
                ' The blur filter created above is disposed and detached here, before the Using
                ' block disposes the paint.
                If shadowPaint.MaskFilter IsNot Nothing Then
                    shadowPaint.MaskFilter.Dispose()
                    shadowPaint.MaskFilter = Nothing
                End If
            End Using

        End Sub

        Private Shared Sub DrawShellBorder(canvas As SKCanvas,
                                           ctx As ThemeContext,
                                           spec As DRAVOLIOPanelShellSpec,
                                           result As DRAVOLIOPanelShellResult,
                                           style As DRAVOLIOPanelShellResolvedStyle,
                                           dpi As Single)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse spec Is Nothing OrElse result Is Nothing OrElse
               style Is Nothing OrElse style.ShellTheme Is Nothing OrElse style.Material Is Nothing OrElse
               Not PixelSnap.HasArea(result.BaseRectPx, 1.0F) Then Return

            dpi = PixelSnap.SafeDpi(dpi)

            Dim materialCtx As New PanelShellMaterialContext(ctx, style.ShellTheme, spec.Density, style.BorderStrengthLevel, style.SurfaceStrengthLevel, dpi)
            Dim pal As PanelShellMaterialPalette = PanelShellMaterialThemeResolver.Resolve(style.Material.Id, materialCtx)

            ' Stroke widths grow with the border strength factor but keep pixel minimums, so they
            ' never vanish at low dpi; a factor of 1 at dpi 1 gives an outer stroke of 1.4 px.
            Dim borderLevelFactor As Single = PanelShellMaterialPaintUtils.LevelFactor(style.BorderStrengthLevel, 0.0F, 1.0F)
            Dim strokeOuter As Single = Math.Max(1.0F, (0.85F + borderLevelFactor * 0.55F) * dpi)
            Dim strokeInner As Single = Math.Max(0.75F, (0.55F + borderLevelFactor * 0.35F) * dpi)
            Dim strokeHair As Single = Math.Max(0.6F, 0.65F * dpi)

            Dim outerRect As SKRect = result.BaseRectPx

            If pal.BorderGlow.Alpha > 0 Then
                Dim glowRect As SKRect = outerRect
                ' Strokes are centred on their path, so insetting by half the stroke keeps the
                ' line inside the base rectangle, and shrinking the radius by the same amount
                ' keeps the curve concentric with the surface.
                glowRect.Inflate(-strokeOuter * 0.5F, -strokeOuter * 0.5F)
                Using glowPaint As New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, (1.2F + borderLevelFactor * 1.6F) * dpi), .Color = pal.BorderGlow}
                    glowPaint.MaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, Math.Max(0.5F, (1.2F + borderLevelFactor * 2.2F) * dpi))
                    canvas.DrawRoundRect(PanelShellMaterialPaintUtils.RoundRect(glowRect, Math.Max(0.0F, result.RadiusPx - strokeOuter * 0.5F)), glowPaint)
                    If glowPaint.MaskFilter IsNot Nothing Then
                        glowPaint.MaskFilter.Dispose()
                        glowPaint.MaskFilter = Nothing
                    End If
                End Using
            End If

            Dim mainRect As SKRect = outerRect
            mainRect.Inflate(-strokeOuter * 0.5F, -strokeOuter * 0.5F)
            Using p1 As New SKPaint() With {
                .IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = strokeOuter,
                .StrokeJoin = SKStrokeJoin.Round, .Color = pal.BorderOuter}
                canvas.DrawRoundRect(PanelShellMaterialPaintUtils.RoundRect(mainRect, Math.Max(0.0F, result.RadiusPx - strokeOuter * 0.5F)), p1)
            End Using

            ' The inner stroke sits further in, at least 1 px, and is skipped when the inset
            ' leaves too little area or its palette colour is fully transparent.
            Dim innerStrokeInset As Single = Math.Max(1.0F, (1.15F + borderLevelFactor * 0.8F) * dpi)
            Dim innerRect As SKRect = outerRect
            innerRect.Inflate(-innerStrokeInset, -innerStrokeInset)
            If PixelSnap.HasArea(innerRect, 1.0F) Then
                If pal.BorderInner.Alpha > 0 Then
                    Using p2 As New SKPaint() With {
                        .IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = strokeInner,
                        .StrokeJoin = SKStrokeJoin.Round, .Color = pal.BorderInner}
                        canvas.DrawRoundRect(PanelShellMaterialPaintUtils.RoundRect(innerRect, Math.Max(0.0F, result.RadiusPx - innerStrokeInset)), p2)
                    End Using
                End If
            End If

            ' The hairline is painted last, above the other border layers, inset by half a dpi
            ' unit but at least 0.5 px.
            If pal.BorderHairline.Alpha > 0 Then
                Dim hairRect As SKRect = result.BaseRectPx
                hairRect.Inflate(-Math.Max(0.5F, dpi * 0.5F), -Math.Max(0.5F, dpi * 0.5F))
                Using p3 As New SKPaint() With {
                    .IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = strokeHair,
                    .StrokeJoin = SKStrokeJoin.Round, .Color = pal.BorderHairline}
                    canvas.DrawRoundRect(PanelShellMaterialPaintUtils.RoundRect(hairRect, Math.Max(0.0F, result.RadiusPx - dpi * 0.5F)), p3)
                End Using
            End If

        End Sub

        ''' <summary>
        ''' The public overloads resolve the contract on every call and forward to the Friend
        ''' versions.
        ''' </summary>
        Public Shared Function Draw(canvas As SKCanvas,
                                    ctx As ThemeContext,
                                    dpi As Single,
                                    spec As DRAVOLIOPanelShellSpec) As DRAVOLIOPanelShellResult
            Return Draw(canvas, ctx, dpi, spec, DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPanelShellContract)))
        End Function

        Public Shared Function Measure(dpi As Single,
                                       spec As DRAVOLIOPanelShellSpec) As DRAVOLIOPanelShellResult
            Return Measure(dpi, spec, DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPanelShellContract)))
        End Function

    End Class

End Namespace
