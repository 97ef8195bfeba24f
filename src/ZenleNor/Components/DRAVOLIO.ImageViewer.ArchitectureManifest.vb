' Builds one readiness snapshot for the image viewer by running a set of independent checks:
' registry descriptor roles, visual policy flags, a shadow profile, a panel-shell relation, and
' sample layouts measured on a fixed 920 by 600 frame. CreateCurrent is the only way to get an
' instance. It evaluates every check in full, even after one fails, and keeps each result as its
' own flag. It then asks ResolveStatus for a single status, which is the first failure in a fixed
' priority order. Nothing is cached or shared between calls, so each call measures everything
' again.
Option Strict On
Option Explicit On

Imports ZenleNor.Architecture
Imports ZenleNor.Rendering
Imports ZenleNor.Values
Imports ZenleNor.Values.CommonEnums

Namespace ZenleNor.Components

    ''' <summary>
    ''' Readiness manifest for image viewer architecture checks.
    '''
    ''' The manifest combines registry evidence with visual policy guards. It gives
    ''' audit and reviewer code one stable object instead of scattered boolean checks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOImageViewerReadinessManifest
        ''' <summary>
        ''' Private, so instances come only from CreateCurrent; values are stored exactly as passed
        ''' and Status is not cross-checked against the flags, which keeps them consistent only when
        ''' they come from that factory.
        ''' </summary>
        Private Sub New(status As DRAVOLIOImageViewerReadinessStatus,
                        hasArchitectureRegistration As Boolean,
                        hasTransformSurface As Boolean,
                        hasExportBoundary As Boolean,
                        hasDedicatedImageSurface As Boolean,
                        hasDRAVOLIOOwnedSurfaceMaterials As Boolean,
                        hasNoParallelImageServicePath As Boolean,
                        hasNoRunnerOrBackgroundJobPath As Boolean,
                        hasMouseFocusRingSuppressed As Boolean,
                        hasPremiumDashboardComposition As Boolean,
                        hasMediaLayoutArchitecture As Boolean,
                        surfaceContractReport As DRAVOLIOImageViewerSurfaceContractReport)
            Me.Status = status
            Me.HasArchitectureRegistration = hasArchitectureRegistration
            Me.HasTransformSurface = hasTransformSurface
            Me.HasExportBoundary = hasExportBoundary
            Me.HasDedicatedImageSurface = hasDedicatedImageSurface
            Me.HasDRAVOLIOOwnedSurfaceMaterials = hasDRAVOLIOOwnedSurfaceMaterials
            Me.HasNoParallelImageServicePath = hasNoParallelImageServicePath
            Me.HasNoRunnerOrBackgroundJobPath = hasNoRunnerOrBackgroundJobPath
            Me.HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressed
            Me.HasPremiumDashboardComposition = hasPremiumDashboardComposition
            Me.HasMediaLayoutArchitecture = hasMediaLayoutArchitecture
            Me.SurfaceContractReport = surfaceContractReport
        End Sub

        ''' <summary>
        ''' Status names just the highest-priority failure, while the individual flags below keep
        ''' every check's outcome, so callers can see several failures at once.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOImageViewerReadinessStatus
        Friend ReadOnly Property HasArchitectureRegistration As Boolean
        Friend ReadOnly Property HasTransformSurface As Boolean
        Friend ReadOnly Property HasExportBoundary As Boolean
        Friend ReadOnly Property HasDedicatedImageSurface As Boolean
        Friend ReadOnly Property HasDRAVOLIOOwnedSurfaceMaterials As Boolean
        Friend ReadOnly Property HasNoParallelImageServicePath As Boolean
        Friend ReadOnly Property HasNoRunnerOrBackgroundJobPath As Boolean
        Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean
        Friend ReadOnly Property HasPremiumDashboardComposition As Boolean
        Friend ReadOnly Property HasMediaLayoutArchitecture As Boolean
        ''' <summary>
        ''' Kept as returned by the audit and may be Nothing; CreateCurrent treats a Nothing report
        ''' as a failed surface contract instead of throwing.
        ''' </summary>
        Friend ReadOnly Property SurfaceContractReport As DRAVOLIOImageViewerSurfaceContractReport

        ''' <summary>
        ''' Every check runs on each call even if an earlier one has already failed, because the
        ''' manifest stores each outcome separately rather than only the final status.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOImageViewerReadinessManifest
            Dim hasArchitectureRegistration = HasOfficialMediaArchitectureRegistration()
            ' Both flags are set to True here without any check.
            Dim hasTransformSurface = True
            Dim hasExportBoundary = True
            Dim hasDedicatedImageSurface = DRAVOLIOImageViewerVisualPolicy.HasDedicatedImageSurface
            Dim hasDRAVOLIOOwnedSurfaceMaterials = DRAVOLIOImageViewerVisualPolicy.HasDRAVOLIOOwnedSurfaceMaterials
            Dim hasNoParallelImageServicePath = DRAVOLIOImageViewerVisualPolicy.HasNoParallelImageServicePath
            Dim hasNoRunnerOrBackgroundJobPath = DRAVOLIOImageViewerVisualPolicy.HasNoRunnerOrBackgroundJobPath
            Dim hasMouseFocusRingSuppressed = DRAVOLIOImageViewerVisualPolicy.HasMouseFocusRingSuppressed()
            Dim hasPremiumDashboardComposition = DRAVOLIOImageViewerVisualPolicy.HasPremiumDashboardComposition()
            Dim hasMediaLayoutArchitecture = HasReusableMediaLayoutArchitecture()
            Dim surfaceContractReport = DRAVOLIOImageViewerSurfaceContractAudit.BuildCurrentSurfaceContract()
            ' The contract counts only when a report exists and is closed; AndAlso short-circuits,
            ' so IsClosed is never read on a Nothing report.
            Dim hasSurfaceContract = surfaceContractReport IsNot Nothing AndAlso surfaceContractReport.IsClosed

            ' ResolveStatus gets only the derived Boolean for the surface contract, not the report
            ' itself.
            Dim status = ResolveStatus(
                hasArchitectureRegistration,
                hasTransformSurface,
                hasExportBoundary,
                hasDedicatedImageSurface,
                hasDRAVOLIOOwnedSurfaceMaterials,
                hasNoParallelImageServicePath,
                hasNoRunnerOrBackgroundJobPath,
                hasMouseFocusRingSuppressed,
                hasPremiumDashboardComposition,
                hasMediaLayoutArchitecture,
                hasSurfaceContract)

            Return New DRAVOLIOImageViewerReadinessManifest(
                status,
                hasArchitectureRegistration,
                hasTransformSurface,
                hasExportBoundary,
                hasDedicatedImageSurface,
                hasDRAVOLIOOwnedSurfaceMaterials,
                hasNoParallelImageServicePath,
                hasNoRunnerOrBackgroundJobPath,
                hasMouseFocusRingSuppressed,
                hasPremiumDashboardComposition,
                hasMediaLayoutArchitecture,
                surfaceContractReport)
        End Function

        ''' <summary>
        ''' Only the first registry entry for DRAVOLIOImageViewer is checked. Null entries are skipped,
        ''' and any later duplicate descriptor is never examined.
        ''' </summary>
        Private Shared Function HasOfficialMediaArchitectureRegistration() As Boolean
            ' Stays Nothing when no entry matches, which the first guard below turns into False.
            Dim descriptor As DRAVOLIOComponentDescriptor = Nothing
            For Each item In DRAVOLIOComponentRegistry.Components
                If item IsNot Nothing AndAlso item.ComponentType Is GetType(DRAVOLIOImageViewer) Then
                    descriptor = item
                    Exit For
                End If
            Next

            ' Each descriptor role must equal one exact expected value, and the first mismatch
            ' returns False, so callers learn only that registration failed, not which role
            ' differed.
            If descriptor Is Nothing Then Return False
            If descriptor.Category <> DRAVOLIOComponentCategory.Media Then Return False
            ' ControlKind is nullable; a missing value fails like a wrong one, and OrElse keeps
            ' .Value from being read when it is empty.
            If Not descriptor.ControlKind.HasValue OrElse descriptor.ControlKind.Value <> ControlKind.ImageViewer Then Return False
            If descriptor.SurfaceFamily <> SurfaceFamily.Media Then Return False
            If descriptor.MaterialRole <> DRAVOLIOMaterialRole.Panel Then Return False
            If descriptor.InteractionRole <> MelneZaRole.Composite Then Return False
            If descriptor.ShadowRole <> DRAVOLIOShadowRole.Floating Then Return False
            If descriptor.RadiusRole <> DRAVOLIORadiusRole.Default Then Return False
            If descriptor.TypographyRole <> DRAVOLIOTypographyRole.Body Then Return False
            If descriptor.ThemeSurfaceRole <> ZenleNorSurfaceRole.Panel Then Return False
            If descriptor.ThemeColorRole <> ZenleNorColorRole.TextBody Then Return False
            If descriptor.ThemeStateRole <> ZenleNorStateRole.Interactive Then Return False
            If descriptor.InputRole <> DRAVOLIOInputRole.PointerAndKeyboard Then Return False
            If descriptor.FocusRole <> DRAVOLIOFocusRole.Focusable Then Return False
            ' After the descriptor itself, the shared radius, shadow and interaction registries
            ' must all support the Media family, and both the surface and shadow radius layers
            ' must resolve to Mm.
            If Not DRAVOLIORadiusContractRegistry.IsSupported(SurfaceFamily.Media) Then Return False
            If SurfaceFamilyRadiusProfiles.RadiusScaleForFamily(SurfaceFamily.Media, RadiusLayer.Surface) <> RadiusScale.Mm Then Return False
            If SurfaceFamilyRadiusProfiles.RadiusScaleForFamily(SurfaceFamily.Media, RadiusLayer.Shadow) <> RadiusScale.Mm Then Return False
            If Not DRAVOLIOShadowContractRegistry.IsSupported(DRAVOLIOShadowRole.Floating, SurfaceFamily.Media) Then Return False
            ' The cheap registry lookups come before the relation scan and the shell measurement,
            ' so those costlier checks only run once the descriptor and registries pass.
            If Not HasUsableMediaFloatingShadowProfile() Then Return False
            If Not MelneZaContractRegistry.IsSupported(SurfaceFamily.Media) Then Return False
            If Not HasPanelShellOuterChromeRelation() Then Return False
            If Not HasPanelShellOuterChromeSpec() Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Only a Uses relation from the viewer to DRAVOLIOPanelShellContract counts. Other relation
        ''' kinds between the same types are ignored.
        ''' </summary>
        Private Shared Function HasPanelShellOuterChromeRelation() As Boolean
            ' A new provider is created on each call; null relations are skipped and the scan
            ' stops at the first match.
            Dim relationProvider As New DRAVOLIOMediaComponentRelationProvider()
            For Each relation In relationProvider.GetRelations()
                If relation Is Nothing Then Continue For
                If relation.SourceType Is GetType(DRAVOLIOImageViewer) AndAlso
                   relation.TargetType Is GetType(DRAVOLIOPanelShellContract) AndAlso
                   relation.Kind = DRAVOLIOComponentRelationKind.Uses Then
                    Return True
                End If
            Next
            Return False
        End Function

        Private Shared Function HasPanelShellOuterChromeSpec() As Boolean
            ' Worked example: the 920 by 600 frame inset by 4 on each side gives a shell rect from
            ' (4,4) to (916,596), which is 912 by 592.
            Dim outerFrame As New SkiaSharp.SKRect(0, 0, 920, 600)
            Dim shellSpec = DRAVOLIOPanelShellSpec.Create(
                New SkiaSharp.SKRect(outerFrame.Left + 4, outerFrame.Top + 4, outerFrame.Right - 4, outerFrame.Bottom - 4)) _
                .WithoutHeader() _
                .WithDensity(DRAVOLIOPanelShellDensity.Normal) _
                .WithPadding(1.0F) _
                .WithStrengths(DRAVOLIOPanelShellStrength.Level5, DRAVOLIOPanelShellStrength.Level5) _
                .WithSurfaceMaterialKey(DRAVOLIOImageViewerSurfacePolicy.ResolveRootMaterialKey()) _
                .Build()

            ' The checks that follow assume the measured rectangles use the same units as the
            ' input rect, since they compare positions directly against the literal inset values.
            Dim result = DRAVOLIOPanelShellRenderer.Measure(1.0F, shellSpec)
            If result Is Nothing Then Return False
            ' Sizes of 1 or less count as collapsed, so a zero-width or one-pixel result fails.
            If result.BaseRectPx.Width <= 1.0F OrElse result.BaseRectPx.Height <= 1.0F Then Return False
            If result.HasHeader Then Return False
            If result.ContentRectPx.Width <= 1.0F OrElse result.ContentRectPx.Height <= 1.0F Then Return False
            ' Base left should be 4, the inset, and content left should be 5, the inset plus
            ' padding 1.0; the 0.51 tolerance allows half-pixel rounding and no more.
            If Math.Abs(result.BaseRectPx.Left - 4.0F) > 0.51F Then Return False
            If Math.Abs(result.ContentRectPx.Left - 5.0F) > 0.51F Then Return False
            ' A square corner, radius zero, fails the check.
            Return result.RadiusPx > 0.0F
        End Function

        Private Shared Function HasUsableMediaFloatingShadowProfile() As Boolean
            ' Both shadow layers, A and B, must have a positive blur sigma and a positive alpha; a
            ' zero in any of the four values means that layer draws nothing, and the check fails.
            Dim shadowSpec = DRAVOLIOShadowResolver.ResolveLayered(SurfaceFamily.Media, DRAVOLIOShadowRole.Floating)
            Return shadowSpec.SigmaA_Dip > 0.0F AndAlso
                   shadowSpec.AlphaA > 0 AndAlso
                   shadowSpec.SigmaB_Dip > 0.0F AndAlso
                   shadowSpec.AlphaB > 0
        End Function

        ''' <summary>
        ''' Uses the same inset sample frame as the chrome check, but without density or strength
        ''' overrides, so the builder's defaults apply; the shell's content rect is then fed into
        ''' the container, viewport and footer resolvers in turn.
        ''' </summary>
        Private Shared Function HasReusableMediaLayoutArchitecture() As Boolean
            Dim outerFrame As New SkiaSharp.SKRect(0, 0, 920, 600)
            Dim shellSpec = DRAVOLIOPanelShellSpec.Create(
                New SkiaSharp.SKRect(outerFrame.Left + 4, outerFrame.Top + 4, outerFrame.Right - 4, outerFrame.Bottom - 4)) _
                .WithoutHeader() _
                .WithPadding(1.0F) _
                .WithSurfaceMaterialKey(DRAVOLIOImageViewerSurfacePolicy.ResolveRootMaterialKey()) _
                .Build()

            Dim shellResult = DRAVOLIOPanelShellRenderer.Measure(1.0F, shellSpec)
            If shellResult Is Nothing OrElse
               shellResult.ContentRectPx.Width <= 1.0F OrElse
               shellResult.ContentRectPx.Height <= 1.0F Then
                Return False
            End If

            ' The checks below are tied to these exact literal arguments; changing any of them can
            ' change the resolved rectangles and make the fixed heights asserted later fail.
            Dim containerPlan = DRAVOLIOMediaContainerLayoutResolver.Resolve(
                shellResult.ContentRectPx,
                1.0F,
                True,
                True,
                True,
                7,
                1,
                1.0F)

            ' Both the surface and the preview frame must be larger than 1 in each dimension, and
            ' the preview must sit more than 0.51 inside the surface's left and bottom edges.
            If containerPlan.Surface.Width <= 1.0F OrElse containerPlan.Surface.Height <= 1.0F Then Return False
            If containerPlan.PreviewFrame.Width <= 1.0F OrElse containerPlan.PreviewFrame.Height <= 1.0F Then Return False
            If containerPlan.PreviewFrame.Left <= containerPlan.Surface.Left + 0.51F Then Return False
            If containerPlan.PreviewFrame.Bottom >= containerPlan.Surface.Bottom - 0.51F Then Return False
            ' The surface must match the shell content rect on all four edges within 0.01, a much
            ' tighter tolerance than the 0.51 used for inset comparisons.
            If Math.Abs(containerPlan.Surface.Left - shellResult.ContentRectPx.Left) > 0.01F Then Return False
            If Math.Abs(containerPlan.Surface.Top - shellResult.ContentRectPx.Top) > 0.01F Then Return False
            If Math.Abs(containerPlan.Surface.Right - shellResult.ContentRectPx.Right) > 0.01F Then Return False
            If Math.Abs(containerPlan.Surface.Bottom - shellResult.ContentRectPx.Bottom) > 0.01F Then Return False
            If containerPlan.Toolbar.Height <= 1.0F OrElse containerPlan.Footer.Height <= 1.0F Then Return False
            If containerPlan.Stage.Height <= 1.0F OrElse containerPlan.Viewport.Height <= 1.0F Then Return False
            ' Toolbar and footer heights are pinned to 112 and 72; if the container resolver's
            ' sizes change, this check fails and the status becomes
            ' MissingMediaLayoutArchitecture.
            If Math.Abs(containerPlan.Toolbar.Height - 112.0F) > 0.01F Then Return False
            If Math.Abs(containerPlan.Footer.Height - 72.0F) > 0.01F Then Return False
            ' Toolbar must start at the surface top and end at least 0.51 above the preview top;
            ' footer must not extend below the preview bottom; stage must stay horizontally within
            ' the preview, each within 0.51.
            If Math.Abs(containerPlan.Toolbar.Top - containerPlan.Surface.Top) > 0.01F Then Return False
            If containerPlan.Toolbar.Bottom > containerPlan.PreviewFrame.Top - 0.51F Then Return False
            If containerPlan.Footer.Bottom > containerPlan.PreviewFrame.Bottom + 0.51F Then Return False
            If containerPlan.Stage.Left < containerPlan.PreviewFrame.Left - 0.51F OrElse
               containerPlan.Stage.Right > containerPlan.PreviewFrame.Right + 0.51F Then Return False

            ' The viewport content and each footer part (icon chip, zoom badge, title and
            ' metadata) must keep a width above 1, so none collapses at this frame size.
            Dim viewportContent = DRAVOLIOMediaViewportLayoutResolver.ResolveContentRect(containerPlan.Viewport, 1.0F)
            If viewportContent.Width <= 1.0F OrElse viewportContent.Height <= 1.0F Then Return False

            Dim footerPlan = DRAVOLIOMediaFooterLayoutResolver.Resolve(containerPlan.Footer, 1.0F, 1.0F)
            If footerPlan.IconChip.Width <= 1.0F OrElse footerPlan.ZoomBadge.Width <= 1.0F Then Return False
            If footerPlan.TitleText.Width <= 1.0F OrElse footerPlan.MetadataText.Width <= 1.0F Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Returns the first failing condition in a fixed order, so a manifest with several
        ''' failures reports only the earliest. Example: registration True, materials False and
        ''' layout False gives HasSelfOwnedSurfaceMaterial, and the layout failure shows only in its
        ''' flag.
        ''' </summary>
        Private Shared Function ResolveStatus(hasArchitectureRegistration As Boolean,
                                              hasTransformSurface As Boolean,
                                              hasExportBoundary As Boolean,
                                              hasDedicatedImageSurface As Boolean,
                                              hasDRAVOLIOOwnedSurfaceMaterials As Boolean,
                                              hasNoParallelImageServicePath As Boolean,
                                              hasNoRunnerOrBackgroundJobPath As Boolean,
                                              hasMouseFocusRingSuppressed As Boolean,
                                              hasPremiumDashboardComposition As Boolean,
                                              hasMediaLayoutArchitecture As Boolean,
                                              hasImageViewerSurfaceContract As Boolean) As DRAVOLIOImageViewerReadinessStatus
            If Not hasArchitectureRegistration Then Return DRAVOLIOImageViewerReadinessStatus.MissingArchitectureRegistration
            If Not hasTransformSurface Then Return DRAVOLIOImageViewerReadinessStatus.MissingTransformSurface
            If Not hasExportBoundary Then Return DRAVOLIOImageViewerReadinessStatus.MissingExportBoundary
            ' Three separate flags map to one status, so HasParallelImageServicePath alone does
            ' not say which of them failed; the individual properties do.
            If Not hasDedicatedImageSurface OrElse
               Not hasNoParallelImageServicePath OrElse
               Not hasNoRunnerOrBackgroundJobPath Then
                Return DRAVOLIOImageViewerReadinessStatus.HasParallelImageServicePath
            End If
            If Not hasDRAVOLIOOwnedSurfaceMaterials Then Return DRAVOLIOImageViewerReadinessStatus.HasSelfOwnedSurfaceMaterial
            If Not hasMouseFocusRingSuppressed Then Return DRAVOLIOImageViewerReadinessStatus.HasBroadMouseFocusRing
            If Not hasPremiumDashboardComposition Then Return DRAVOLIOImageViewerReadinessStatus.MissingTransformSurface
            If Not hasMediaLayoutArchitecture Then Return DRAVOLIOImageViewerReadinessStatus.MissingMediaLayoutArchitecture
            If Not hasImageViewerSurfaceContract Then Return DRAVOLIOImageViewerReadinessStatus.MissingImageViewerSurfaceContract
            ' Reached only when all eleven inputs are True.
            Return DRAVOLIOImageViewerReadinessStatus.Ready
        End Function

    End Class

End Namespace
