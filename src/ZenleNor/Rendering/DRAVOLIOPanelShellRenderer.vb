Imports SkiaSharp

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Lays out and paints a panel shell with SkiaSharp: measuring always runs first, and drawing
    ''' adds a shadow, a material surface and an optional header on top of the measured rectangle.
    ''' Every step receives the same contract, resolved once at type initialization, so layout,
    ''' render scope, shadow layers and header painting all agree on one component description. Draw
    ''' stops early and returns the measured result when there is no canvas or spec, when the
    ''' rectangle is too small, or when no style can be resolved. All members are Shared, and one
    ''' shadow painter instance is reused for every draw.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellRenderer

        ''' <summary>
        ''' The private constructor leaves the Shared members as the only way to use this class.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolved once when the type initializes. If resolution throws, every later use of this
        ''' class fails with TypeInitializationException.
        ''' </summary>
        Private Shared ReadOnly _shellContract As Architecture.DRAVOLIOResolvedComponentContract =
        Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPanelShellContract))

        ''' <summary>
        ''' This single instance is shared by every call to DrawShellShadow, not created per draw.
        ''' </summary>
        Private Shared ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()

        ''' <summary>
        ''' The layout engine does all of the work, using the shared contract; no canvas is needed,
        ''' so callers can size a panel without drawing it.
        ''' </summary>
        Friend Shared Function Measure(dpi As Single, spec As DRAVOLIOPanelShellSpec) As DRAVOLIOPanelShellResult
            Return DRAVOLIOPanelShellLayoutEngine.Measure(dpi, spec, _shellContract)
        End Function

        Friend Shared Function Draw(canvas As SKCanvas,
                                    ctx As Theming.JalriRexContext,
                                    dpi As Single,
                                    spec As DRAVOLIOPanelShellSpec) As DRAVOLIOPanelShellResult

            ' Measuring happens before the null checks, so callers get the layout even when
            ' nothing can be drawn.
            Dim result As DRAVOLIOPanelShellResult = Measure(dpi, spec)

            ' Anything smaller than the 1-pixel area threshold is treated as nothing to draw, and
            ' the measured result is returned unchanged.
            If canvas Is Nothing OrElse
               spec Is Nothing OrElse
               Not General.PixelSnap.HasArea(result.BaseRectPx, 1.0F) Then

                Return result
            End If

            ' The scope is declared with Surface, Shadow and Text layers and then checked against
            ' that same set; the value it returns is not kept.
            Architecture.DRAVOLIOArchitectureRuntime.
            CreateRenderScope(
                "DRAVOLIOPanelShellRenderer",
                _shellContract,
                New Architecture.DRAVOLIORenderLayer() {
                    Architecture.DRAVOLIORenderLayer.Surface,
                    Architecture.DRAVOLIORenderLayer.Shadow,
                    Architecture.DRAVOLIORenderLayer.Text
                }).
            RequireAnyLayer(
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text)

            ' The dpi is cleaned only after Measure has run, so the layout was computed from the
            ' raw value passed in.
            dpi = General.PixelSnap.SafeDpi(dpi)

            Dim style As DRAVOLIOPanelShellResolvedStyle = Nothing

            ' If no style can be resolved, the measured layout is returned and nothing is drawn.
            If Not DRAVOLIOPanelShellResolvedStyle.TryCreate(ctx,
                                                    spec,
                                                    style) Then

                Return result
            End If

            DrawMaterialSurface(
                canvas,
                ctx,
                dpi,
                spec,
                result,
                style)

            ' A header is painted only when the layout reports one, and it goes over the surface
            ' that has just been drawn.
            If result.HasHeader Then
                DRAVOLIOPanelShellHeaderPainter.Draw(
                canvas,
                ctx,
                dpi,
                style,
                spec,
                result,
                _shellContract)
            End If

            Return result
        End Function

        Private Shared Sub DrawMaterialSurface(canvas As SKCanvas,
                                           ctx As Theming.JalriRexContext,
                                           dpi As Single,
                                           spec As DRAVOLIOPanelShellSpec,
                                           result As DRAVOLIOPanelShellResult,
                                           style As DRAVOLIOPanelShellResolvedStyle)

            If canvas Is Nothing OrElse
               ctx Is Nothing OrElse
               style Is Nothing Then
                Return
            End If

            ' The shadow is drawn before the surface so the surface covers its inner part. The
            ' header is painted last, over the surface.
            DrawShellShadow(
                canvas,
                result,
                style,
                dpi)

            ' The surface fills the same rectangle and radius as the shadow. The border level is
            ' passed twice, once as the raw integer and once clamped through ToFrameStrength, and
            ' the success value of the Try call is ignored.
            DRAVOLIOSurfaceMaterialComponentGateway.
            TryDrawPanelShellSurface(
                canvas,
                ctx,
                result.BaseRectPx,
                style.ResolvedMaterialKey,
                dpi,
                result.RadiusPx,
                1.0F,
                style.SurfaceStrengthLevel,
                style.BorderStrengthLevel,
                ToFrameStrength(style.BorderStrengthLevel),
                style.VisualStyle,
                True)

        End Sub

        Private Shared Sub DrawShellShadow(canvas As SKCanvas,
                                           result As DRAVOLIOPanelShellResult,
                                           style As DRAVOLIOPanelShellResolvedStyle,
                                           dpi As Single)

            If canvas Is Nothing OrElse
               result Is Nothing OrElse
               style Is Nothing OrElse
               Not General.PixelSnap.HasArea(result.BaseRectPx, 1.0F) Then

                Return
            End If

            ' This method cleans the dpi again and repeats the area check, so it does not rely on
            ' its caller having done either.
            dpi = General.PixelSnap.SafeDpi(dpi)

            ' The shape of the shadow layers comes from the contract, while the color comes from
            ' the resolved style in ResolvePanelShellShadowBase.
            Dim shadow As DRAVOLIOLayeredShadowSpec =
            Architecture.DRAVOLIOShadowResolver.
            ResolveLayered(_shellContract)

            Dim shadowBase As SKColor =
            ResolvePanelShellShadowBase(style)

            _shadowPainter.DrawLayeredShadow(
            canvas,
            result.BaseRectPx,
            result.RadiusPx,
            dpi,
            shadowBase,
            shadow)

        End Sub

        ''' <summary>
        ''' Tries the base, ambient and contact colors in that order, skipping fully transparent
        ''' ones. It falls back to the core shadow color when none is visible or there is no surface
        ''' theme.
        ''' </summary>
        Private Shared Function ResolvePanelShellShadowBase(style As DRAVOLIOPanelShellResolvedStyle) As SKColor
            ' For example, if ShadowBase has alpha 0 and ShadowAmbient has alpha 40, ShadowAmbient
            ' is returned and ShadowContact is never read.
            If style IsNot Nothing AndAlso style.SurfaceTheme IsNot Nothing Then
                Dim shadowBase As SKColor = style.SurfaceTheme.Chrome.ShadowBase
                If shadowBase.Alpha <> 0 Then Return shadowBase
                shadowBase = style.SurfaceTheme.Chrome.ShadowAmbient
                If shadowBase.Alpha <> 0 Then Return shadowBase
                shadowBase = style.SurfaceTheme.Chrome.ShadowContact
                If shadowBase.Alpha <> 0 Then Return shadowBase
            End If
            Return Values.Color.Core.ShadowBase
        End Function

        Private Shared Function ToFrameStrength(value As Integer) As DRAVOLIOSurfaceFrameStrength
            ' The level is clamped to the range 1 to 6. For example, 0 or less maps to Level1 and
            ' 9 maps to Level6.
            Select Case Math.Max(1, Math.Min(6, value))
                Case 1
                    Return DRAVOLIOSurfaceFrameStrength.Level1
                Case 2
                    Return DRAVOLIOSurfaceFrameStrength.Level2
                Case 3
                    Return DRAVOLIOSurfaceFrameStrength.Level3
                Case 4
                    Return DRAVOLIOSurfaceFrameStrength.Level4
                Case 5
                    Return DRAVOLIOSurfaceFrameStrength.Level5
                ' Because of the clamp, only the value 6 reaches this branch.
                Case Else
                    Return DRAVOLIOSurfaceFrameStrength.Level6
            End Select
        End Function

    End Class

End Namespace
