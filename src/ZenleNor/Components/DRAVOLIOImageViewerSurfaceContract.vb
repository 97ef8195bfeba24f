' Audits whether the image viewer's surface setup meets a fixed contract, and packages the result
' as an immutable report. BuildCurrentSurfaceContract runs every check in turn. It resolves the
' five region material keys from the default composition, checks them against registries and an
' expected map, measures a sample panel shell and a sample media layout, and inspects
' DRAVOLIOImageViewer and its assembly through reflection. DetermineStatus then reduces the twelve
' flags to a single status. The report stores the flags, the keys and a deduplicated evidence
' list, and IsClosed re-checks all of them. Neither class holds shared mutable state; every call
' builds its compositions and results afresh.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Reflection
Imports SkiaSharp
Imports ZenleNor.Rendering

Namespace ZenleNor.Components

    ''' <summary>
    ''' Immutable result of one audit run. Strings are trimmed on the way in, so callers can compare
    ''' keys without normalizing them again.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOImageViewerSurfaceContractReport
        ''' <summary>
        ''' Read-only wrapper over a deduplicated copy of the evidence passed in, so later changes
        ''' to the caller's sequence do not reach the report.
        ''' </summary>
        Private ReadOnly _evidence As IReadOnlyList(Of String)

        ''' <summary>
        ''' Stores each flag exactly as given; nothing here checks that the flags agree with
        ''' statusValue. A null or blank name becomes the default contract name, and null or blank
        ''' keys become empty strings.
        ''' </summary>
        Friend Sub New(nameValue As String,
                       statusValue As DRAVOLIOImageViewerSurfaceContractStatus,
                       hasSurfacePolicyValue As Boolean,
                       hasMediaSurfaceProfileValue As Boolean,
                       hasRegionBindingsValue As Boolean,
                       hasIndependentRegionMaterialsValue As Boolean,
                       hasExpectedDefaultMaterialMapValue As Boolean,
                       hasOfficialMaterialsValue As Boolean,
                       hasPanelShellRootProofValue As Boolean,
                       hasLayoutRegionProofValue As Boolean,
                       hasRenderRouteProofValue As Boolean,
                       hasNoLegacyMediaPainterPathValue As Boolean,
                       hasProfileSwitchProofValue As Boolean,
                       hasNoMediaShellLiteralInImageViewerValue As Boolean,
                       rootMaterialKeyValue As String,
                       toolbarMaterialKeyValue As String,
                       viewportMaterialKeyValue As String,
                       footerMaterialKeyValue As String,
                       overlayMaterialKeyValue As String,
                       evidenceValues As IEnumerable(Of String))
            Name = Normalize(nameValue, "DRAVOLIOImageViewer Surface Contract")
            Status = statusValue
            HasSurfacePolicy = hasSurfacePolicyValue
            HasMediaSurfaceProfile = hasMediaSurfaceProfileValue
            HasRegionBindings = hasRegionBindingsValue
            HasIndependentRegionMaterials = hasIndependentRegionMaterialsValue
            HasExpectedDefaultMaterialMap = hasExpectedDefaultMaterialMapValue
            HasOfficialMaterials = hasOfficialMaterialsValue
            HasPanelShellRootProof = hasPanelShellRootProofValue
            HasLayoutRegionProof = hasLayoutRegionProofValue
            HasRenderRouteProof = hasRenderRouteProofValue
            HasNoLegacyMediaPainterPath = hasNoLegacyMediaPainterPathValue
            HasProfileSwitchProof = hasProfileSwitchProofValue
            HasNoMediaShellLiteralInImageViewer = hasNoMediaShellLiteralInImageViewerValue
            RootMaterialKey = Normalize(rootMaterialKeyValue, String.Empty)
            ToolbarMaterialKey = Normalize(toolbarMaterialKeyValue, String.Empty)
            ViewportMaterialKey = Normalize(viewportMaterialKeyValue, String.Empty)
            FooterMaterialKey = Normalize(footerMaterialKeyValue, String.Empty)
            OverlayMaterialKey = Normalize(overlayMaterialKeyValue, String.Empty)
            ' NormalizeList drops blank entries and repeated entries while keeping first-seen
            ' order, so the Evidence list can be shorter than the sequence supplied.
            _evidence = New ReadOnlyCollection(Of String)(NormalizeList(evidenceValues))
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Status As DRAVOLIOImageViewerSurfaceContractStatus
        Friend ReadOnly Property HasSurfacePolicy As Boolean
        Friend ReadOnly Property HasMediaSurfaceProfile As Boolean
        Friend ReadOnly Property HasRegionBindings As Boolean
        Friend ReadOnly Property HasIndependentRegionMaterials As Boolean
        Friend ReadOnly Property HasExpectedDefaultMaterialMap As Boolean
        Friend ReadOnly Property HasOfficialMaterials As Boolean
        Friend ReadOnly Property HasPanelShellRootProof As Boolean
        Friend ReadOnly Property HasLayoutRegionProof As Boolean
        Friend ReadOnly Property HasRenderRouteProof As Boolean
        Friend ReadOnly Property HasNoLegacyMediaPainterPath As Boolean
        Friend ReadOnly Property HasProfileSwitchProof As Boolean
        Friend ReadOnly Property HasNoMediaShellLiteralInImageViewer As Boolean
        Friend ReadOnly Property RootMaterialKey As String
        Friend ReadOnly Property ToolbarMaterialKey As String
        Friend ReadOnly Property ViewportMaterialKey As String
        Friend ReadOnly Property FooterMaterialKey As String
        Friend ReadOnly Property OverlayMaterialKey As String

        Friend ReadOnly Property Evidence As IReadOnlyList(Of String)
            Get
                Return _evidence
            End Get
        End Property

        ''' <summary>
        ''' Requires both a Closed status and every flag to be true. The constructor accepts any
        ''' combination, so a report built by hand with Status Closed and one flag false still reads
        ''' as not closed.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return Status = DRAVOLIOImageViewerSurfaceContractStatus.Closed AndAlso
                       HasSurfacePolicy AndAlso
                       HasMediaSurfaceProfile AndAlso
                       HasRegionBindings AndAlso
                       HasIndependentRegionMaterials AndAlso
                       HasExpectedDefaultMaterialMap AndAlso
                       HasOfficialMaterials AndAlso
                       HasPanelShellRootProof AndAlso
                       HasLayoutRegionProof AndAlso
                       HasRenderRouteProof AndAlso
                       HasNoLegacyMediaPainterPath AndAlso
                       HasProfileSwitchProof AndAlso
                       HasNoMediaShellLiteralInImageViewer
            End Get
        End Property

        ''' <summary>
        ''' A null sequence yields an empty list. Entries are trimmed before the duplicate test,
        ''' which is case-sensitive, so " a" and "a" collapse into one entry but "A" and "a" both
        ''' stay. List.Contains makes the test quadratic, which is acceptable for the small lists
        ''' built here.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()
            If values Is Nothing Then Return result

            For Each value As String In values
                Dim text As String = Normalize(value, String.Empty)
                If text.Length > 0 AndAlso Not result.Contains(text) Then
                    result.Add(text)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' A null or whitespace-only value returns fallback; any other value comes back trimmed.
        ''' For example, ("  x ", "d") gives "x" and (Nothing, "d") gives "d".
        ''' </summary>
        Private Shared Function Normalize(value As String,
                                          fallback As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then Return fallback
            Return text
        End Function
    End Class

    ''' <summary>
    ''' Static-only holder; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOImageViewerSurfaceContractAudit
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every check runs even when an earlier one fails, so the report carries all twelve flags
        ''' and not just the first failure. The default composition is built once and shared by the
        ''' key lookups and the binding checks, while the profile-switch check builds its own
        ''' composition.
        ''' </summary>
        Friend Shared Function BuildCurrentSurfaceContract() As DRAVOLIOImageViewerSurfaceContractReport
            ' Counts the policy as present when its type is not public, for example when it is
            ' declared Friend.
            Dim hasSurfacePolicy As Boolean = GetType(DRAVOLIOImageViewerSurfacePolicy).IsNotPublic
            ' Only tests that the media-surface profile id resolves to something; its contents are
            ' not inspected here.
            Dim hasMediaSurfaceProfile As Boolean = DRAVOLIOSurfaceMaterialSlotProfileRegistry.Resolve("surface.material-profile.media-surface") IsNot Nothing
            Dim composition As DRAVOLIOComponentSurfaceMaterialComposition = DRAVOLIOImageViewerSurfacePolicy.CreateComposition()

            ' Each region is resolved with the policy's own fallback key for that region. A region
            ' can therefore report a key even when no authored binding exists for it.
            Dim rootKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Root)
            Dim toolbarKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Toolbar)
            Dim viewportKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Viewport)
            Dim footerKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Footer)
            Dim overlayKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Overlay)

            ' Stricter than the key lookups above: every region must resolve to a binding that is
            ' marked IsAuthored and has a non-blank key. This flag can be False while all five
            ' keys are filled in.
            Dim hasRegionBindings As Boolean = HasAuthoredBinding(composition, DRAVOLIOComponentSurfaceRegion.Root) AndAlso
                                               HasAuthoredBinding(composition, DRAVOLIOComponentSurfaceRegion.Toolbar) AndAlso
                                               HasAuthoredBinding(composition, DRAVOLIOComponentSurfaceRegion.Viewport) AndAlso
                                               HasAuthoredBinding(composition, DRAVOLIOComponentSurfaceRegion.Footer) AndAlso
                                               HasAuthoredBinding(composition, DRAVOLIOComponentSurfaceRegion.Overlay)

            Dim hasIndependentMaterials As Boolean = HasIndependentMaterialDistribution(rootKey, toolbarKey, viewportKey, footerKey, overlayKey)
            ' Exact match against one fixed key per region. Any change to the policy's default
            ' keys turns this flag false until the strings in CheckExpectedDefaultMaterialMap are
            ' updated to match.
            Dim hasExpectedDefaultMaterialMap As Boolean = CheckExpectedDefaultMaterialMap(rootKey, toolbarKey, viewportKey, footerKey, overlayKey)
            Dim hasOfficialMaterials As Boolean = HasOfficialMaterial(rootKey) AndAlso
                                                  HasOfficialMaterial(toolbarKey) AndAlso
                                                  HasOfficialMaterial(viewportKey) AndAlso
                                                  HasOfficialMaterial(footerKey) AndAlso
                                                  HasOfficialMaterial(overlayKey)
            ' Receives the already-resolved root key, so a blank or unregistered root key fails
            ' here as well as in hasOfficialMaterials.
            Dim hasPanelShellRootProof As Boolean = CheckPanelShellRootProof(rootKey)
            Dim hasLayoutRegionProof As Boolean = CheckLayoutRegionProof()
            Dim hasRenderRouteProof As Boolean = CheckRenderRouteProof()
            Dim hasNoLegacyMediaPainterPath As Boolean = CheckNoLegacyMediaPainterPath()
            ' Compares the alternate profile against the default keys resolved above, so it must
            ' run after those lookups.
            Dim hasProfileSwitchProof As Boolean = CheckProfileSwitchProof(rootKey, toolbarKey, viewportKey, footerKey, overlayKey)
            Dim hasNoMediaShellLiteralInImageViewer As Boolean = CheckNoMediaShellLiteralInImageViewer()
            Dim status As DRAVOLIOImageViewerSurfaceContractStatus = DetermineStatus(
                hasSurfacePolicy,
                hasMediaSurfaceProfile,
                hasRegionBindings,
                hasIndependentMaterials,
                hasExpectedDefaultMaterialMap,
                hasOfficialMaterials,
                hasPanelShellRootProof,
                hasLayoutRegionProof,
                hasRenderRouteProof,
                hasNoLegacyMediaPainterPath,
                hasProfileSwitchProof,
                hasNoMediaShellLiteralInImageViewer)

            Return New DRAVOLIOImageViewerSurfaceContractReport(
                "DRAVOLIOImageViewer Surface Contract",
                status,
                hasSurfacePolicy,
                hasMediaSurfaceProfile,
                hasRegionBindings,
                hasIndependentMaterials,
                hasExpectedDefaultMaterialMap,
                hasOfficialMaterials,
                hasPanelShellRootProof,
                hasLayoutRegionProof,
                hasRenderRouteProof,
                hasNoLegacyMediaPainterPath,
                hasProfileSwitchProof,
                hasNoMediaShellLiteralInImageViewer,
                rootKey,
                toolbarKey,
                viewportKey,
                footerKey,
                overlayKey,
                Evidence(rootKey, toolbarKey, viewportKey, footerKey, overlayKey))
        End Function

        ''' <summary>
        ''' Returns the status for the first failing check in a fixed order, so only one failure is
        ''' named. For example, if both the region bindings and the official materials fail, the
        ''' result is MissingRegionBindings. Reordering these lines changes which status callers see
        ''' when several checks fail.
        ''' </summary>
        Private Shared Function DetermineStatus(hasSurfacePolicy As Boolean,
                                               hasMediaSurfaceProfile As Boolean,
                                               hasRegionBindings As Boolean,
                                               hasIndependentRegionMaterials As Boolean,
                                               hasExpectedDefaultMaterialMap As Boolean,
                                               hasOfficialMaterials As Boolean,
                                               hasPanelShellRootProof As Boolean,
                                               hasLayoutRegionProof As Boolean,
                                               hasRenderRouteProof As Boolean,
                                               hasNoLegacyMediaPainterPath As Boolean,
                                               hasProfileSwitchProof As Boolean,
                                               hasNoMediaShellLiteralInImageViewer As Boolean) As DRAVOLIOImageViewerSurfaceContractStatus
            If Not hasSurfacePolicy Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingSurfacePolicy
            If Not hasMediaSurfaceProfile Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingMediaSurfaceProfile
            If Not hasRegionBindings Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingRegionBindings
            If Not hasIndependentRegionMaterials Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingIndependentRegionMaterials
            If Not hasExpectedDefaultMaterialMap Then Return DRAVOLIOImageViewerSurfaceContractStatus.UnexpectedDefaultMaterialMap
            If Not hasOfficialMaterials Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingOfficialMaterials
            If Not hasPanelShellRootProof Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingPanelShellRootProof
            If Not hasLayoutRegionProof Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingLayoutRegionProof
            If Not hasRenderRouteProof Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingRenderRouteProof
            If Not hasNoLegacyMediaPainterPath Then Return DRAVOLIOImageViewerSurfaceContractStatus.LegacyMediaPainterPathPresent
            If Not hasProfileSwitchProof Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingProfileSwitchProof
            If Not hasNoMediaShellLiteralInImageViewer Then Return DRAVOLIOImageViewerSurfaceContractStatus.MediaShellLiteralPresent
            Return DRAVOLIOImageViewerSurfaceContractStatus.Closed
        End Function

        ''' <summary>
        ''' A null composition or a null binding yields an empty string, never Nothing. The
        ''' downstream checks treat that empty key as missing.
        ''' </summary>
        Private Shared Function ResolveMaterialKey(composition As DRAVOLIOComponentSurfaceMaterialComposition,
                                                  region As DRAVOLIOComponentSurfaceRegion) As String
            If composition Is Nothing Then Return String.Empty
            Dim binding As DRAVOLIOComponentSurfaceMaterialBinding = composition.Resolve(region, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(region))
            If binding Is Nothing Then Return String.Empty
            Return Normalize(binding.MaterialKey)
        End Function

        ''' <summary>
        ''' Resolves the same way as ResolveMaterialKey but also requires binding.IsAuthored and a
        ''' non-blank key; a null composition counts as not bound.
        ''' </summary>
        Private Shared Function HasAuthoredBinding(composition As DRAVOLIOComponentSurfaceMaterialComposition,
                                                  region As DRAVOLIOComponentSurfaceRegion) As Boolean
            If composition Is Nothing Then Return False
            Dim binding As DRAVOLIOComponentSurfaceMaterialBinding = composition.Resolve(region, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(region))
            Return binding IsNot Nothing AndAlso binding.IsAuthored AndAlso Normalize(binding.MaterialKey).Length > 0
        End Function

        ''' <summary>
        ''' Blank keys are rejected before the registry is queried, so Contains is only ever called
        ''' with a trimmed, non-empty key.
        ''' </summary>
        Private Shared Function HasOfficialMaterial(materialKey As String) As Boolean
            Dim key As String = Normalize(materialKey)
            Return key.Length > 0 AndAlso DRAVOLIOSurfaceMaterialRegistry.Contains(key)
        End Function

        ''' <summary>
        ''' Checks only some pairs, not full uniqueness. Root must differ from toolbar, viewport and
        ''' footer, and footer must differ from viewport; overlay is only required to be non-blank.
        ''' Toolbar may equal viewport only when viewport is media-command-rail. For the default map
        ''' (platform-default, media-command-rail, frosted-glass, media-footer-chrome,
        ''' media-toolbar-glass) every compared pair differs, so the result is True.
        ''' </summary>
        Private Shared Function HasIndependentMaterialDistribution(rootKey As String,
                                                                  toolbarKey As String,
                                                                  viewportKey As String,
                                                                  footerKey As String,
                                                                  overlayKey As String) As Boolean
            ' Any blank key fails at once; without this, two blank keys would pass the Same tests
            ' below as an unequal-looking pair.
            If Normalize(rootKey).Length = 0 OrElse
               Normalize(toolbarKey).Length = 0 OrElse
               Normalize(viewportKey).Length = 0 OrElse
               Normalize(footerKey).Length = 0 OrElse
               Normalize(overlayKey).Length = 0 Then
                Return False
            End If

            If Same(rootKey, toolbarKey) Then Return False
            If Same(rootKey, viewportKey) Then Return False
            If Same(rootKey, footerKey) Then Return False
            ' The one allowed overlap. Toolbar and viewport both set to media-command-rail pass,
            ' while both set to frosted-glass return False.
            If Same(toolbarKey, viewportKey) AndAlso Not Same(viewportKey, "surface.material.media-command-rail") Then
                Return False
            End If
            If Same(footerKey, viewportKey) Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Comparison is ordinal after trimming, so a key that differs only in case or in an
        ''' internal character fails.
        ''' </summary>
        Private Shared Function CheckExpectedDefaultMaterialMap(rootKey As String,
                                                               toolbarKey As String,
                                                               viewportKey As String,
                                                               footerKey As String,
                                                               overlayKey As String) As Boolean
            Return Same(rootKey, "surface.material.platform-default") AndAlso
                   Same(toolbarKey, "surface.material.media-command-rail") AndAlso
                   Same(viewportKey, "surface.material.frosted-glass") AndAlso
                   Same(footerKey, "surface.material.media-footer-chrome") AndAlso
                   Same(overlayKey, "surface.material.media-toolbar-glass")
        End Function

        ''' <summary>
        ''' Builds a 920 by 600 sample shell whose base rect is inset 4 px on every side, giving (4,
        ''' 4, 916, 596), with no header, 1 px padding and the root material. It then measures the
        ''' shell at scale 1.
        ''' </summary>
        Private Shared Function CheckPanelShellRootProof(rootMaterialKey As String) As Boolean
            If Not HasOfficialMaterial(rootMaterialKey) Then Return False

            Dim rect As SKRect = New SKRect(0F, 0F, 920F, 600F)
            Dim spec As DRAVOLIOPanelShellSpec = DRAVOLIOPanelShellSpec.Create(
                New SKRect(4F, 4F, rect.Right - 4F, rect.Bottom - 4F)
            ).WithoutHeader().WithDensity(DRAVOLIOPanelShellDensity.Normal).WithPadding(1F).WithStrengths(DRAVOLIOPanelShellStrength.Level5, DRAVOLIOPanelShellStrength.Level5).WithSurfaceMaterialKey(rootMaterialKey).Build()
            Dim shell As DRAVOLIOPanelShellResult = DRAVOLIOPanelShellRenderer.Measure(1F, spec)

            ' Each positional test allows up to 0.51 px of difference. Base left must be near 4,
            ' the inset, and content left near 5, which is the inset plus the 1 px padding. Both
            ' rects must be wider and taller than 1 px, and the measured radius must be positive.
            If shell Is Nothing Then Return False
            If shell.HasHeader Then Return False
            If shell.BaseRectPx.Width <= 1F OrElse shell.BaseRectPx.Height <= 1F Then Return False
            If shell.ContentRectPx.Width <= 1F OrElse shell.ContentRectPx.Height <= 1F Then Return False
            If Math.Abs(shell.BaseRectPx.Left - 4F) > 0.51F Then Return False
            If Math.Abs(shell.ContentRectPx.Left - 5F) > 0.51F Then Return False
            Return shell.RadiusPx > 0F
        End Function

        ''' <summary>
        ''' Resolves a layout for a fixed 872 by 552 rect at (24, 24) with fixed arguments, then
        ''' checks the regions' sizes and nesting rather than exact coordinates.
        ''' </summary>
        Private Shared Function CheckLayoutRegionProof() As Boolean
            Dim layout As DRAVOLIOMediaContainerLayoutPlan = DRAVOLIOMediaContainerLayoutResolver.Resolve(
                New SKRect(24F, 24F, 896F, 576F),
                1F,
                True,
                True,
                True,
                7,
                1,
                1F)

            ' Every region checked must be larger than 1 px in both dimensions; a collapsed region
            ' fails the proof.
            If layout.Surface.Width <= 1F OrElse layout.Surface.Height <= 1F Then Return False
            If layout.PreviewFrame.Width <= 1F OrElse layout.PreviewFrame.Height <= 1F Then Return False
            ' Requires the preview frame to start more than 0.51 px right of the surface and to
            ' end more than 0.51 px above its bottom, that is, to be inset on those two sides.
            If layout.PreviewFrame.Left <= layout.Surface.Left + 0.51F Then Return False
            If layout.PreviewFrame.Bottom >= layout.Surface.Bottom - 0.51F Then Return False
            If layout.Toolbar.Width <= 1F OrElse layout.Toolbar.Height <= 1F Then Return False
            If layout.Stage.Width <= 1F OrElse layout.Stage.Height <= 1F Then Return False
            If layout.Viewport.Width <= 1F OrElse layout.Viewport.Height <= 1F Then Return False
            If layout.Footer.Width <= 1F OrElse layout.Footer.Height <= 1F Then Return False
            ' The toolbar must be docked. A floating toolbar fails even if its rect would pass the
            ' checks below.
            If layout.ToolbarFloating Then Return False
            ' The docked toolbar must sit at the surface top and end above the preview frame. The
            ' footer must start at or below the stage bottom and end within the preview frame,
            ' each within 0.51 px.
            If Math.Abs(layout.Toolbar.Top - layout.Surface.Top) > 0.51F Then Return False
            If layout.Toolbar.Bottom > layout.PreviewFrame.Top - 0.51F Then Return False
            If layout.Footer.Top < layout.Stage.Bottom - 0.51F Then Return False
            If layout.Footer.Bottom > layout.PreviewFrame.Bottom + 0.51F Then Return False
            ' The stage must lie horizontally inside the preview frame, and the viewport
            ' vertically inside the stage, each with the same 0.51 px tolerance.
            If layout.Stage.Left < layout.PreviewFrame.Left - 0.51F OrElse
               layout.Stage.Right > layout.PreviewFrame.Right + 0.51F Then
                Return False
            End If
            If layout.Viewport.Top < layout.Stage.Top - 0.51F OrElse
               layout.Viewport.Bottom > layout.Stage.Bottom + 0.51F Then
                Return False
            End If

            Return True
        End Function

        Private Shared Function CheckRenderRouteProof() As Boolean
            ' Each of these methods on DRAVOLIOImageViewer must take a composition parameter. Renaming
            ' one of them or dropping that parameter fails the whole proof.
            Return HasCompositionParameterRoute("DrawPreviewFrameSurface") AndAlso
                   HasCompositionParameterRoute("DrawToolbar") AndAlso
                   HasCompositionParameterRoute("DrawFloatingToolbarSurface") AndAlso
                   HasCompositionParameterRoute("DrawFooter") AndAlso
                   HasCompositionParameterRoute("DrawFooterRailSurface") AndAlso
                   HasCompositionParameterRoute("DrawMediaStageSurface")
        End Function

        ''' <summary>
        ''' Passes if any method, of any overload, with exactly this name has at least one parameter
        ''' whose type is exactly the composition type. Derived parameter types do not match the Is
        ''' test. Without DeclaredOnly, methods that reflection returns from base classes are
        ''' searched as well.
        ''' </summary>
        Private Shared Function HasCompositionParameterRoute(methodName As String) As Boolean
            Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
            Dim methods As MethodInfo() = GetType(DRAVOLIOImageViewer).GetMethods(flags)
            For Each method As MethodInfo In methods
                If String.Equals(method.Name, methodName, StringComparison.Ordinal) Then
                    Dim parameters As ParameterInfo() = method.GetParameters()
                    For Each parameter As ParameterInfo In parameters
                        If parameter.ParameterType Is GetType(DRAVOLIOComponentSurfaceMaterialComposition) Then
                            Return True
                        End If
                    Next
                End If
            Next
            ' Also reached when no method has the name at all, so a missing method and a method
            ' without the parameter look the same.
            Return False
        End Function

        ''' <summary>
        ''' Looks only in the viewer's own assembly, with exact, case-sensitive full names and no
        ''' exception when a type is missing. A type with one of these names in another assembly or
        ''' namespace is not detected.
        ''' </summary>
        Private Shared Function CheckNoLegacyMediaPainterPath() As Boolean
            Dim viewerAssembly As Assembly = GetType(DRAVOLIOImageViewer).Assembly
            Return viewerAssembly.GetType("ZenleNor.Components.DRAVOLIOMediaToolbarPainter", False, False) Is Nothing AndAlso
                   viewerAssembly.GetType("ZenleNor.Components.DRAVOLIOMediaFooterPainter", False, False) Is Nothing AndAlso
                   viewerAssembly.GetType("ZenleNor.Components.DRAVOLIOMediaChromePainter", False, False) Is Nothing AndAlso
                   viewerAssembly.GetType("ZenleNor.Components.DRAVOLIOMediaSurfacePainter", False, False) Is Nothing AndAlso
                   viewerAssembly.GetType("ZenleNor.Components.DRAVOLIOMediaViewportPainter", False, False) Is Nothing
        End Function

        ''' <summary>
        ''' Scans the methods that GetMethods returns, accessors included but not constructors, and
        ''' fails as soon as one method body refers to the literal.
        ''' </summary>
        Private Shared Function CheckNoMediaShellLiteralInImageViewer() As Boolean
            Dim literal As String = "surface.material.media-shell"
            ' DeclaredOnly limits the scan to methods written on DRAVOLIOImageViewer itself. Inherited
            ' base-class methods are not searched for the literal.
            Dim flags As BindingFlags = BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
            Dim methods As MethodInfo() = GetType(DRAVOLIOImageViewer).GetMethods(flags)
            For Each method As MethodInfo In methods
                If MethodContainsStringLiteral(method, literal) Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Works on raw method-body bytes. A method without a body, such as an abstract or external
        ''' one, or a body shorter than five bytes counts as not containing the literal.
        ''' </summary>
        Private Shared Function MethodContainsStringLiteral(method As MethodInfo,
                                                          literal As String) As Boolean
            If method Is Nothing Then Return False
            Dim body As Reflection.MethodBody = method.GetMethodBody()
            If body Is Nothing Then Return False
            Dim il As Byte() = body.GetILAsByteArray()
            If il Is Nothing OrElse il.Length < 5 Then Return False

            ' Stops at Length - 5 so that the four bytes after position i always exist for
            ' BitConverter.ToInt32.
            For i As Integer = 0 To il.Length - 5
                ' Every byte equal to &H72 is treated as followed by a four-byte string token.
                ' That byte can also appear inside another instruction's operand, so the resolved
                ' token can be invalid.
                If il(i) = &H72 Then
                    Dim token As Integer = BitConverter.ToInt32(il, i + 1)
                    ' The resolve failures from such false matches are swallowed, and the scan
                    ' simply moves on to the next byte.
                    Try
                        If String.Equals(method.Module.ResolveString(token), literal, StringComparison.Ordinal) Then
                            Return True
                        End If
                    Catch ex As ArgumentException
                    Catch ex As InvalidOperationException
                    End Try
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Builds a separate composition from the graphite-chrome profile and resolves its five
        ''' keys with the same fallback rules as the default.
        ''' </summary>
        Private Shared Function CheckProfileSwitchProof(defaultRootKey As String,
                                                       defaultToolbarKey As String,
                                                       defaultViewportKey As String,
                                                       defaultFooterKey As String,
                                                       defaultOverlayKey As String) As Boolean
            Dim graphiteComposition As DRAVOLIOComponentSurfaceMaterialComposition = _
                DRAVOLIOImageViewerSurfacePolicy.CreateComposition("surface.material-profile.graphite-chrome")
            Dim rootKey As String = ResolveMaterialKey(graphiteComposition, DRAVOLIOComponentSurfaceRegion.Root)
            Dim toolbarKey As String = ResolveMaterialKey(graphiteComposition, DRAVOLIOComponentSurfaceRegion.Toolbar)
            Dim viewportKey As String = ResolveMaterialKey(graphiteComposition, DRAVOLIOComponentSurfaceRegion.Viewport)
            Dim footerKey As String = ResolveMaterialKey(graphiteComposition, DRAVOLIOComponentSurfaceRegion.Footer)
            Dim overlayKey As String = ResolveMaterialKey(graphiteComposition, DRAVOLIOComponentSurfaceRegion.Overlay)

            ' All five alternate keys must be registered and must pass the same pairwise
            ' distinctness rules as the default map.
            If Not HasOfficialMaterial(rootKey) OrElse
               Not HasOfficialMaterial(toolbarKey) OrElse
               Not HasOfficialMaterial(viewportKey) OrElse
               Not HasOfficialMaterial(footerKey) OrElse
               Not HasOfficialMaterial(overlayKey) Then
                Return False
            End If

            If Not HasIndependentMaterialDistribution(rootKey, toolbarKey, viewportKey, footerKey, overlayKey) Then
                Return False
            End If

            ' True when at least one region differs from the default. For example, if graphite
            ' resolved exactly the same five keys as the default, this returns False even though
            ' both sets are valid.
            Return Not Same(defaultRootKey, rootKey) OrElse
                   Not Same(defaultToolbarKey, toolbarKey) OrElse
                   Not Same(defaultViewportKey, viewportKey) OrElse
                   Not Same(defaultFooterKey, footerKey) OrElse
                   Not Same(defaultOverlayKey, overlayKey)
        End Function

        ''' <summary>
        ''' The first five lines record the resolved keys, trimmed, with blank keys shown as an
        ''' empty string after the arrow. The remaining lines are fixed text, included whether or
        ''' not the matching checks passed.
        ''' </summary>
        Private Shared Function Evidence(rootKey As String,
                                        toolbarKey As String,
                                        viewportKey As String,
                                        footerKey As String,
                                        overlayKey As String) As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(
                New List(Of String) From {
                    "Root -> " & Normalize(rootKey),
                    "Toolbar -> " & Normalize(toolbarKey),
                    "Viewport -> " & Normalize(viewportKey),
                    "Footer -> " & Normalize(footerKey),
                    "Overlay -> " & Normalize(overlayKey),
                    "Expected default map -> PlatformDefault / MediaCommandRail / FrostedGlass / MediaFooterChrome / MediaToolbarGlass",
                    "PanelShell root material comes from DRAVOLIOImageViewerSurfacePolicy",
                    "Toolbar route carries DRAVOLIOComponentSurfaceMaterialComposition",
                    "Viewport/Stage route carries DRAVOLIOComponentSurfaceMaterialComposition",
                    "Footer route carries DRAVOLIOComponentSurfaceMaterialComposition",
                    "Legacy DRAVOLIOMediaToolbarPainter/DRAVOLIOMediaFooterPainter/DRAVOLIOMediaChromePainter/DRAVOLIOMediaSurfacePainter/DRAVOLIOMediaViewportPainter types are absent",
                    "DRAVOLIOImageViewer compiled methods contain no MediaShell string literal",
                    "Default profile id: surface.material-profile.media-surface",
                    "Alternate profile switch proof: surface.material-profile.graphite-chrome"
                }
            )
        End Function

        ''' <summary>
        ''' Trims and maps Nothing to an empty string; unlike the report's Normalize, it has no
        ''' fallback.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Ordinal and case-sensitive after trimming, so Nothing, "" and "  " are all equal to each
        ''' other, while "A" and "a" are not.
        ''' </summary>
        Private Shared Function Same(left As String,
                                    right As String) As Boolean
            Return String.Equals(Normalize(left), Normalize(right), StringComparison.Ordinal)
        End Function
    End Class
End Namespace
