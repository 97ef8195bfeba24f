' Front end that paints a whole frame, meaning body, lift and border, onto a SkiaSharp canvas. The
' theme overloads fill in defaults, build a spec through DRAVOLIOSurfaceFrameFactory and pass it
' to the spec overload. That overload sanitizes dpi and radius, snaps the rect to the
' interaction-ring grid, draws body and lift through DRAVOLIOSurfaceFrameBodyMaterialRenderer, and
' draws the border through the owned border painter. The TryDrawSwitchable methods instead hand
' off to the runtime surface-treatment path, and only while
' DRAVOLIOSurfaceMaterialRuntimeSwitch.IsActive holds. Each instance creates one border painter
' and disposes it with itself.
Imports ZenleNor.Theming
Imports ZenleNor.General

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Painter for the unified DRAVOLIOSurfaceFrame. Consumers route BODY, LIFT, and BORDER
    ''' through this class; no raw duplicated drop-shadow painting lives at consumer sites.
    '''
    ''' <para><b>THEME WARNING:</b></para>
    ''' <para>
    ''' This draw method is determined by theme subtokens. Do not omit,
    ''' clear, invent, or improvise replacement values for BODY, LIFT, or
    ''' BORDER in painter code.
    ''' </para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceFramePainter
        Implements IDisposable

        ''' <summary>
        ''' Created in the constructor and owned by this painter; Dispose releases it.
        ''' </summary>
        Private ReadOnly _borderPainter As DRAVOLIOSurfaceFrameBorderPainter
        Private _disposed As Boolean

        Friend Sub New()
            _borderPainter = New DRAVOLIOSurfaceFrameBorderPainter()
        End Sub

        Friend Sub Draw(
            canvas As SkiaSharp.SKCanvas,
            r As SkiaSharp.SKRect,
            radius As Single,
            dpi As Single,
            surfaceTheme As IMASFrameSurfaceTheme,
            Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
            Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5
        )
            ' Opacity 1 leaves every palette alpha unchanged in the factory.
            Draw(canvas, r, radius, dpi, surfaceTheme, surfaceStrength, borderStrength, 1.0F)
        End Sub

        Friend Sub Draw(
            canvas As SkiaSharp.SKCanvas,
            r As SkiaSharp.SKRect,
            radius As Single,
            dpi As Single,
            surfaceTheme As IMASFrameSurfaceTheme,
            surfaceStrength As DRAVOLIOSurfaceFrameStrength,
            borderStrength As DRAVOLIOSurfaceFrameStrength,
            opacity As Single
        )

            ' These guards return before the factory is called, so the factory's
            ' ArgumentNullException for a null theme is not reached from here.
            If _disposed OrElse canvas Is Nothing OrElse surfaceTheme Is Nothing Then Return
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim spec As DRAVOLIOSurfaceFrameSpec = DRAVOLIOSurfaceFrameFactory.Build(
                surfaceTheme, surfaceStrength, borderStrength, opacity)
            Draw(canvas, r, radius, dpi, spec)
        End Sub

        Friend Sub Draw(
            canvas As SkiaSharp.SKCanvas,
            r As SkiaSharp.SKRect,
            radius As Single,
            dpi As Single,
            surfaceTheme As DRAVOLIOSurfaceFrameThemeProfile,
            Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
            Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5
        )
            Draw(canvas, r, radius, dpi, surfaceTheme, surfaceStrength, borderStrength, 1.0F)
        End Sub

        Friend Sub Draw(
            canvas As SkiaSharp.SKCanvas,
            r As SkiaSharp.SKRect,
            radius As Single,
            dpi As Single,
            surfaceTheme As DRAVOLIOSurfaceFrameThemeProfile,
            surfaceStrength As DRAVOLIOSurfaceFrameStrength,
            borderStrength As DRAVOLIOSurfaceFrameStrength,
            opacity As Single
        )

            If _disposed OrElse canvas Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim spec As DRAVOLIOSurfaceFrameSpec = DRAVOLIOSurfaceFrameFactory.Build(
                surfaceTheme, surfaceStrength, borderStrength, opacity)
            Draw(canvas, r, radius, dpi, spec)
        End Sub

        Friend Sub Draw(
            canvas As SkiaSharp.SKCanvas,
            r As SkiaSharp.SKRect,
            radius As Single,
            dpi As Single,
            spec As DRAVOLIOSurfaceFrameSpec
        )
            ' The guards are repeated because callers can pass a prebuilt spec straight to this
            ' overload.
            If _disposed OrElse canvas Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            dpi = PixelSnap.SafeDpi(dpi)
            ' Negative radii become 0 before PixelSnap.SafeRadius.
            radius = PixelSnap.SafeRadius(Math.Max(0.0F, radius))

            Dim grid As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1, -1, -1, -1)
            ' Body, lift and border all receive this snapped rect, and the border painter snaps it
            ' once more with the same grid call.
            Dim snapped As SkiaSharp.SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, grid)
            If snapped.Width <= 1 OrElse snapped.Height <= 1 Then Return

            ' Order matters: body first, lift over it, then the border strokes on top of both.
            DRAVOLIOSurfaceFrameBodyMaterialRenderer.DrawBody(canvas, snapped, radius, dpi, spec.Body)
            DRAVOLIOSurfaceFrameBodyMaterialRenderer.DrawLift(canvas, snapped, radius, dpi, spec.Lift)
            ' The factory's border widths are in unscaled units; ScaleBorderSpec turns them into
            ' pixels for this dpi.
            _borderPainter.Draw(canvas, snapped, radius, dpi, ScaleBorderSpec(spec.Border, dpi))
        End Sub

        ' ── Runtime switch bridge ─────────────────────────────────────────────
        '
        ' OFF is constitutional: no route is authorized until locked material
        ' definitions exist and this method remains centralized.

        Friend Function TryDrawSwitchableSurface(
            canvas As SkiaSharp.SKCanvas,
            ctx As JalriRexContext,
            r As SkiaSharp.SKRect,
            radius As Single,
            dpi As Single,
            consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
            Optional slot As DRAVOLIOSurfaceSlot = DRAVOLIOSurfaceSlot.Root,
            Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
            Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
            Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
            Optional opacity As Single = 1.0F
        ) As Boolean

            ' False means this method did not hand anything off to the runtime surface visual.
            If _disposed OrElse Not DRAVOLIOSurfaceMaterialRuntimeSwitch.IsActive Then Return False
            If canvas Is Nothing OrElse ctx Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return False

            ' Strengths are passed both as Integer and as enum values, and the runtime call's
            ' result is returned unchanged.
            Return DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawMaterialSlotSurfaceVisual(
        canvas, ctx, r, consumerKind, slot, "auto", dpi, radius, opacity,
        fallbackRole, DRAVOLIOSurfaceRole.Unknown,
        CInt(surfaceStrength), CInt(borderStrength),
        surfaceStrength, borderStrength, True)
        End Function

        Friend Function TryDrawSwitchableViewportCardSurface(
            canvas As SkiaSharp.SKCanvas,
            ctx As JalriRexContext,
            r As SkiaSharp.SKRect,
            radius As Single,
            dpi As Single,
            Optional opacity As Single = 1.0F
        ) As Boolean

            ' Uses fixed Level5 body and border with the card consumer kind, viewport slot and
            ' card fallback role; only opacity is left to the caller.
            Return TryDrawSwitchableSurface(
        canvas, ctx, r, radius, dpi, DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
        DRAVOLIOSurfaceSlot.Viewport, DRAVOLIOSurfaceRole.Card,
        DRAVOLIOSurfaceFrameStrength.Level5, DRAVOLIOSurfaceFrameStrength.Level5, opacity)
        End Function

        Friend Function TryDrawSwitchableFloatingPopupSurface(
            canvas As SkiaSharp.SKCanvas,
            ctx As JalriRexContext,
            r As SkiaSharp.SKRect,
            radius As Single,
            dpi As Single,
            Optional opacity As Single = 1.0F
        ) As Boolean

            ' Uses the tooltip consumer kind with the floating slot and popup fallback role at a
            ' fixed Level5.
            Return TryDrawSwitchableSurface(
        canvas, ctx, r, radius, dpi, DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface,
        DRAVOLIOSurfaceSlot.Floating, DRAVOLIOSurfaceRole.Popup,
        DRAVOLIOSurfaceFrameStrength.Level5, DRAVOLIOSurfaceFrameStrength.Level5, opacity)
        End Function

        Friend Function TryDrawSwitchableFloatingToastSurface(
            canvas As SkiaSharp.SKCanvas,
            ctx As JalriRexContext,
            r As SkiaSharp.SKRect,
            radius As Single,
            dpi As Single,
            Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level6,
            Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level6,
            Optional opacity As Single = 1.0F
        ) As Boolean

            ' Defaults to Level6 on both axes, unlike the card and popup wrappers, and lets the
            ' caller override them.
            Return TryDrawSwitchableSurface(
        canvas, ctx, r, radius, dpi, DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface,
        DRAVOLIOSurfaceSlot.Floating, DRAVOLIOSurfaceRole.Toast, surfaceStrength, borderStrength, opacity)
        End Function

        ''' <summary>
        ''' Multiplies every width, inset and blur sigma by dpi, each with a floor. Level5 at dpi 2
        ''' gives outer 1.84, hairline 2.0, inner inset 2.24 and blur 1.48. If SafeDpi keeps 0.5,
        ''' outer 0.46 is raised to 0.55. Colors, alphas and Draw flags come back as they went in.
        ''' </summary>
        Friend Shared Function ScaleBorderSpec(
            spec As DRAVOLIOSurfaceFrameBorderSpec,
            dpi As Single
        ) As DRAVOLIOSurfaceFrameBorderSpec

            dpi = PixelSnap.SafeDpi(dpi)
            spec.OuterStrokePx = Math.Max(0.55F, spec.OuterStrokePx * dpi)
            spec.InnerStrokePx = Math.Max(0.5F, spec.InnerStrokePx * dpi)
            spec.HairlineStrokePx = Math.Max(0.6F, spec.HairlineStrokePx * dpi)
            spec.GlowStrokePx = Math.Max(0.55F, spec.GlowStrokePx * dpi)
            spec.InnerInsetPx = Math.Max(0.5F, spec.InnerInsetPx * dpi)
            spec.GlowBlurSigmaPx = Math.Max(0.0F, spec.GlowBlurSigmaPx * dpi)
            Return spec
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set before the border painter is disposed, so a second call returns at
            ' once. An exception from that dispose goes to
            ' DRAVOLIOExceptionSilencer.SwallowDisposeCleanup and is not rethrown here.
            _disposed = True
            Try
                _borderPainter.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End Sub

    End Class

End Namespace
