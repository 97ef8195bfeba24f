' Turns surface-treatment requests into immutable resolution records, then scores a fixed batch of
' them. The resolver takes a request, either from the request type's factory methods or passed in
' directly, and rejects consumers outside the current ownership list. It then looks the material
' up in the material catalog, falling back to the platform default, and picks either the requested
' frame or the material's recommended one. Status, readiness and notes all come from the same
' request flags. The builder runs eight resolutions and passes the array to the report, whose
' constructor counts statuses and materials once and exposes the results as read-only values.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Records a resolved VisualSurface material-frame-theme treatment plan.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentResolution
        ''' <summary>
        ''' Every string argument goes through Normalize, so the stored keys are trimmed and never
        ''' Nothing or blank. For example, a Nothing requested material key becomes "auto", and a
        ''' blank consumer name becomes the enum member's name. The Boolean arguments are stored as
        ''' given; this constructor does not check them against each other or against the status.
        ''' </summary>
        Friend Sub New(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind, consumerName As String, requestedMaterialKey As String, requestedFrameKey As String, resolvedMaterialKey As String, resolvedFrameKey As String, resolvedFrameStrength As DRAVOLIOSurfaceFrameStrength, themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode, compatibilityStatus As DRAVOLIOSurfaceTreatmentCompatibilityStatus, hasExplicitMaterialOverride As Boolean, hasExplicitFrameOverride As Boolean, usesRecommendedFrame As Boolean, usedMaterialFallback As Boolean, preservesDefaultVisualWhenNoOverride As Boolean, isReadyForCurrentRuntimeConsumption As Boolean, requiresCurrentVisualCaptureBeforeRuntimeUse As Boolean, notes As String)
            Me.ConsumerKind = consumerKind
            Me.ConsumerName = Normalize(consumerName, consumerKind.ToString())
            Me.RequestedMaterialKey = Normalize(requestedMaterialKey, "auto")
            Me.RequestedFrameKey = Normalize(requestedFrameKey, String.Empty)
            Me.ResolvedMaterialKey = Normalize(resolvedMaterialKey, "surface.material.platform-default")
            Me.ResolvedFrameKey = Normalize(resolvedFrameKey, "platform.default")
            Me.ResolvedFrameStrength = NormalizeStrength(resolvedFrameStrength)
            ' An enum compared with Nothing is compared with its zero value, so a zero mode
            ' argument is stored as ThemeBound.
            Me.ThemeInfluenceMode = If(themeInfluenceMode = Nothing, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound, themeInfluenceMode)
            Me.CompatibilityStatus = compatibilityStatus
            Me.HasExplicitMaterialOverride = hasExplicitMaterialOverride
            Me.HasExplicitFrameOverride = hasExplicitFrameOverride
            Me.UsesRecommendedFrame = usesRecommendedFrame
            Me.UsedMaterialFallback = usedMaterialFallback
            Me.PreservesDefaultVisualWhenNoOverride = preservesDefaultVisualWhenNoOverride
            Me.IsReadyForCurrentRuntimeConsumption = isReadyForCurrentRuntimeConsumption
            Me.RequiresCurrentVisualCaptureBeforeRuntimeUse = requiresCurrentVisualCaptureBeforeRuntimeUse
            Me.Notes = Normalize(notes, String.Empty)
        End Sub

        Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        Friend ReadOnly Property ConsumerName As String
        Friend ReadOnly Property RequestedMaterialKey As String
        Friend ReadOnly Property RequestedFrameKey As String
        Friend ReadOnly Property ResolvedMaterialKey As String
        Friend ReadOnly Property ResolvedFrameKey As String
        Friend ReadOnly Property ResolvedFrameStrength As DRAVOLIOSurfaceFrameStrength
        Friend ReadOnly Property ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode
        Friend ReadOnly Property CompatibilityStatus As DRAVOLIOSurfaceTreatmentCompatibilityStatus
        Friend ReadOnly Property HasExplicitMaterialOverride As Boolean
        Friend ReadOnly Property HasExplicitFrameOverride As Boolean
        Friend ReadOnly Property UsesRecommendedFrame As Boolean
        Friend ReadOnly Property UsedMaterialFallback As Boolean
        Friend ReadOnly Property PreservesDefaultVisualWhenNoOverride As Boolean
        Friend ReadOnly Property IsReadyForCurrentRuntimeConsumption As Boolean
        Friend ReadOnly Property RequiresCurrentVisualCaptureBeforeRuntimeUse As Boolean
        Friend ReadOnly Property Notes As String

        ''' <summary>
        ''' Only the two Resolved statuses that need no fallback and no migration count as
        ''' compatible. ResolvedWithMaterialFallback and ResolvedOverrideRequiresConsumerMigration
        ''' both give False here, as does any Blocked status.
        ''' </summary>
        Friend ReadOnly Property IsCompatibleForCurrentRuntime As Boolean
            Get
                Return CompatibilityStatus = DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedDefaultPreservesCurrentVisual OrElse
                       CompatibilityStatus = DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedOverrideReady
            End Get
        End Property

        ''' <summary>
        ''' Trims the value and returns the fallback when nothing is left. For example, "  key  "
        ''' gives "key", while Nothing, "" or "   " give the fallback.
        ''' </summary>
        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim text = If(value, String.Empty).Trim()
            Return If(text.Length = 0, fallback, text)
        End Function

        ''' <summary>
        ''' An out-of-range strength, such as an integer cast to the enum that names no member, is
        ''' replaced by Level3. Defined members pass through unchanged.
        ''' </summary>
        Private Shared Function NormalizeStrength(value As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceFrameStrength
            Return If([Enum].IsDefined(GetType(DRAVOLIOSurfaceFrameStrength), value), value, DRAVOLIOSurfaceFrameStrength.Level3)
        End Function
    End Class

    ''' <summary>
    ''' Resolves default and override surface treatment through the official VisualSurface chain.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentResolver
        ''' <summary>
        ''' The private constructor stops instances being created; the class is used only through
        ''' its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Both ResolveDefault overloads and both override helpers only build a request through the
        ''' matching factory method and pass it to Resolve, so all the resolution rules live in
        ''' Resolve.
        ''' </summary>
        Friend Shared Function ResolveDefault(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As DRAVOLIOSurfaceTreatmentResolution
            Return Resolve(DRAVOLIOSurfaceTreatmentResolutionRequest.CreateDefault(consumerKind))
        End Function

        Friend Shared Function ResolveDefault(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind, frameStrength As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceTreatmentResolution
            Return Resolve(DRAVOLIOSurfaceTreatmentResolutionRequest.CreateDefault(consumerKind, frameStrength))
        End Function

        Friend Shared Function ResolveMaterialOverride(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind, materialKey As String, frameStrength As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceTreatmentResolution
            Return Resolve(DRAVOLIOSurfaceTreatmentResolutionRequest.CreateMaterialOverride(consumerKind, materialKey, frameStrength))
        End Function

        Friend Shared Function ResolveMaterialAndFrameOverride(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind, materialKey As String, frameKey As String, frameStrength As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceTreatmentResolution
            Return Resolve(DRAVOLIOSurfaceTreatmentResolutionRequest.CreateMaterialAndFrameOverride(consumerKind, materialKey, frameKey, frameStrength))
        End Function

        Friend Shared Function Resolve(request As DRAVOLIOSurfaceTreatmentResolutionRequest) As DRAVOLIOSurfaceTreatmentResolution
            ' A Nothing request is treated as a default request for the Unknown consumer kind, so
            ' the rest of the method never has to check for null.
            Dim safeRequest As DRAVOLIOSurfaceTreatmentResolutionRequest = If(request,
                DRAVOLIOSurfaceTreatmentResolutionRequest.CreateDefault(DRAVOLIOSurfaceTreatmentConsumerKind.Unknown))

            ' Runs first, so a consumer kind outside the ownership list is rejected before any
            ' catalog lookup. Its record carries the fixed platform-default keys from
            ' CreateBlockedResolution.
            If Not IsCurrentOwnedSurfaceConsumer(safeRequest.ConsumerKind) Then
                Return CreateBlockedResolution(
                    safeRequest.ConsumerKind,
                    "Unknown surface treatment consumer",
                    safeRequest,
                    DRAVOLIOSurfaceTreatmentCompatibilityStatus.BlockedByUnknownConsumer,
                    "Unknown consumers may not bypass VisualSurface policy.")
            End If

            Dim materialKey = ResolveCandidateMaterialKey(safeRequest)
            Dim material As DRAVOLIOSurfaceTreatmentMaterialProfile = Nothing
            ' materialFound records whether the requested key was registered, and it later drives
            ' UsedMaterialFallback, readiness, status and notes. The fallback lookup below is
            ' triggered by material still being Nothing, not by this flag.
            Dim materialFound = DRAVOLIOSurfaceTreatmentMaterialProfileCatalog.TryResolve(materialKey, material)
            If material Is Nothing Then
                material = DRAVOLIOSurfaceTreatmentMaterialProfileCatalog.Resolve("surface.material.platform-default")
            End If

            ' The recommended frame comes from whichever material was finally chosen. After a
            ' fallback, it is the platform default's recommendation.
            Dim recommendedFrameKey = material.RecommendedFrameKey
            Dim effectiveFrameKey = If(safeRequest.HasExplicitFrameOverride,
                safeRequest.RequestedFrameKey,
                recommendedFrameKey)
            ' The comparison ignores case, so an explicit override that names the recommended
            ' frame in different casing still counts as using the recommended frame.
            Dim usesRecommendedFrame = String.Equals(effectiveFrameKey, recommendedFrameKey, StringComparison.OrdinalIgnoreCase)
            Dim frameFound = DRAVOLIOSurfaceFrameIds.IsKnownFrameKey(effectiveFrameKey)

            ' An explicit frame key that the frame id table does not know blocks the request. The
            ' record falls back to the recommended frame, marks UsesRecommendedFrame True, is not
            ' ready, and requires capture. It also gives up the default-preserving flag.
            If safeRequest.HasExplicitFrameOverride AndAlso Not frameFound Then
                Return New DRAVOLIOSurfaceTreatmentResolution(
                    safeRequest.ConsumerKind,
                    DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(safeRequest.ConsumerKind),
                    safeRequest.RequestedMaterialKey,
                    safeRequest.RequestedFrameKey,
                    material.MaterialKey,
                    recommendedFrameKey,
                    safeRequest.RequestedFrameStrength,
                    material.ThemeInfluenceMode,
                    DRAVOLIOSurfaceTreatmentCompatibilityStatus.BlockedByFrameOverrideMismatch,
                    safeRequest.HasExplicitMaterialOverride,
                    safeRequest.HasExplicitFrameOverride,
                    True,
                    Not materialFound,
                    False,
                    False,
                    True,
                    "Frame overrides must resolve through the existing VisualSurfaceFrame before runtime consumption.")
            End If

            ' Capture is required only for an explicit material override aimed at a consumer that
            ' is not a runtime surface visual consumer. Frame-only overrides never require
            ' capture.
            Dim requiresCapture = RequiresCurrentVisualCaptureBeforeRuntimeUse(safeRequest)
            Dim isRuntimeVisualConsumer = DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(safeRequest.ConsumerKind)
            ' Readiness needs a runtime visual consumer and a registered material. Because an
            ' unknown frame override has already returned above, the final frame clause always
            ' holds at this point.
            Dim readyForRuntime = isRuntimeVisualConsumer AndAlso materialFound AndAlso Not requiresCapture AndAlso (Not safeRequest.HasExplicitFrameOverride OrElse frameFound)
            ' A request preserves the default only when it has neither a material override nor a
            ' frame override. A frame-only override therefore gives False here, even though
            ' DetermineStatus can still report ResolvedDefaultPreservesCurrentVisual for it.
            Dim preservesDefault = Not safeRequest.HasExplicitMaterialOverride AndAlso Not safeRequest.HasExplicitFrameOverride
            Dim status = DetermineStatus(safeRequest, materialFound, requiresCapture)

            Return New DRAVOLIOSurfaceTreatmentResolution(
                safeRequest.ConsumerKind,
                DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(safeRequest.ConsumerKind),
                safeRequest.RequestedMaterialKey,
                safeRequest.RequestedFrameKey,
                material.MaterialKey,
                effectiveFrameKey,
                safeRequest.RequestedFrameStrength,
                material.ThemeInfluenceMode,
                status,
                safeRequest.HasExplicitMaterialOverride,
                safeRequest.HasExplicitFrameOverride,
                usesRecommendedFrame,
                Not materialFound,
                preservesDefault,
                readyForRuntime,
                requiresCapture,
                BuildResolutionNotes(safeRequest, materialFound, requiresCapture))
        End Function

        ''' <summary>
        ''' Builds the record for a rejected consumer. It always uses the platform-default material
        ''' and frame keys and ThemeBound, and marks UsedMaterialFallback and capture as required.
        ''' It also marks the record not ready and not default-preserving, whatever the request
        ''' asked for. The consumer name is the caller's literal text, not the catalog display name.
        ''' </summary>
        Private Shared Function CreateBlockedResolution(
                consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                consumerName As String,
                request As DRAVOLIOSurfaceTreatmentResolutionRequest,
                status As DRAVOLIOSurfaceTreatmentCompatibilityStatus,
                notes As String) As DRAVOLIOSurfaceTreatmentResolution
            Return New DRAVOLIOSurfaceTreatmentResolution(
                consumerKind,
                consumerName,
                request.RequestedMaterialKey,
                request.RequestedFrameKey,
                "surface.material.platform-default",
                "platform.default",
                request.RequestedFrameStrength,
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound,
                status,
                request.HasExplicitMaterialOverride,
                request.HasExplicitFrameOverride,
                True,
                True,
                False,
                False,
                True,
                notes)
        End Function

        ''' <summary>
        ''' Checks run in a fixed order, and the first match wins. A material fallback outranks
        ''' everything: an override with an unregistered key for a non-runtime consumer reports
        ''' ResolvedWithMaterialFallback, not the migration status. Only after that does the
        ''' override-plus-capture case get its own status.
        ''' </summary>
        Private Shared Function DetermineStatus(request As DRAVOLIOSurfaceTreatmentResolutionRequest, materialFound As Boolean, requiresCapture As Boolean) As DRAVOLIOSurfaceTreatmentCompatibilityStatus
            If Not materialFound Then Return DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedWithMaterialFallback
            If request.HasExplicitMaterialOverride AndAlso requiresCapture Then Return DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedOverrideRequiresConsumerMigration
            If request.HasExplicitMaterialOverride Then Return DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedOverrideReady
            Return DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedDefaultPreservesCurrentVisual
        End Function

        ''' <summary>
        ''' Without an explicit material override, the requested key, such as "auto", is ignored and
        ''' the platform default is looked up directly.
        ''' </summary>
        Private Shared Function ResolveCandidateMaterialKey(request As DRAVOLIOSurfaceTreatmentResolutionRequest) As String
            Return If(request.HasExplicitMaterialOverride, request.RequestedMaterialKey, "surface.material.platform-default")
        End Function

        Private Shared Function RequiresCurrentVisualCaptureBeforeRuntimeUse(request As DRAVOLIOSurfaceTreatmentResolutionRequest) As Boolean
            Return request.HasExplicitMaterialOverride AndAlso
                   Not DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(request.ConsumerKind)
        End Function

        ''' <summary>
        ''' Scans the ownership list in full on every Resolve call, comparing enum values; the scan
        ''' stops at the first match.
        ''' </summary>
        Private Shared Function IsCurrentOwnedSurfaceConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            For Each candidate In DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumers()
                If candidate = consumerKind Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Follows the same order as DetermineStatus, so each status always comes with its own
        ''' matching note text.
        ''' </summary>
        Private Shared Function BuildResolutionNotes(request As DRAVOLIOSurfaceTreatmentResolutionRequest, materialFound As Boolean, requiresCapture As Boolean) As String
            If Not materialFound Then Return "Unknown material keys fall back to PlatformDefault; no renderer path changes."
            If request.HasExplicitMaterialOverride AndAlso requiresCapture Then
                Return "Override is policy-resolved but blocked from runtime migration until the current visual appearance is captured and verified."
            End If
            If request.HasExplicitMaterialOverride Then Return "Override resolves through VisualSurface material-frame-theme policy and remains inside the official route."
            Return "Default resolution preserves the current visual shape; no consumer repaint path changes."
        End Function
    End Class

    ''' <summary>
    ''' Captures whether default and override resolution can move into real surface consumers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentResolutionValidationReport
        ''' <summary>
        ''' Set once in the constructor. Every count below is computed from it there, so it must be
        ''' assigned before the CountStatus and ContainsMaterial calls.
        ''' </summary>
        Private ReadOnly _resolutions As DRAVOLIOSurfaceTreatmentResolution()

        Friend Sub New(name As String, resolutions As DRAVOLIOSurfaceTreatmentResolution())
            Me.Name = Normalize(name, "Surface Treatment Resolution Validation")
            ' A Nothing array becomes an empty one (upper bound -1). Every count is then zero and
            ' every coverage flag False, so the report is not ready for migration planning.
            _resolutions = If(resolutions, New DRAVOLIOSurfaceTreatmentResolution(-1) {})
            ResolutionCount = _resolutions.Length
            DefaultPreservationCount = CountStatus(DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedDefaultPreservesCurrentVisual)
            OverrideReadyCount = CountStatus(DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedOverrideReady)
            ConsumerMigrationRequiredCount = CountStatus(DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedOverrideRequiresConsumerMigration)
            MaterialFallbackCount = CountStatus(DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedWithMaterialFallback)
            UnknownConsumerBlockerCount = CountStatus(DRAVOLIOSurfaceTreatmentCompatibilityStatus.BlockedByUnknownConsumer)
            ' Needs at least three records with the default-preserving status. The builder adds
            ' three ResolveDefault calls for owned consumers, plus one for Unknown.
            HasDefaultResolutionCoverage = DefaultPreservationCount >= 3
            ' Needs at least two ready overrides and at least one material fallback. Both
            ' conditions must hold, so only ready overrides without a fallback record fail.
            HasOverrideValidationCoverage = OverrideReadyCount >= 2 AndAlso MaterialFallbackCount >= 1
            ' Matches on the resolved material key, ignoring case. An override whose key fell back
            ' to the platform default does not count here, even if that key was requested.
            HasIdentityPreservingOverrideCoverage = ContainsMaterial("surface.material.crystal-ice") AndAlso
                                                    ContainsMaterial("surface.material.warm-paper")
            ' The report is blocked if any record has the parallel-path status. Resolve in this
            ' file never produces that status, so the count depends on records from elsewhere.
            HasNoParallelResolverBlocker = CountStatus(DRAVOLIOSurfaceTreatmentCompatibilityStatus.BlockedByParallelSurfacePath) = 0
            ' Every record must be non-null and pass the catalog's interactive-control check,
            ' including the blocked Unknown record.
            ExcludesInteractiveControlConsumers = ExcludesInteractiveControlConsumersFromResolutions()
            ' All six conditions must hold. With the builder's eight records, the count condition
            ' is met at exactly the minimum, so removing any one record makes this False.
            ReadyForConsumerMigrationPlanning = ResolutionCount >= 8 AndAlso
                                                HasDefaultResolutionCoverage AndAlso
                                                HasOverrideValidationCoverage AndAlso
                                                HasIdentityPreservingOverrideCoverage AndAlso
                                                ExcludesInteractiveControlConsumers AndAlso
                                                HasNoParallelResolverBlocker
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property ResolutionCount As Integer
        Friend ReadOnly Property DefaultPreservationCount As Integer
        Friend ReadOnly Property OverrideReadyCount As Integer
        Friend ReadOnly Property ConsumerMigrationRequiredCount As Integer
        Friend ReadOnly Property MaterialFallbackCount As Integer
        Friend ReadOnly Property UnknownConsumerBlockerCount As Integer
        Friend ReadOnly Property HasDefaultResolutionCoverage As Boolean
        Friend ReadOnly Property HasOverrideValidationCoverage As Boolean
        Friend ReadOnly Property HasIdentityPreservingOverrideCoverage As Boolean
        Friend ReadOnly Property HasNoParallelResolverBlocker As Boolean
        Friend ReadOnly Property ReadyForConsumerMigrationPlanning As Boolean
        Friend ReadOnly Property ExcludesInteractiveControlConsumers As Boolean

        ''' <summary>
        ''' Returns a shallow copy. Callers can reorder or replace entries in their copy without
        ''' changing the report, but the resolution objects themselves are shared.
        ''' </summary>
        Friend ReadOnly Property Resolutions As DRAVOLIOSurfaceTreatmentResolution()
            Get
                Return CType(_resolutions.Clone(), DRAVOLIOSurfaceTreatmentResolution())
            End Get
        End Property

        Friend Function ContainsStatus(status As DRAVOLIOSurfaceTreatmentCompatibilityStatus) As Boolean
            For Each item In _resolutions
                ' Nothing entries are skipped, not treated as a match.
                If item IsNot Nothing AndAlso item.CompatibilityStatus = status Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns True for an empty array. It returns False as soon as it meets a Nothing entry or
        ''' a consumer that the catalog does not exclude.
        ''' </summary>
        Private Function ExcludesInteractiveControlConsumersFromResolutions() As Boolean
            For Each item In _resolutions
                If item Is Nothing OrElse Not DRAVOLIOSurfaceTreatmentConsumerCatalog.ExcludesInteractiveControlConsumer(item.ConsumerKind) Then
                    Return False
                End If
            Next
            Return True
        End Function

        Private Function ContainsConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            For Each item In _resolutions
                If item IsNot Nothing AndAlso item.ConsumerKind = consumerKind Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Counts only non-null entries with exactly this status. Blocked records therefore count
        ''' toward their own Blocked status and never toward the Resolved ones.
        ''' </summary>
        Private Function CountStatus(status As DRAVOLIOSurfaceTreatmentCompatibilityStatus) As Integer
            Dim count As Integer = 0
            For Each item In _resolutions
                If item IsNot Nothing AndAlso item.CompatibilityStatus = status Then count += 1
            Next
            Return count
        End Function

        Private Function ContainsMaterial(materialKey As String) As Boolean
            For Each item In _resolutions
                If item IsNot Nothing AndAlso
                   String.Equals(item.ResolvedMaterialKey, materialKey, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Uses the same trim-and-fallback rule as the resolution record's Normalize. A blank
        ''' report name becomes the default title.
        ''' </summary>
        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim text = If(value, String.Empty).Trim()
            Return If(text.Length = 0, fallback, text)
        End Function
    End Class

    ''' <summary>
    ''' Builds the default compatibility resolution matrix without touching consumer code.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentResolutionValidationBuilder
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Eight fixed requests feed the report's thresholds: three defaults for owned consumers,
        ''' four material overrides, and one default for the Unknown kind. Their order does not
        ''' affect the report, since it only counts and searches.
        ''' </summary>
        Friend Shared Function BuildCurrentCompatibilityValidation() As DRAVOLIOSurfaceTreatmentResolutionValidationReport
            Dim resolutions As New System.Collections.Generic.List(Of DRAVOLIOSurfaceTreatmentResolution)()
            resolutions.Add(DRAVOLIOSurfaceTreatmentResolver.ResolveDefault(DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface, DRAVOLIOSurfaceFrameStrength.Level4))
            resolutions.Add(DRAVOLIOSurfaceTreatmentResolver.ResolveDefault(DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface, DRAVOLIOSurfaceFrameStrength.Level4))
            resolutions.Add(DRAVOLIOSurfaceTreatmentResolver.ResolveDefault(DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface, DRAVOLIOSurfaceFrameStrength.Level2))
            ' The crystal-ice and warm-paper overrides are the records that can satisfy the
            ' identity-preserving check. That can only happen if the catalog registers those keys,
            ' since fallback replaces the resolved key.
            resolutions.Add(DRAVOLIOSurfaceTreatmentResolver.ResolveMaterialOverride(DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface, "surface.material.crystal-ice", DRAVOLIOSurfaceFrameStrength.Level5))
            resolutions.Add(DRAVOLIOSurfaceTreatmentResolver.ResolveMaterialOverride(DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, "surface.material.warm-paper", DRAVOLIOSurfaceFrameStrength.Level3))
            resolutions.Add(DRAVOLIOSurfaceTreatmentResolver.ResolveMaterialOverride(DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface, "surface.material.frosted-glass", DRAVOLIOSurfaceFrameStrength.Level4))
            ' This key is meant to exercise the fallback path. If the catalog does not hold it,
            ' the record resolves to the platform default with ResolvedWithMaterialFallback, which
            ' supplies the report's required fallback count.
            resolutions.Add(DRAVOLIOSurfaceTreatmentResolver.ResolveMaterialOverride(DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface, "surface.material.unknown-do-not-register", DRAVOLIOSurfaceFrameStrength.Level3))
            ' Unless Unknown is in the ownership list, this goes through CreateBlockedResolution
            ' and adds one to UnknownConsumerBlockerCount. It still has to pass the
            ' interactive-control exclusion check for the report to be ready.
            resolutions.Add(DRAVOLIOSurfaceTreatmentResolver.ResolveDefault(DRAVOLIOSurfaceTreatmentConsumerKind.Unknown, DRAVOLIOSurfaceFrameStrength.Level3))
            Return New DRAVOLIOSurfaceTreatmentResolutionValidationReport(
                "Surface Treatment Default Resolution & Surface-Only Compatibility Validation",
                resolutions.ToArray())
        End Function
    End Class
End Namespace
