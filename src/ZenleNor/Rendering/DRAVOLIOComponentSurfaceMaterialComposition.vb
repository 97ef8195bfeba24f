' Records, for each component surface region, whether it uses an authored material key or inherits
' the application material, and turns runtime consumer requests into a drawn material body. The
' composition keeps a dictionary of bindings, filled by the chainable InheritApplication and
' UseAuthoredMaterial calls and read by Resolve, which builds a binding from a caller-supplied
' fallback key when a region has none. Each binding re-validates its own region and key, so any
' key that is rejected becomes the "surface.material.platform-default" literal. The runtime body
' class resolves a key through the runtime switch and the treatment resolver, then fetches the
' material from the registry. It draws that material on a SkiaSharp canvas after sanitizing DPI,
' corner radius, opacity and strength level. The slot and profile draw methods first ask the slot
' resolver for a route, then share TryDrawMaterialBody.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Rendering

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Chuoi vat lieu be mat duy nhat cho component.
    ''' Component chi huong dan tung vung se dung AuthoredMaterial hay InheritApplication.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentSurfaceMaterialComposition
        ''' <summary>
        ''' Keys are normalized regions, so an undefined enum value and Root share one entry. A
        ''' later call for the same region replaces the earlier binding (last write wins). The
        ''' composition never stores Nothing here, but the readers still check for it.
        ''' </summary>
        Private ReadOnly _bindings As Dictionary(Of DRAVOLIOComponentSurfaceRegion, DRAVOLIOComponentSurfaceMaterialBinding)

        ''' <summary>
        ''' The constructor is private, so instances come only from Create and always start with an
        ''' empty dictionary.
        ''' </summary>
        Private Sub New()
            _bindings = New Dictionary(Of DRAVOLIOComponentSurfaceRegion, DRAVOLIOComponentSurfaceMaterialBinding)()
        End Sub

        ''' <summary>
        ''' Returns an empty composition, in which every region resolves through the fallback path
        ''' of Resolve until it is configured.
        ''' </summary>
        Friend Shared Function Create() As DRAVOLIOComponentSurfaceMaterialComposition
            Return New DRAVOLIOComponentSurfaceMaterialComposition()
        End Function

        ''' <summary>
        ''' Returns the same instance so calls can be chained, e.g.
        ''' Create().InheritApplication(a).UseAuthoredMaterial(b, key). Any binding already stored
        ''' for the region is overwritten, including an authored one.
        ''' </summary>
        Friend Function InheritApplication(region As DRAVOLIOComponentSurfaceRegion) As DRAVOLIOComponentSurfaceMaterialComposition
            Dim normalizedRegion As DRAVOLIOComponentSurfaceRegion = NormalizeRegion(region)
            _bindings(normalizedRegion) = DRAVOLIOComponentSurfaceMaterialBinding.InheritApplication(normalizedRegion)
            Return Me
        End Function

        ''' <summary>
        ''' An unusable key does not throw. The region is stored as InheritApplication instead,
        ''' which replaces any earlier authored binding, so HasAuthoredMaterial then reports False
        ''' for that region.
        ''' </summary>
        Friend Function UseAuthoredMaterial(region As DRAVOLIOComponentSurfaceRegion, materialKey As String) As DRAVOLIOComponentSurfaceMaterialComposition
            Dim normalizedRegion As DRAVOLIOComponentSurfaceRegion = NormalizeRegion(region)
            Dim normalizedMaterialKey As String = NormalizeAuthoredMaterialKey(materialKey)
            ' NormalizeAuthoredMaterialKey signals a rejected key with String.Empty, so this
            ' length test is the only rejection check needed here.
            If normalizedMaterialKey.Length = 0 Then
                _bindings(normalizedRegion) = DRAVOLIOComponentSurfaceMaterialBinding.InheritApplication(normalizedRegion)
            Else
                _bindings(normalizedRegion) = DRAVOLIOComponentSurfaceMaterialBinding.Authored(normalizedRegion, normalizedMaterialKey)
            End If
            Return Me
        End Function

        ''' <summary>
        ''' A stored binding always wins, and fallbackMaterialKey is ignored for a configured
        ''' region. The fallback binding is built fresh on each call and is not stored, so a later
        ''' HasAuthoredMaterial call does not see it.
        ''' </summary>
        Friend Function Resolve(region As DRAVOLIOComponentSurfaceRegion,
                                fallbackMaterialKey As String) As DRAVOLIOComponentSurfaceMaterialBinding
            Dim normalizedRegion As DRAVOLIOComponentSurfaceRegion = NormalizeRegion(region)
            Dim binding As DRAVOLIOComponentSurfaceMaterialBinding = Nothing
            ' The Nothing check guards the lookup even though the setters in this class never
            ' store Nothing.
            If _bindings.TryGetValue(normalizedRegion, binding) AndAlso binding IsNot Nothing Then
                Return binding
            End If

            Return ResolveFallbackBinding(normalizedRegion, fallbackMaterialKey)
        End Function

        ''' <summary>
        ''' Only stored bindings count. A region that Resolve would fill from a valid fallback key
        ''' still reports False here.
        ''' </summary>
        Friend Function HasAuthoredMaterial(region As DRAVOLIOComponentSurfaceRegion) As Boolean
            Dim binding As DRAVOLIOComponentSurfaceMaterialBinding = Nothing
            If _bindings.TryGetValue(NormalizeRegion(region), binding) AndAlso binding IsNot Nothing Then
                Return binding.IsAuthored
            End If
            Return False
        End Function

        ''' <summary>
        ''' Stops at the first authored binding. An empty composition, or one that holds only
        ''' InheritApplication bindings, returns False.
        ''' </summary>
        Friend Function HasAnyAuthoredMaterial() As Boolean
            For Each binding As DRAVOLIOComponentSurfaceMaterialBinding In _bindings.Values
                If binding IsNot Nothing AndAlso binding.IsAuthored Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Runs storage normalization first, then canonicalization, then the switchable-default
        ''' check, and only then the registry lookup. A switchable default key is refused even if
        ''' the registry contains it. Returns String.Empty instead of the platform-default literal
        ''' so the caller can choose an InheritApplication binding.
        ''' </summary>
        Private Shared Function NormalizeAuthoredMaterialKey(value As String) As String
            Dim canonicalKey As String = DRAVOLIOSurfaceMaterialRegistry.Canonicalize(
                DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value))
            If DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(canonicalKey) Then
                Return String.Empty
            End If
            If Not DRAVOLIOSurfaceMaterialRegistry.Contains(canonicalKey) Then
                Return String.Empty
            End If

            Return canonicalKey
        End Function

        ''' <summary>
        ''' Runs the same key pipeline as NormalizeAuthoredMaterialKey but returns a binding
        ''' directly. A Nothing, switchable or unregistered fallback key gives InheritApplication,
        ''' and a registered key gives an Authored binding for the region.
        ''' </summary>
        Private Shared Function ResolveFallbackBinding(region As DRAVOLIOComponentSurfaceRegion,
                                                       fallbackMaterialKey As String) As DRAVOLIOComponentSurfaceMaterialBinding
            Dim normalizedFallbackKey As String = DRAVOLIOSurfaceMaterialRegistry.Canonicalize(
                DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(fallbackMaterialKey))
            If DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(normalizedFallbackKey) OrElse
               Not DRAVOLIOSurfaceMaterialRegistry.Contains(normalizedFallbackKey) Then
                Return DRAVOLIOComponentSurfaceMaterialBinding.InheritApplication(region)
            End If

            Return DRAVOLIOComponentSurfaceMaterialBinding.Authored(region, normalizedFallbackKey)
        End Function

        ''' <summary>
        ''' Enum.IsDefined maps any integer cast to the enum that is not a declared member onto
        ''' Root. For example, CType(999, DRAVOLIOComponentSurfaceRegion) is stored and looked up as
        ''' Root.
        ''' </summary>
        Private Shared Function NormalizeRegion(value As DRAVOLIOComponentSurfaceRegion) As DRAVOLIOComponentSurfaceRegion
            If [Enum].IsDefined(GetType(DRAVOLIOComponentSurfaceRegion), value) Then
                Return value
            End If

            Return DRAVOLIOComponentSurfaceRegion.Root
        End Function

        '#======================|M - MATERIAL - FRIEND CLASS|====================
    End Class

    ''' <summary>
    ''' A binding has no setters. Its fields are assigned only in the constructor, so a binding does
    ''' not change after it is built.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentSurfaceMaterialBinding
        Private _Region As DRAVOLIOComponentSurfaceRegion
        Private _SourceKind As DRAVOLIOComponentSurfaceMaterialSourceKind
        Private _MaterialKey As String

        ''' <summary>
        ''' The region and key are normalized here, so every binding holds a defined region and
        ''' either a registry key or the platform-default literal. The source kind is stored as
        ''' given. An Authored binding whose key is rejected keeps the AuthoredMaterial kind while
        ''' its key becomes the platform-default literal. The composition avoids this case by
        ''' filtering keys before it calls Authored.
        ''' </summary>
        Friend Sub New(region As DRAVOLIOComponentSurfaceRegion,
                       sourceKind As DRAVOLIOComponentSurfaceMaterialSourceKind,
                       materialKey As String)
            _Region = NormalizeRegion(region)
            _SourceKind = sourceKind
            _MaterialKey = NormalizeMaterialKey(materialKey, sourceKind)
        End Sub

        Friend ReadOnly Property Region As DRAVOLIOComponentSurfaceRegion
            Get
                Return _Region
            End Get
        End Property

        Friend ReadOnly Property SourceKind As DRAVOLIOComponentSurfaceMaterialSourceKind
            Get
                Return _SourceKind
            End Get
        End Property

        Friend ReadOnly Property MaterialKey As String
            Get
                Return _MaterialKey
            End Get
        End Property

        ''' <summary>
        ''' Depends only on SourceKind, not on whether MaterialKey survived validation.
        ''' </summary>
        Friend ReadOnly Property IsAuthored As Boolean
            Get
                Return SourceKind = DRAVOLIOComponentSurfaceMaterialSourceKind.AuthoredMaterial
            End Get
        End Property

        ''' <summary>
        ''' Always returns the same value as IsAuthored.
        ''' </summary>
        Friend ReadOnly Property HasExplicitMaterialOverride As Boolean
            Get
                Return IsAuthored
            End Get
        End Property

        ''' <summary>
        ''' The key passed here is ignored anyway, because NormalizeMaterialKey returns the literal
        ''' for this kind without reading its value argument.
        ''' </summary>
        Friend Shared Function InheritApplication(region As DRAVOLIOComponentSurfaceRegion) As DRAVOLIOComponentSurfaceMaterialBinding
            Return New DRAVOLIOComponentSurfaceMaterialBinding(region,
                                                          DRAVOLIOComponentSurfaceMaterialSourceKind.InheritApplication,
                                                          "surface.material.platform-default")
        End Function

        Friend Shared Function Authored(region As DRAVOLIOComponentSurfaceRegion,
                                        materialKey As String) As DRAVOLIOComponentSurfaceMaterialBinding
            Return New DRAVOLIOComponentSurfaceMaterialBinding(region,
                                                          DRAVOLIOComponentSurfaceMaterialSourceKind.AuthoredMaterial,
                                                          materialKey)
        End Function

        Private Shared Function NormalizeRegion(value As DRAVOLIOComponentSurfaceRegion) As DRAVOLIOComponentSurfaceRegion
            If [Enum].IsDefined(GetType(DRAVOLIOComponentSurfaceRegion), value) Then
                Return value
            End If

            Return DRAVOLIOComponentSurfaceRegion.Root
        End Function

        ''' <summary>
        ''' For InheritApplication the value is never read. For Authored the key goes through
        ''' storage normalization and canonicalization, then the switchable-default and registry
        ''' checks. For example, an unregistered key gives "surface.material.platform-default".
        ''' </summary>
        Private Shared Function NormalizeMaterialKey(value As String,
                                                     sourceKind As DRAVOLIOComponentSurfaceMaterialSourceKind) As String
            If sourceKind = DRAVOLIOComponentSurfaceMaterialSourceKind.InheritApplication Then
                Return "surface.material.platform-default"
            End If

            Dim normalizedKey As String = DRAVOLIOSurfaceMaterialRegistry.Canonicalize(
                DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value))
            If DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(normalizedKey) Then
                Return "surface.material.platform-default"
            End If

            If Not DRAVOLIOSurfaceMaterialRegistry.Contains(normalizedKey) Then
                Return "surface.material.platform-default"
            End If

            Return normalizedKey
        End Function

    End Class

    '#======================|M - RUNTIME - MATERIAL BODY|====================
    ''' <summary>
    ''' Body này là lõi runtime dùng chung cho các consumer surface:
    ''' resolve materialKey runtime rồi vẽ body bằng vật liệu đã resolve từ registry.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeMaterialBody
        ''' <summary>
        ''' Only shared members exist, and the private constructor prevents instances.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function IsSurfaceVisualConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Return DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(consumerKind)
        End Function

        ''' <summary>
        ''' Not called anywhere in this class. It only exposes a catalog query to callers.
        ''' </summary>
        Friend Shared Function IsLowRiskSurfaceVisualConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Return DRAVOLIOSurfaceTreatmentConsumerCatalog.IsLowRiskRuntimeAlignedConsumer(consumerKind)
        End Function

        ''' <summary>
        ''' Non-visual consumers skip the runtime switch and get a default resolution directly. For
        ''' visual consumers the runtime switch picks a key, and only an explicit, non-switchable
        ''' key gets an override resolution. Every other case falls back to the default resolution
        ''' at the requested frame strength.
        ''' </summary>
        Friend Shared Function ResolveMaterialResolution(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                         requestedMaterialKey As String,
                                                         Optional requestedFrameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                         Optional hasExplicitMaterialOverride As Boolean = True) As DRAVOLIOSurfaceTreatmentResolution
            If Not IsSurfaceVisualConsumer(consumerKind) Then
                Return DRAVOLIOSurfaceTreatmentResolver.ResolveDefault(consumerKind, requestedFrameStrength)
            End If

            ' The slot is always Root here, even when the call comes from the slot or profile draw
            ' methods. Routing that depends on the slot happens earlier, in the slot resolver.
            Dim runtimeMaterialKey As String =
                DRAVOLIOSurfaceMaterialRuntimeSwitch.ResolveRuntimeMaterialKey(consumerKind,
                                                                          requestedMaterialKey,
                                                                          hasExplicitMaterialOverride,
                                                                          DRAVOLIOSurfaceSlot.Root)
            ' A key that is explicit but is a switchable default is treated like no override, so
            ' it takes the default resolution.
            If DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.IsExplicitMaterial(runtimeMaterialKey) AndAlso
               Not DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(runtimeMaterialKey) Then
                Return DRAVOLIOSurfaceTreatmentResolver.ResolveMaterialOverride(consumerKind,
                                                                           runtimeMaterialKey,
                                                                           requestedFrameStrength)
            End If
            Return DRAVOLIOSurfaceTreatmentResolver.ResolveDefault(consumerKind, requestedFrameStrength)
        End Function

        ''' <summary>
        ''' Produces a key in three stages. First, the resolver's key is accepted if the resolution
        ''' is compatible, is ready, or was resolved with a material fallback. Second, if that fails
        ''' and the request was an explicit non-switchable key, the platform-default literal is
        ''' returned. Otherwise, the raw result of the runtime switch is returned.
        ''' </summary>
        Friend Shared Function ResolveMaterialKey(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                  materialKey As String,
                                                  Optional requestedFrameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                  Optional hasExplicitMaterialOverride As Boolean = True) As String
            Dim resolution As DRAVOLIOSurfaceTreatmentResolution =
                ResolveMaterialResolution(consumerKind,
                                          materialKey,
                                          requestedFrameStrength,
                                          hasExplicitMaterialOverride)
            ' IsSurfaceVisualConsumer is checked again because ResolveMaterialResolution returns a
            ' default resolution for non-visual consumers. Without this check, that default
            ' resolution's key would be used.
            If resolution IsNot Nothing AndAlso IsSurfaceVisualConsumer(consumerKind) AndAlso
               (resolution.IsCompatibleForCurrentRuntime OrElse
                resolution.IsReadyForCurrentRuntimeConsumption OrElse
                resolution.CompatibilityStatus = DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedWithMaterialFallback) Then
                Return resolution.ResolvedMaterialKey
            End If

            ' Reached when the resolution was Nothing or was not accepted. An explicitly requested
            ' material that could not be used collapses to the platform-default literal instead of
            ' being passed on.
            If DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.IsExplicitMaterial(materialKey) AndAlso
               Not DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(materialKey) Then
                Return "surface.material.platform-default"
            End If

            ' For Nothing, implicit or switchable-default keys, the runtime switch alone decides
            ' the key, again with slot Root.
            Return DRAVOLIOSurfaceMaterialRuntimeSwitch.ResolveRuntimeMaterialKey(consumerKind,
                                                                             materialKey,
                                                                             hasExplicitMaterialOverride,
                                                                             DRAVOLIOSurfaceSlot.Root)
        End Function

        ''' <summary>
        ''' Returns False without drawing when the canvas or ctx is Nothing, when the bounds are too
        ''' small, or when no material resolves. True means material.Draw was called. The visual
        ''' state passed to the material is always Normal.
        ''' </summary>
        Friend Shared Function TryDrawMaterialBody(canvas As SkiaSharp.SKCanvas,
                                                   ctx As ZenleNor.Theming.JalriRexContext,
                                                   boundsPx As SkiaSharp.SKRect,
                                                   consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                   materialKey As String,
                                                   dpi As Single,
                                                   Optional cornerRadiusPx As Single = 0.0F,
                                                   Optional opacity As Single = 1.0F,
                                                   Optional surfaceRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                                   Optional surfaceStrengthLevel As Integer = 4,
                                                   Optional requestedFrameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                   Optional hasExplicitMaterialOverride As Boolean = True) As Boolean
            If canvas Is Nothing OrElse ctx Is Nothing Then Return False
            ' Either side must be larger than one pixel. For example, a 1 x 20 rectangle returns
            ' False.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return False

            Dim material As IMASSurfaceMaterial =
                ResolveRuntimeMaterial(consumerKind, materialKey, requestedFrameStrength, hasExplicitMaterialOverride)
            ' Non-visual consumers always stop here, because ResolveRuntimeMaterial returns
            ' Nothing for them before it reaches the registry.
            If material Is Nothing Then Return False

            ' The DPI falls back from the argument to ctx.Dpi and then to 1.0. For example, dpi =
            ' 0 with ctx.Dpi = NaN ends as 1.0, so the material never receives a zero, negative or
            ' non-finite DPI.
            Dim effectiveDpi As Single = dpi
            If effectiveDpi <= 0.0F OrElse Single.IsNaN(effectiveDpi) OrElse Single.IsInfinity(effectiveDpi) Then
                effectiveDpi = ctx.Dpi
            End If
            If effectiveDpi <= 0.0F OrElse Single.IsNaN(effectiveDpi) OrElse Single.IsInfinity(effectiveDpi) Then
                effectiveDpi = 1.0F
            End If

            ' A negative, NaN or infinite radius becomes 0 (square corners). The radius is not
            ' clamped to the size of the bounds.
            Dim effectiveRadius As Single = cornerRadiusPx
            If effectiveRadius < 0 OrElse Single.IsNaN(effectiveRadius) OrElse Single.IsInfinity(effectiveRadius) Then
                effectiveRadius = 0.0F
            End If

            ' The strength level is clamped to 1..6 (the default is 4). Opacity is clamped to
            ' 0..1, with NaN becoming 1. The role is derived from the consumer kind when the
            ' caller passes Unknown.
            Dim materialContext As New DRAVOLIOSurfaceMaterialContext(ctx,
                                                                 DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx),
                                                                 ClampLevel(surfaceStrengthLevel),
                                                                 effectiveDpi,
                                                                 boundsPx,
                                                                 effectiveRadius,
                                                                 Clamp01(opacity),
                                                                 DRAVOLIOSurfaceVisualState.Normal,
                                                                 ResolveRole(consumerKind, surfaceRole))
            material.Draw(canvas, materialContext)
            Return True
        End Function

        ''' <summary>
        ''' Rejects keys that are not explicit before any resolution, so an empty or implicit key
        ''' never reaches the runtime switch through this path. The override flag is always passed
        ''' as True.
        ''' </summary>
        Friend Shared Function TryDrawExplicitMaterialBody(canvas As SkiaSharp.SKCanvas,
                                                           ctx As ZenleNor.Theming.JalriRexContext,
                                                           boundsPx As SkiaSharp.SKRect,
                                                           consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                           materialKey As String,
                                                           dpi As Single,
                                                           Optional cornerRadiusPx As Single = 0.0F,
                                                           Optional opacity As Single = 1.0F,
                                                           Optional surfaceRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                                           Optional surfaceStrengthLevel As Integer = 4,
                                                           Optional requestedFrameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            If Not DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.IsExplicitMaterial(materialKey) Then Return False
            Return TryDrawMaterialBody(canvas,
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
                                       True)
        End Function

        ''' <summary>
        ''' The slot resolver's route supplies the key, role, strength level and frame strength, and
        ''' these replace the caller's values. fallbackRole and frameStrength reach only the
        ''' resolver. A Nothing route returns False without drawing.
        ''' </summary>
        Friend Shared Function TryDrawMaterialSlotBody(canvas As SkiaSharp.SKCanvas,
                                                       ctx As ZenleNor.Theming.JalriRexContext,
                                                       boundsPx As SkiaSharp.SKRect,
                                                       consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                       slot As DRAVOLIOSurfaceSlot,
                                                       materialKey As String,
                                                       dpi As Single,
                                                       Optional cornerRadiusPx As Single = 0.0F,
                                                       Optional opacity As Single = 1.0F,
                                                       Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                                       Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean
            ' The slot is consumed here. The later key resolution inside TryDrawMaterialBody
            ' always uses slot Root.
            Dim route As DRAVOLIOSurfaceMaterialSlotRoute =
                DRAVOLIOSurfaceMaterialSlotResolver.ResolveMaterialKey(consumerKind,
                                                                  materialKey,
                                                                  slot,
                                                                  fallbackRole,
                                                                  frameStrength)
            If route Is Nothing Then Return False

            Return TryDrawMaterialBody(canvas,
                                       ctx,
                                       boundsPx,
                                       consumerKind,
                                       route.MaterialKey,
                                       dpi,
                                       cornerRadiusPx,
                                       opacity,
                                       route.Role,
                                       route.SurfaceStrengthLevel,
                                       route.FrameStrength,
                                       True)
        End Function
        '#======================|M - RUNTIME - MATERIAL BODY|====================

        '#======================|M - RUNTIME - MATERIAL PROFILE BODY|====================
        Friend Shared Function TryDrawProfileSlotBody(canvas As SkiaSharp.SKCanvas,
                                                      ctx As ZenleNor.Theming.JalriRexContext,
                                                      boundsPx As SkiaSharp.SKRect,
                                                      consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                      profileId As String,
                                                      slot As DRAVOLIOSurfaceSlot,
                                                      dpi As Single,
                                                      Optional cornerRadiusPx As Single = 0.0F,
                                                      Optional opacity As Single = 1.0F,
                                                      Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown) As Boolean
            ' Works like TryDrawMaterialSlotBody but selects by profile id, with no frame strength
            ' argument, so the route alone supplies the frame strength. A Nothing route returns
            ' False.
            Dim route As DRAVOLIOSurfaceMaterialSlotRoute =
                DRAVOLIOSurfaceMaterialSlotResolver.ResolveProfileSlot(consumerKind,
                                                                  profileId,
                                                                  slot,
                                                                  fallbackRole)
            If route Is Nothing Then Return False

            Return TryDrawMaterialBody(canvas,
                                       ctx,
                                       boundsPx,
                                       consumerKind,
                                       route.MaterialKey,
                                       dpi,
                                       cornerRadiusPx,
                                       opacity,
                                       route.Role,
                                       route.SurfaceStrengthLevel,
                                       route.FrameStrength,
                                       True)
        End Function

        ''' <summary>
        ''' Checks that the consumer is visual, then resolves the key through ResolveMaterialKey,
        ''' then looks it up in the registry with Nothing as the second argument. A result of
        ''' Nothing makes TryDrawMaterialBody return False.
        ''' </summary>
        Private Shared Function ResolveRuntimeMaterial(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                       materialKey As String,
                                                       requestedFrameStrength As DRAVOLIOSurfaceFrameStrength,
                                                       hasExplicitMaterialOverride As Boolean) As IMASSurfaceMaterial
            If Not IsSurfaceVisualConsumer(consumerKind) Then Return Nothing
            Return DRAVOLIOSurfaceMaterialRegistry.Resolve(
                ResolveMaterialKey(consumerKind,
                                   materialKey,
                                   requestedFrameStrength,
                                   hasExplicitMaterialOverride),
                Nothing)
        End Function

        ''' <summary>
        ''' A role the caller supplies always wins. Otherwise the consumer kind is mapped, e.g.
        ''' TooltipSurface gives Popup and GroupBoxSurface gives PanelShell. Kinds not listed stay
        ''' Unknown.
        ''' </summary>
        Private Shared Function ResolveRole(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                            fallback As DRAVOLIOSurfaceRole) As DRAVOLIOSurfaceRole
            If fallback <> DRAVOLIOSurfaceRole.Unknown Then Return fallback

            Select Case consumerKind
                Case DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                    Return DRAVOLIOSurfaceRole.PanelShell
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface
                    Return DRAVOLIOSurfaceRole.ApplicationChrome
                Case DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface
                    Return DRAVOLIOSurfaceRole.Card
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface
                    Return DRAVOLIOSurfaceRole.Toast
                Case DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface
                    Return DRAVOLIOSurfaceRole.Popup
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
                    Return DRAVOLIOSurfaceRole.Control
                Case Else
                    Return DRAVOLIOSurfaceRole.Unknown
            End Select
        End Function

        ''' <summary>
        ''' Keeps the strength level within 1..6. For example, 0 becomes 1, 9 becomes 6 and 4 is
        ''' unchanged.
        ''' </summary>
        Private Shared Function ClampLevel(value As Integer) As Integer
            If value < 1 Then Return 1
            If value > 6 Then Return 6
            Return value
        End Function

        ''' <summary>
        ''' NaN or infinite opacity becomes 1.0 (fully opaque) rather than 0. Otherwise the value is
        ''' clamped, so -0.2 becomes 0 and 1.5 becomes 1.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 1.0F
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value
        End Function

        '#======================|M - RUNTIME - MATERIAL PROFILE BODY|====================
    End Class
End Namespace
