Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Rendering

Namespace ZenleNor.Rendering

    '#======================|M - RUNTIME - SURFACE VISUAL|====================
    ''' <summary>
    ''' Cửa phát runtime dùng chung cho các consumer surface vật lý, không chỉ CardShape.
    ''' Nó resolve vật liệu, vẽ body dựa trên bounds/size của consumer,
    ''' rồi vẽ lớp viền vật lý bằng FrameBorderPainter.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual
        ''' <summary>
        ''' Shared-only entry point over DRAVOLIOSurfaceTreatmentRuntimeMaterialBody; it adds the
        ''' frame layer.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Forwards to the material body with the argument unchanged, so the answer is always the
        ''' same as the body's own check; callers can ask here without calling the body class
        ''' themselves.
        ''' </summary>
        Friend Shared Function IsSurfaceVisualConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Return DRAVOLIOSurfaceTreatmentRuntimeMaterialBody.IsSurfaceVisualConsumer(consumerKind)
        End Function

        ''' <summary>
        ''' Also a plain forward to the material body, with no extra condition added at this layer.
        ''' </summary>
        Friend Shared Function IsLowRiskSurfaceVisualConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Return DRAVOLIOSurfaceTreatmentRuntimeMaterialBody.IsLowRiskSurfaceVisualConsumer(consumerKind)
        End Function

        ''' <summary>
        ''' Every argument is passed on explicitly, so callers who leave out the optional ones get
        ''' Level3 and an explicit override of True, not whatever defaults the body method declares.
        ''' </summary>
        Friend Shared Function ResolveRuntimeResolution(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                        requestedMaterialKey As String,
                                                        Optional requestedFrameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                        Optional hasExplicitMaterialOverride As Boolean = True) As DRAVOLIOSurfaceTreatmentResolution
            Return DRAVOLIOSurfaceTreatmentRuntimeMaterialBody.ResolveMaterialResolution(consumerKind,
                                                                                    requestedMaterialKey,
                                                                                    requestedFrameStrength,
                                                                                    hasExplicitMaterialOverride)
        End Function

        ''' <summary>
        ''' Returns only the key string, with the same defaults as ResolveRuntimeResolution.
        ''' TryDrawRuntimeSurfaceVisual does not call this; it hands the raw materialKey straight to
        ''' TryDrawMaterialBody.
        ''' </summary>
        Friend Shared Function ResolveRuntimeMaterialKey(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                         materialKey As String,
                                                         Optional requestedFrameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                         Optional hasExplicitMaterialOverride As Boolean = True) As String
            Return DRAVOLIOSurfaceTreatmentRuntimeMaterialBody.ResolveMaterialKey(consumerKind,
                                                                             materialKey,
                                                                             requestedFrameStrength,
                                                                             hasExplicitMaterialOverride)
        End Function

        ''' <summary>
        ''' The body is drawn first and the frame after it, so the border lies on top. If the body
        ''' fails, no frame is drawn and the result is False, even when drawFrame is True.
        ''' </summary>
        Friend Shared Function TryDrawRuntimeSurfaceVisual(canvas As SkiaSharp.SKCanvas,
                                                           ctx As ZenleNor.Theming.JalriRexContext,
                                                           boundsPx As SkiaSharp.SKRect,
                                                           consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                           materialKey As String,
                                                           dpi As Single,
                                                           Optional cornerRadiusPx As Single = 0.0F,
                                                           Optional opacity As Single = 1.0F,
                                                           Optional surfaceRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                                           Optional surfaceStrengthLevel As Integer = 4,
                                                           Optional borderStrengthLevel As Integer = 4,
                                                           Optional requestedFrameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                           Optional hasExplicitMaterialOverride As Boolean = True,
                                                           Optional drawFrame As Boolean = True) As Boolean
            ' A missing canvas or theme context fails before any body or frame work, so nothing is
            ' drawn and the caller gets False.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return False
            ' Rectangles one pixel or thinner in either direction are rejected, so a 1 x 40 strip
            ' returns False. An inverted rectangle, whose Right is left of its Left, has a
            ' negative Width and is rejected too.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return False

            ' The body gets the surface level and requested frame strength but not
            ' borderStrengthLevel or drawFrame. Those two only affect the frame drawn afterwards.
            If Not DRAVOLIOSurfaceTreatmentRuntimeMaterialBody.TryDrawMaterialBody(canvas,
                                                                              ctx,
                                                                              boundsPx,
                                                                              consumerKind,
                                                                              materialKey,
                                                                              dpi,
                                                                              cornerRadiusPx,
                                                                              opacity,
                                                                              surfaceRole,
                                                                              surfaceStrengthLevel,
                                                                              requestedFrameStrength,
                                                                              hasExplicitMaterialOverride) Then
                ' Returning here is what keeps a frame from being drawn around a body that was
                ' never painted.
                Return False
            End If

            ' With drawFrame False the call draws the body only and still returns True when the
            ' body succeeded.
            If drawFrame Then
                ' The frame receives dpi and cornerRadiusPx as passed in; the DPI and radius
                ' fallbacks applied inside TryDrawMaterialBody do not reach it.
                DrawRuntimeFrame(canvas,
                                 ctx,
                                 boundsPx,
                                 dpi,
                                 cornerRadiusPx,
                                 opacity,
                                 surfaceStrengthLevel,
                                 borderStrengthLevel)
            End If
            ' True reports only that the body was drawn. DrawRuntimeFrame is a Sub that returns
            ' silently, for example when no theme profile resolves, so a missing frame still gives
            ' True.
            Return True
        End Function

        ''' <summary>
        ''' A non-explicit key returns False before anything is drawn. The override flag is forced
        ''' to True.
        ''' </summary>
        Friend Shared Function TryDrawExplicitSurfaceVisual(canvas As SkiaSharp.SKCanvas,
                                                            ctx As ZenleNor.Theming.JalriRexContext,
                                                            boundsPx As SkiaSharp.SKRect,
                                                            consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                            materialKey As String,
                                                            dpi As Single,
                                                            Optional cornerRadiusPx As Single = 0.0F,
                                                            Optional opacity As Single = 1.0F,
                                                            Optional surfaceRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                                            Optional surfaceStrengthLevel As Integer = 4,
                                                            Optional borderStrengthLevel As Integer = 4,
                                                            Optional requestedFrameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                            Optional drawFrame As Boolean = True) As Boolean
            If Not DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.IsExplicitMaterial(materialKey) Then Return False
            ' No slot or route lookup happens on this path. The key reaches
            ' TryDrawRuntimeSurfaceVisual as given, with every other argument passed through
            ' unchanged.
            Return TryDrawRuntimeSurfaceVisual(canvas,
                                               ctx,
                                               boundsPx,
                                               consumerKind,
                                               materialKey,
                                               dpi,
                                               cornerRadiusPx,
                                               opacity,
                                               surfaceRole,
                                               surfaceStrengthLevel,
                                               borderStrengthLevel,
                                               requestedFrameStrength,
                                               True,
                                               drawFrame)
        End Function

        ''' <summary>
        ''' Order of steps: reject a non-explicit key, fill in the slot and role from the consumer
        ''' slot catalog, resolve a route, then draw with the route's key, role and frame strength.
        ''' If no route is found, the result is False and nothing is drawn.
        ''' </summary>
        Friend Shared Function TryDrawExplicitMaterialSlotSurfaceVisual(canvas As SkiaSharp.SKCanvas,
                                                                        ctx As ZenleNor.Theming.JalriRexContext,
                                                                        boundsPx As SkiaSharp.SKRect,
                                                                        consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                                        materialKey As String,
                                                                        dpi As Single,
                                                                        Optional slot As DRAVOLIOSurfaceSlot = DRAVOLIOSurfaceSlot.Unknown,
                                                                        Optional cornerRadiusPx As Single = 0.0F,
                                                                        Optional opacity As Single = 1.0F,
                                                                        Optional surfaceRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                                                        Optional surfaceStrengthLevel As Integer = 4,
                                                                        Optional borderStrengthLevel As Integer = 4,
                                                                        Optional requestedFrameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                                        Optional drawFrame As Boolean = True) As Boolean
            ' The key is checked before slot resolution, so a non-explicit key never reaches the
            ' slot catalog.
            If Not DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.IsExplicitMaterial(materialKey) Then Return False
            ' An Unknown slot is resolved from the consumer kind first; the role then depends on
            ' that resolved slot.
            Dim effectiveSlot As DRAVOLIOSurfaceSlot = DRAVOLIOSurfaceMaterialConsumerSlotCatalog.ResolveDefaultSlot(consumerKind, slot)
            ' The caller's surfaceRole goes into the catalog along with the resolved slot. The
            ' role used afterwards is whatever the catalog returns, which need not equal
            ' surfaceRole.
            Dim effectiveRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceMaterialConsumerSlotCatalog.ResolveDefaultRole(consumerKind,
                                                                                                            effectiveSlot,
                                                                                                            surfaceRole)
            ' requestedFrameStrength is only an input to the resolver. The strength actually drawn
            ' is route.FrameStrength, so the route can change what the caller asked for.
            Dim route As DRAVOLIOSurfaceMaterialSlotRoute =
                DRAVOLIOSurfaceMaterialSlotResolver.ResolveMaterialKey(consumerKind,
                                                                  materialKey,
                                                                  effectiveSlot,
                                                                  effectiveRole,
                                                                  requestedFrameStrength)
            ' When the resolver finds no route, the body is never attempted and the caller gets
            ' False.
            If route Is Nothing Then Return False

            ' Unlike TryDrawMaterialSlotSurfaceVisual, the surface and border levels come from the
            ' caller, not the route.
            Return TryDrawRuntimeSurfaceVisual(canvas,
                                               ctx,
                                               boundsPx,
                                               consumerKind,
                                               route.MaterialKey,
                                               dpi,
                                               cornerRadiusPx,
                                               opacity,
                                               route.Role,
                                               surfaceStrengthLevel,
                                               borderStrengthLevel,
                                               route.FrameStrength,
                                               True,
                                               drawFrame)
        End Function
        '#======================|M - RUNTIME - SURFACE VISUAL|====================

        '#======================|M - RUNTIME - MATERIAL SLOT VISUAL|====================
        Friend Shared Function TryDrawMaterialSlotSurfaceVisual(canvas As SkiaSharp.SKCanvas,
                                                                ctx As ZenleNor.Theming.JalriRexContext,
                                                                boundsPx As SkiaSharp.SKRect,
                                                                consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                                slot As DRAVOLIOSurfaceSlot,
                                                                materialKey As String,
                                                                dpi As Single,
                                                                Optional cornerRadiusPx As Single = 0.0F,
                                                                Optional opacity As Single = 1.0F,
                                                                Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                                                Optional surfaceRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                                                Optional surfaceStrengthLevel As Integer = -1,
                                                                Optional borderStrengthLevel As Integer = -1,
                                                                Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                                Optional requestedFrameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                                Optional drawFrame As Boolean = True) As Boolean
            ' Level3 counts as "not requested", so requestedFrameStrength overrides frameStrength
            ' only when it differs from Level3.
            Dim effectiveFrameStrength As DRAVOLIOSurfaceFrameStrength =
                ResolveEffectiveFrameStrength(frameStrength, requestedFrameStrength)
            ' A known surfaceRole wins over fallbackRole. For example, surfaceRole Unknown with a
            ' non-Unknown fallbackRole sends the fallback; if both are Unknown, Unknown reaches
            ' the resolver.
            Dim effectiveRole As DRAVOLIOSurfaceRole = If(surfaceRole = DRAVOLIOSurfaceRole.Unknown, fallbackRole, surfaceRole)
            ' The slot is used exactly as passed. Unlike the explicit-slot variant, there is no
            ' catalog default for an Unknown slot and no IsExplicitMaterial check before
            ' resolving.
            Dim route As DRAVOLIOSurfaceMaterialSlotRoute =
                DRAVOLIOSurfaceMaterialSlotResolver.ResolveMaterialKey(consumerKind,
                                                                  materialKey,
                                                                  slot,
                                                                  effectiveRole,
                                                                  effectiveFrameStrength)
            ' Without a route there is no key to draw, so this path ends with False before
            ' touching the canvas.
            If route Is Nothing Then Return False

            ' A negative level, such as the default -1, means "take it from the route". Zero and
            ' above are passed through and clamped later.
            Dim effectiveSurfaceStrengthLevel As Integer =
                If(surfaceStrengthLevel < 0, route.SurfaceStrengthLevel, surfaceStrengthLevel)
            ' The border level falls back to the numeric value of route.FrameStrength;
            ' ToFrameStrength later clamps it into 1..6.
            Dim effectiveBorderStrengthLevel As Integer =
                If(borderStrengthLevel < 0, CInt(route.FrameStrength), borderStrengthLevel)
            ' The key, role and frame strength drawn all come from the route; effectiveRole and
            ' effectiveFrameStrength only guide the lookup. A caller level of 0 is kept here and
            ' later becomes Level1 in the frame through ToFrameStrength.
            Return TryDrawRuntimeSurfaceVisual(canvas,
                                               ctx,
                                               boundsPx,
                                               consumerKind,
                                               route.MaterialKey,
                                               dpi,
                                               cornerRadiusPx,
                                               opacity,
                                               route.Role,
                                               effectiveSurfaceStrengthLevel,
                                               effectiveBorderStrengthLevel,
                                               route.FrameStrength,
                                               True,
                                               drawFrame)
        End Function

        ''' <summary>
        ''' The route comes from a profile id and a slot instead of a material key. The material
        ''' key, role, surface level and frame strength all come from the route, and there is no
        ''' explicit-material check on this path.
        ''' </summary>
        Friend Shared Function TryDrawProfileSlotSurfaceVisual(canvas As SkiaSharp.SKCanvas,
                                                               ctx As ZenleNor.Theming.JalriRexContext,
                                                               boundsPx As SkiaSharp.SKRect,
                                                               consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                               profileId As String,
                                                               slot As DRAVOLIOSurfaceSlot,
                                                               dpi As Single,
                                                               Optional cornerRadiusPx As Single = 0.0F,
                                                               Optional opacity As Single = 1.0F,
                                                               Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                                               Optional drawFrame As Boolean = True) As Boolean
            ' fallbackRole is the only role hint this variant offers; there is no separate
            ' surfaceRole parameter to take precedence over it.
            Dim route As DRAVOLIOSurfaceMaterialSlotRoute =
                DRAVOLIOSurfaceMaterialSlotResolver.ResolveProfileSlot(consumerKind,
                                                                  profileId,
                                                                  slot,
                                                                  fallbackRole)
            ' A profile id or slot that resolves to no route returns False without drawing.
            If route Is Nothing Then Return False

            ' Profile slots always draw the border at level 4; only the surface level comes from
            ' the route.
            Return TryDrawRuntimeSurfaceVisual(canvas,
                                               ctx,
                                               boundsPx,
                                               consumerKind,
                                               route.MaterialKey,
                                               dpi,
                                               cornerRadiusPx,
                                               opacity,
                                               route.Role,
                                               route.SurfaceStrengthLevel,
                                               4,
                                               route.FrameStrength,
                                               True,
                                               drawFrame)
        End Function
        '#======================|M - RUNTIME - MATERIAL SLOT VISUAL|====================

        '#======================|M - RUNTIME - SLOT STRENGTH HELPERS|====================
        Private Shared Function ResolveEffectiveFrameStrength(frameStrength As DRAVOLIOSurfaceFrameStrength,
                                                              requestedFrameStrength As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceFrameStrength
            ' Example: frameStrength = Level5 with requested = Level3 gives Level5; requested =
            ' Level1 gives Level1. An explicit request for Level3 cannot override frameStrength.
            If requestedFrameStrength <> DRAVOLIOSurfaceFrameStrength.Level3 Then Return requestedFrameStrength
            ' This is reached only when the request is Level3, so frameStrength is returned
            ' unchanged, whether or not it is itself Level3.
            Return frameStrength
        End Function
        '#======================|M - RUNTIME - SLOT STRENGTH HELPERS|====================

        Private Shared Sub DrawRuntimeFrame(canvas As SkiaSharp.SKCanvas,
                                            ctx As ZenleNor.Theming.JalriRexContext,
                                            boundsPx As SkiaSharp.SKRect,
                                            dpi As Single,
                                            cornerRadiusPx As Single,
                                            opacity As Single,
                                            surfaceStrengthLevel As Integer,
                                            borderStrengthLevel As Integer)
            ' Repeats the caller's checks so the frame cannot be drawn on a degenerate rectangle
            ' when this is called by itself.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Uses only the width and height test, without the IsEmpty check the public entry
            ' point also applies.
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            ' The profile is resolved again here, not shared with the body. Without a profile, no
            ' frame is drawn and nothing is reported.
            Dim profile As DRAVOLIOSurfaceThemeProfile = DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)
            If profile Is Nothing Then Return

            ' Both levels go through ToFrameStrength and opacity through Clamp01 before the
            ' factory sees them. For example, levels 4 and 9 with opacity 1.5 build the spec from
            ' Level4, Level6 and 1.0.
            Dim frameSpec As DRAVOLIOSurfaceFrameSpec =
                DRAVOLIOSurfaceFrameFactory.Build(profile.Frame, ToFrameStrength(surfaceStrengthLevel), ToFrameStrength(borderStrengthLevel), Clamp01(opacity))
            ' A painter is created and disposed on every call; none is kept between frames.
            Using framePainter As New DRAVOLIOSurfaceFrameBorderPainter()
                ' The border spec is scaled by dpi after it is built, so the frame factory works
                ' in unscaled units.
                framePainter.Draw(canvas, boundsPx, cornerRadiusPx, dpi, DRAVOLIOSurfaceFramePainter.ScaleBorderSpec(frameSpec.Border, dpi))
            End Using
        End Sub

        ''' <summary>
        ''' Out-of-range levels are clamped, not rejected: 0 gives Level1 and 9 gives Level6. The
        ''' value 5 reaches Level5 through Case Else.
        ''' </summary>
        Private Shared Function ToFrameStrength(value As Integer) As DRAVOLIOSurfaceFrameStrength
            ' A level below 1, such as a -1 passed straight to TryDrawRuntimeSurfaceVisual,
            ' becomes 1 and so Level1. TryDrawMaterialSlotSurfaceVisual replaces its own negative
            ' defaults before they get here.
            If value < 1 Then value = 1
            If value > 6 Then value = 6
            ' The mapping goes by number, not by the enum's underlying values, so this stays
            ' correct whatever integers the Level members hold.
            Select Case value
                Case 1 : Return DRAVOLIOSurfaceFrameStrength.Level1
                Case 2 : Return DRAVOLIOSurfaceFrameStrength.Level2
                Case 3 : Return DRAVOLIOSurfaceFrameStrength.Level3
                Case 4 : Return DRAVOLIOSurfaceFrameStrength.Level4
                Case 6 : Return DRAVOLIOSurfaceFrameStrength.Level6
                Case Else : Return DRAVOLIOSurfaceFrameStrength.Level5
            End Select
        End Function

        ''' <summary>
        ''' Same rules as the body's Clamp01: non-finite values give 1, the rest are clamped to
        ''' 0..1.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 1.0F
            ' For example, -0.2 gives 0 (the frame is fully transparent), 1.5 gives 1, and 0.4 is
            ' returned as it is.
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value
        End Function
    End Class
    '#======================|M - RUNTIME - SURFACE VISUAL|====================
End Namespace
