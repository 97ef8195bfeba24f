' Routes each component's surface request, such as a card, control body, toolbar, popup, toast,
' progress bar, panel shell or media stage, to DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual along
' one of two private paths. The slot path (TryDrawSlotSurface) sends a consumer kind, slot and
' role. The runtime path (TryDrawRuntimeSurface) sends a consumer kind, role and explicit-override
' flag but no slot. The Composed* methods first turn a composition and region into a material
' binding, then reuse the plain entry points with the binding's key. The class holds no per-call
' state; the only shared member is one frame painter used by the fallback path.
' TryDrawAuthoredMaterialSurface skips both paths and draws straight from the material registry.
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Static entry points that map each surface kind to a consumer kind, slot and role, then hand
    ''' off to DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual. Only the toolbar, panel shell and progress
    ''' methods fall back to a plain frame. Every other method returns False and leaves the caller
    ''' to paint its own surface.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialComponentGateway
        ''' <summary>
        ''' A single painter, created once when the class is first used, serves every frame-fallback
        ''' call from the toolbar, panel shell and progress methods. TryDrawFrameFallback passes
        ''' every input to Draw as an argument, so the painter gets nothing from earlier calls
        ''' through this class.
        ''' </summary>
        Private Shared ReadOnly _frameFallbackPainter As New DRAVOLIOSurfaceFramePainter()

        ''' <summary>
        ''' The private constructor blocks instantiation, because every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Uses the slot path with the CardSurface consumer, the Root slot and the Card role. Its
        ''' default strengths (surface 4, border 3) are one step above the viewport and control-body
        ''' defaults.
        ''' </summary>
        Friend Shared Function TryDrawCardRootSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 4, Optional borderStrengthLevel As Integer = 3, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            Return TryDrawSlotSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, materialKey, DRAVOLIOSurfaceSlot.Root, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Card, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        End Function

        ''' <summary>
        ''' Differs from TryDrawCardRootSurface only in the Viewport slot and the lower default
        ''' strengths (surface 3, border 2).
        ''' </summary>
        Friend Shared Function TryDrawCardViewportSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 3, Optional borderStrengthLevel As Integer = 2, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            Return TryDrawSlotSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, materialKey, DRAVOLIOSurfaceSlot.Viewport, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Card, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        End Function

        ''' <summary>
        ''' Keeps the CardSurface consumer kind but pairs it with the Body slot and the Control
        ''' role, so the slot and role, not the consumer kind, set it apart from card surfaces.
        ''' </summary>
        Friend Shared Function TryDrawControlBodySurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 3, Optional borderStrengthLevel As Integer = 2, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            Return TryDrawSlotSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, materialKey, DRAVOLIOSurfaceSlot.Body, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Control, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        End Function

        ''' <summary>
        ''' Two guards run before anything is drawn. The key must count as an explicit material, and
        ''' it must not be a runtime-switchable default key. If either guard fails, the method
        ''' returns False without touching the canvas. Because both guards have passed by the time
        ''' of the call, the override flag is passed as True. The body is drawn with border level 0
        ''' and drawFrame False, so only the material fill is painted.
        ''' </summary>
        Friend Shared Function TryDrawActionChromeMaterialBody(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 3, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            If Not DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.IsExplicitMaterial(materialKey) Then
                Return False
            End If

            If DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(materialKey) Then
                Return False
            End If

            Return TryDrawRuntimeSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, materialKey, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Control, surfaceStrengthLevel, borderStrengthLevel:=0, frameStrength:=frameStrength, hasExplicitMaterialOverride:=True, drawFrame:=False)
        End Function

        ''' <summary>
        ''' Has no key guards, unlike the action-chrome body. It passes hasExplicitMaterialOverride
        ''' False, so the runtime visual receives the key with no override flag set. Border level 0
        ''' and drawFrame False keep the frame off.
        ''' </summary>
        Friend Shared Function TryDrawInputFieldMaterialBody(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 3, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            Return TryDrawRuntimeSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, materialKey, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Control, surfaceStrengthLevel, borderStrengthLevel:=0, frameStrength:=frameStrength, hasExplicitMaterialOverride:=False, drawFrame:=False)
        End Function

        ''' <summary>
        ''' Passes exactly the same arguments to the runtime path as TryDrawInputFieldMaterialBody
        ''' does.
        ''' </summary>
        Friend Shared Function TryDrawSelectorChromeMaterialBody(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 3, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            Return TryDrawRuntimeSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, materialKey, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Control, surfaceStrengthLevel, borderStrengthLevel:=0, frameStrength:=frameStrength, hasExplicitMaterialOverride:=False, drawFrame:=False)
        End Function

        ''' <summary>
        ''' This is the only entry point with an optional corner radius. It defaults to 0, giving
        ''' square corners, and the frame strength defaults to Level1. It pairs the
        ''' BackgroundSurface consumer and Background slot with the ApplicationChrome role.
        ''' </summary>
        Friend Shared Function TryDrawBackgroundSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, Optional cornerRadiusPx As Single = 0.0F, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 3, Optional borderStrengthLevel As Integer = 1, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level1) As Boolean
            Return TryDrawSlotSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface, materialKey, DRAVOLIOSurfaceSlot.Background, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.ApplicationChrome, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        End Function

        ''' <summary>
        ''' Takes the runtime path, not the slot path, and pairs the BackgroundSurface consumer with
        ''' the Control role. The override flag defaults to True. TryDrawComposedMediaStageSurface
        ''' replaces it with the binding's own flag.
        ''' </summary>
        Friend Shared Function TryDrawMediaStageSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 2, Optional borderStrengthLevel As Integer = 1, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level1, Optional hasExplicitMaterialOverride As Boolean = True) As Boolean
            Return TryDrawRuntimeSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface, materialKey, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Control, surfaceStrengthLevel, borderStrengthLevel, frameStrength, hasExplicitMaterialOverride)
        End Function

        ''' <summary>
        ''' Tries the slot path first and falls back to a plain frame only when that returns False.
        ''' drawFrame reaches only the slot path.
        ''' </summary>
        Friend Shared Function TryDrawToolbarSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 3, Optional borderStrengthLevel As Integer = 2, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3, Optional drawFrame As Boolean = True) As Boolean
            If TryDrawSlotSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface, materialKey, DRAVOLIOSurfaceSlot.Toolbar, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.ApplicationChrome, surfaceStrengthLevel, borderStrengthLevel, frameStrength, drawFrame) Then
                Return True
            End If

            ' The fallback uses only the canvas, theme context, bounds, dpi, radius and the two
            ' strength levels. opacity, materialKey, frameStrength and drawFrame take no part, so
            ' a toolbar with drawFrame False still gets a frame here.
            Return TryDrawFrameFallback(canvas, ctx, boundsPx, dpi, cornerRadiusPx, surfaceStrengthLevel, borderStrengthLevel)
        End Function

        ''' <summary>
        ''' Pairs the Header slot with the ApplicationChrome role. Its defaults (surface 5, border
        ''' 4, Level4) are stronger than every other entry point except the toast.
        ''' </summary>
        Friend Shared Function TryDrawTopBarSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 5, Optional borderStrengthLevel As Integer = 4, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level4) As Boolean
            Return TryDrawSlotSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface, materialKey, DRAVOLIOSurfaceSlot.Header, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.ApplicationChrome, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        End Function

        ''' <summary>
        ''' Bypasses the treatment pipeline. The key is looked up directly in
        ''' DRAVOLIOSurfaceMaterialRegistry and drawn with no opacity, border, frame or fallback. ctx is
        ''' not checked here and is handed on as is.
        ''' </summary>
        Friend Shared Function TryDrawAuthoredMaterialSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, surfaceStrengthLevel As Integer, surfaceRole As DRAVOLIOSurfaceRole) As Boolean
            ' A missing canvas ends the call before the registry lookup.
            If canvas Is Nothing Then
                Return False
            End If

            ' The same size rule as TryDrawFrameFallback applies: each side must exceed 1 px. A
            ' 1.0 × 40 rect is rejected, and a 1.5 × 40 rect is drawn.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                Return False
            End If

            Dim material As IMASSurfaceMaterial = Nothing
            ' The key goes to the registry unnormalized. If the lookup fails, or succeeds with
            ' Nothing, the result is False and nothing is painted.
            If Not DRAVOLIOSurfaceMaterialRegistry.TryResolve(materialKey, material) OrElse material Is Nothing Then
                Return False
            End If

            ' The context is built from the caller's values alone; Nothing is passed as the third
            ' argument, and the caller's surfaceRole goes in as given.
            Dim context = DRAVOLIOSurfaceMaterialContext.Create(dpi, ctx, Nothing, surfaceStrengthLevel, boundsPx, cornerRadiusPx, surfaceRole)

            ' True is reported once Draw has been called; the material's Draw returns nothing that
            ' could signal otherwise.
            material.Draw(canvas, context)
            Return True
        End Function

        ''' <summary>
        ''' The role comes from visualStyle through ResolvePanelShellRole, so a style can change the
        ''' role the runtime visual receives. The frame fallback follows only when the runtime path
        ''' returns False. The override flag defaults to True.
        ''' </summary>
        Friend Shared Function TryDrawPanelShellSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 4, Optional borderStrengthLevel As Integer = 3, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3, Optional visualStyle As DRAVOLIOSurfaceVisualStyle = Nothing, Optional hasExplicitMaterialOverride As Boolean = True) As Boolean
            ' CreatePanelShellHeaderChromeContext resolves its role the same way, so a shell and
            ' its header drawn with the same style get the same role.
            If TryDrawRuntimeSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface, materialKey, dpi, cornerRadiusPx, opacity, ResolvePanelShellRole(visualStyle), surfaceStrengthLevel, borderStrengthLevel, frameStrength, hasExplicitMaterialOverride) Then
                Return True
            End If

            ' As with the toolbar, this fallback ignores the material key, opacity and
            ' frameStrength, and builds its frame from the two strength levels.
            Return TryDrawFrameFallback(canvas, ctx, boundsPx, dpi, cornerRadiusPx, surfaceStrengthLevel, borderStrengthLevel)
        End Function

        ''' <summary>
        ''' Uses the same PanelShellSurface consumer as the panel shell, but with the Popup role and
        ''' the override flag fixed at False. It has no frame fallback, so a False result leaves the
        ''' popup unpainted by this class.
        ''' </summary>
        Friend Shared Function TryDrawPopupSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 5, Optional borderStrengthLevel As Integer = 4, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level4) As Boolean
            Return TryDrawRuntimeSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface, materialKey, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Popup, surfaceStrengthLevel, borderStrengthLevel, frameStrength, hasExplicitMaterialOverride:=False)
        End Function

        ''' <summary>
        ''' Pairs its own GroupBoxSurface consumer with the Root slot and the PanelShell role. It
        ''' keeps the slot path, with no fallback.
        ''' </summary>
        Friend Shared Function TryDrawGroupBoxSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 4, Optional borderStrengthLevel As Integer = 3, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            Return TryDrawSlotSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface, materialKey, DRAVOLIOSurfaceSlot.Root, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.PanelShell, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        End Function

        ''' <summary>
        ''' The tooltip and the toast both use the Floating slot. They differ in consumer kind, role
        ''' (Popup versus Toast) and default strengths.
        ''' </summary>
        Friend Shared Function TryDrawFloatingTooltipSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 4, Optional borderStrengthLevel As Integer = 3, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            Return TryDrawSlotSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface, materialKey, DRAVOLIOSurfaceSlot.Floating, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Popup, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        End Function

        ''' <summary>
        ''' The defaults (surface 6, border 6, Level6) are the highest of any entry point. Through
        ''' ToFrameStrength, a level of 6 already maps to the top strength.
        ''' </summary>
        Friend Shared Function TryDrawFloatingToastSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 6, Optional borderStrengthLevel As Integer = 6, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level6) As Boolean
            Return TryDrawSlotSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface, materialKey, DRAVOLIOSurfaceSlot.Floating, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Toast, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        End Function

        ''' <summary>
        ''' Here hasExplicitMaterialOverride is a required positional parameter, so it comes before
        ''' the optional ones and every caller must supply it. The runtime path runs first, and the
        ''' frame fallback runs only when it returns False.
        ''' </summary>
        Friend Shared Function TryDrawProgressSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, materialKey As String, dpi As Single, cornerRadiusPx As Single, hasExplicitMaterialOverride As Boolean, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 3, Optional borderStrengthLevel As Integer = 2, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            If TryDrawRuntimeSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface, materialKey, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Control, surfaceStrengthLevel, borderStrengthLevel, frameStrength, hasExplicitMaterialOverride) Then
                Return True
            End If

            Return TryDrawFrameFallback(canvas, ctx, boundsPx, dpi, cornerRadiusPx, surfaceStrengthLevel, borderStrengthLevel)
        End Function

        Friend Shared Function TryDrawComposedCardSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, composition As DRAVOLIOComponentSurfaceMaterialComposition, region As DRAVOLIOComponentSurfaceRegion, fallbackMaterialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 4, Optional borderStrengthLevel As Integer = 3, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3, Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Card) As Boolean
            ' Takes the slot from the region and the role from fallbackRole. Only
            ' binding.MaterialKey is forwarded; the binding's override flag takes no part in this
            ' path.
            Dim binding = ResolveRegionBinding(composition, region, fallbackMaterialKey)
            ' For example, region Footer with the default fallbackRole draws the CardSurface
            ' consumer in the Footer slot with the Card role. An unmapped region lands in the Root
            ' slot.
            Return TryDrawSlotSurface(canvas, ctx, boundsPx, DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, binding.MaterialKey, ToSurfaceSlot(region), dpi, cornerRadiusPx, opacity, fallbackRole, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        End Function

        Friend Shared Function TryDrawComposedCardRootSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, composition As DRAVOLIOComponentSurfaceMaterialComposition, region As DRAVOLIOComponentSurfaceRegion, fallbackMaterialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 4, Optional borderStrengthLevel As Integer = 3, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            ' Here the region only picks the binding's key. The slot stays Root, because
            ' TryDrawCardRootSurface fixes it.
            Dim binding = ResolveRegionBinding(composition, region, fallbackMaterialKey)
            Return TryDrawCardRootSurface(canvas, ctx, boundsPx, binding.MaterialKey, dpi, cornerRadiusPx, opacity, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        End Function

        Friend Shared Function TryDrawComposedCardViewportSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, composition As DRAVOLIOComponentSurfaceMaterialComposition, region As DRAVOLIOComponentSurfaceRegion, fallbackMaterialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 3, Optional borderStrengthLevel As Integer = 2, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            ' Region again affects only the key; the Viewport slot is fixed by
            ' TryDrawCardViewportSurface.
            Dim binding = ResolveRegionBinding(composition, region, fallbackMaterialKey)
            Return TryDrawCardViewportSurface(canvas, ctx, boundsPx, binding.MaterialKey, dpi, cornerRadiusPx, opacity, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        End Function

        Friend Shared Function TryDrawComposedToolbarSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, composition As DRAVOLIOComponentSurfaceMaterialComposition, region As DRAVOLIOComponentSurfaceRegion, fallbackMaterialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 3, Optional borderStrengthLevel As Integer = 2, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3, Optional drawFrame As Boolean = True) As Boolean
            ' Delegating to TryDrawToolbarSurface carries over its frame fallback and its Toolbar
            ' slot, whatever the region.
            Dim binding = ResolveRegionBinding(composition, region, fallbackMaterialKey)
            Return TryDrawToolbarSurface(canvas, ctx, boundsPx, binding.MaterialKey, dpi, cornerRadiusPx, opacity, surfaceStrengthLevel, borderStrengthLevel, frameStrength, drawFrame)
        End Function

        Friend Shared Function TryDrawComposedMediaStageSurface(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, composition As DRAVOLIOComponentSurfaceMaterialComposition, region As DRAVOLIOComponentSurfaceRegion, fallbackMaterialKey As String, dpi As Single, cornerRadiusPx As Single, Optional opacity As Single = 1.0F, Optional surfaceStrengthLevel As Integer = 2, Optional borderStrengthLevel As Integer = 1, Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level1) As Boolean
            ' This is the only composed variant that forwards binding.HasExplicitMaterialOverride,
            ' so the composition decides the override flag for media stages.
            Dim binding = ResolveRegionBinding(composition, region, fallbackMaterialKey)
            Return TryDrawMediaStageSurface(canvas, ctx, boundsPx, binding.MaterialKey, dpi, cornerRadiusPx, opacity, surfaceStrengthLevel, borderStrengthLevel, frameStrength, binding.HasExplicitMaterialOverride)
        End Function

        ''' <summary>
        ''' Asks the runtime visual which key it would use for a panel shell without drawing
        ''' anything. The border level is converted with ToFrameStrength; for example, border 3 is
        ''' passed as Level3 and 0 as Level1.
        ''' </summary>
        Friend Shared Function ResolvePanelShellRuntimeMaterialKey(materialKey As String, borderStrengthLevel As Integer, hasExplicitMaterialOverride As Boolean) As String
            Return DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeMaterialKey(DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface, materialKey, ToFrameStrength(borderStrengthLevel), hasExplicitMaterialOverride)
        End Function

        Friend Shared Function CreatePanelShellHeaderChromeContext(themeContext As JalriRexContext, surfaceTheme As DRAVOLIOSurfaceThemeProfile, materialKey As String, boundsPx As SKRect, baseBoundsPx As SKRect, cornerRadiusPx As Single, borderStrengthLevel As Integer, surfaceStrengthLevel As Integer, dpi As Single, visualStyle As DRAVOLIOSurfaceVisualStyle, Optional visualState As DRAVOLIOSurfaceVisualState = DRAVOLIOSurfaceVisualState.Normal) As DRAVOLIOSurfaceChromeContext
            ' The role passed to the chrome context comes from the same ResolvePanelShellRole used
            ' by TryDrawPanelShellSurface. A Nothing style therefore gives PanelShell here as
            ' well.
            Return New DRAVOLIOSurfaceChromeContext(themeContext, surfaceTheme, materialKey, boundsPx, baseBoundsPx, cornerRadiusPx, borderStrengthLevel, surfaceStrengthLevel, dpi, ResolvePanelShellRole(visualStyle), visualState)
        End Function

        ''' <summary>
        ''' Clamps any integer into the six levels. Zero and negative values map to Level1, and
        ''' anything from 6 up maps to Level6, so 9 becomes Level6. Values 2 to 5 map one-to-one.
        ''' </summary>
        Friend Shared Function ToFrameStrength(level As Integer) As DRAVOLIOSurfaceFrameStrength
            If level <= 1 Then
                Return DRAVOLIOSurfaceFrameStrength.Level1
            End If

            If level = 2 Then
                Return DRAVOLIOSurfaceFrameStrength.Level2
            End If

            If level = 3 Then
                Return DRAVOLIOSurfaceFrameStrength.Level3
            End If

            If level = 4 Then
                Return DRAVOLIOSurfaceFrameStrength.Level4
            End If

            If level = 5 Then
                Return DRAVOLIOSurfaceFrameStrength.Level5
            End If

            Return DRAVOLIOSurfaceFrameStrength.Level6
        End Function

        Private Shared Function ResolvePanelShellRole(visualStyle As DRAVOLIOSurfaceVisualStyle) As DRAVOLIOSurfaceRole
            ' With no style, the role falls back to PanelShell; otherwise the style's SurfaceRole
            ' is used unchanged.
            If visualStyle Is Nothing Then
                Return DRAVOLIOSurfaceRole.PanelShell
            End If

            Return visualStyle.SurfaceRole
        End Function

        ''' <summary>
        ''' Regions with no matching case, Root included, fall to DRAVOLIOSurfaceSlot.Root.
        ''' </summary>
        Private Shared Function ToSurfaceSlot(region As DRAVOLIOComponentSurfaceRegion) As DRAVOLIOSurfaceSlot
            Select Case region
                Case DRAVOLIOComponentSurfaceRegion.Background
                    Return DRAVOLIOSurfaceSlot.Background
                Case DRAVOLIOComponentSurfaceRegion.Header
                    Return DRAVOLIOSurfaceSlot.Header
                Case DRAVOLIOComponentSurfaceRegion.Body
                    Return DRAVOLIOSurfaceSlot.Body
                Case DRAVOLIOComponentSurfaceRegion.Content
                    Return DRAVOLIOSurfaceSlot.Content
                Case DRAVOLIOComponentSurfaceRegion.Footer
                    Return DRAVOLIOSurfaceSlot.Footer
                Case DRAVOLIOComponentSurfaceRegion.Toolbar
                    Return DRAVOLIOSurfaceSlot.Toolbar
                Case DRAVOLIOComponentSurfaceRegion.Chrome
                    Return DRAVOLIOSurfaceSlot.Chrome
                Case DRAVOLIOComponentSurfaceRegion.Overlay
                    Return DRAVOLIOSurfaceSlot.Overlay
                Case DRAVOLIOComponentSurfaceRegion.Floating
                    Return DRAVOLIOSurfaceSlot.Floating
                Case DRAVOLIOComponentSurfaceRegion.Item
                    Return DRAVOLIOSurfaceSlot.Item
                Case DRAVOLIOComponentSurfaceRegion.SelectedItem
                    Return DRAVOLIOSurfaceSlot.SelectedItem
                Case DRAVOLIOComponentSurfaceRegion.Viewport
                    Return DRAVOLIOSurfaceSlot.Viewport
                Case DRAVOLIOComponentSurfaceRegion.Badge
                    Return DRAVOLIOSurfaceSlot.Badge
                Case DRAVOLIOComponentSurfaceRegion.Separator
                    Return DRAVOLIOSurfaceSlot.Separator
                Case Else
                    Return DRAVOLIOSurfaceSlot.Root
            End Select
        End Function

        Private Shared Function ResolveRegionBinding(composition As DRAVOLIOComponentSurfaceMaterialComposition, region As DRAVOLIOComponentSurfaceRegion, fallbackMaterialKey As String) As DRAVOLIOComponentSurfaceMaterialBinding
            ' With no composition, the binding comes from InheritApplication(region), and
            ' fallbackMaterialKey is not used at all.
            If composition Is Nothing Then
                Return DRAVOLIOComponentSurfaceMaterialBinding.InheritApplication(region)
            End If

            ' With a composition, that object decides the key and the override flag for the
            ' region, with fallbackMaterialKey on offer to it.
            Return composition.Resolve(region, fallbackMaterialKey)
        End Function

        Private Shared Function TryDrawSlotSurface(canvas As SKCanvas,
                                                   ctx As JalriRexContext,
                                                   boundsPx As SKRect,
                                                   consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                   materialKey As String,
                                                   slot As DRAVOLIOSurfaceSlot,
                                                   dpi As Single,
                                                   cornerRadiusPx As Single,
                                                   opacity As Single,
                                                   role As DRAVOLIOSurfaceRole,
                                                   surfaceStrengthLevel As Integer,
                                                   borderStrengthLevel As Integer,
                                                   frameStrength As DRAVOLIOSurfaceFrameStrength,
                                                   Optional drawFrame As Boolean = True) As Boolean
            ' Fixes two extra arguments for every slot-path call: DRAVOLIOSurfaceRole.Unknown
            ' before the caller's role, and Level3 before the caller's frameStrength.
            ' hasExplicitMaterialOverride is not part of the slot path.
            Return DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawMaterialSlotSurfaceVisual(canvas, ctx, boundsPx, consumerKind, slot, materialKey, dpi, cornerRadiusPx, opacity, DRAVOLIOSurfaceRole.Unknown, role, surfaceStrengthLevel, borderStrengthLevel, DRAVOLIOSurfaceFrameStrength.Level3, frameStrength, drawFrame)
        End Function

        Private Shared Function TryDrawFrameFallback(canvas As SKCanvas,
                                                     ctx As JalriRexContext,
                                                     boundsPx As SKRect,
                                                     dpi As Single,
                                                     cornerRadiusPx As Single,
                                                     surfaceStrengthLevel As Integer,
                                                     borderStrengthLevel As Integer) As Boolean
            ' Unlike TryDrawAuthoredMaterialSurface, the fallback needs a theme context, because
            ' the frame colours come from the resolved theme profile.
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return False
            End If

            ' Each side must exceed 1 px, so hairline or collapsed rects paint nothing and report
            ' False.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                Return False
            End If

            ' A context that resolves to no profile gives False rather than a frame drawn without
            ' colours.
            Dim surfaceTheme = DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)
            If surfaceTheme Is Nothing Then
                Return False
            End If

            ' Both integer levels go through ToFrameStrength. With the toolbar defaults (surface
            ' 3, border 2), the painter receives Level3 and Level2.
            _frameFallbackPainter.Draw(canvas, boundsPx, cornerRadiusPx, dpi, surfaceTheme.Frame, ToFrameStrength(surfaceStrengthLevel), ToFrameStrength(borderStrengthLevel))
            Return True
        End Function

        Private Shared Function TryDrawRuntimeSurface(canvas As SKCanvas,
                                                      ctx As JalriRexContext,
                                                      boundsPx As SKRect,
                                                      consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                      materialKey As String,
                                                      dpi As Single,
                                                      cornerRadiusPx As Single,
                                                      opacity As Single,
                                                      role As DRAVOLIOSurfaceRole,
                                                      surfaceStrengthLevel As Integer,
                                                      borderStrengthLevel As Integer,
                                                      frameStrength As DRAVOLIOSurfaceFrameStrength,
                                                      hasExplicitMaterialOverride As Boolean,
                                                      Optional drawFrame As Boolean = True) As Boolean
            ' A direct pass-through. drawFrame stays True unless a caller sets it; only the
            ' action-chrome, input-field and selector bodies set it False.
            Return DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawRuntimeSurfaceVisual(canvas, ctx, boundsPx, consumerKind, materialKey, dpi, cornerRadiusPx, opacity, role, surfaceStrengthLevel, borderStrengthLevel, frameStrength, hasExplicitMaterialOverride, drawFrame)
        End Function
    End Class
End Namespace
