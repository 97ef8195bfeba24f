' Runs a fixed set of runtime probes against the size and layout layer and gathers the results
' into one verification report. VerifyCurrent calls four probe groups in order. Each group appends
' findings to one shared list and raises a shared probe counter passed by reference, so the final
' count covers every group. The groups check responsive mode selection for sample sizes, profile
' and DPI propagation in both conversion directions, size resolver and overflow inset contracts,
' and the closure state of eight existing audit reports. Failed contracts become errors, non-zero
' warning counts from two audits become warnings, and a clean run yields one informational
' finding.
Imports System.Collections.Generic
Imports System.Globalization
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Layout

    ''' <summary>
    ''' Objektno-runtime dokazno sloj pro Size/Layout vrstvu.
    ''' Netvori produkcni feature; atomicky overi, ze metadata, resolvery, responsive profil,
    ''' DPI/bounds transformacni kontrakty a hrube legacy/bypass hranice nepadaji na realne runtime geometrii.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutRuntimeVerificationAudit
        ''' <summary>
        ''' Absolute tolerance used by NearlyEqual for every float comparison in the probes. It does
        ''' not scale with magnitude, so 630.04 matches 630 but 630.06 does not.
        ''' </summary>
        Private Const FloatTolerance As Single = 0.05F

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The groups share findings and probeCount, and every increment is unconditional. A run
        ''' that completes therefore counts 5 + 6 + 2 + 8 = 21 probes whatever the outcome. Findings
        ''' keep the order in which the probes added them.
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIOSizeLayoutRuntimeVerificationReport
            Dim findings As New List(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding)()
            Dim probeCount As Integer = 0

            VerifyResponsiveModeTransitions(findings, probeCount)
            VerifyDpiAndRuntimeProfilePropagation(findings, probeCount)
            VerifySizeResolverAndHitOverflowContracts(findings, probeCount)
            VerifyExistingSizeLayoutGovernanceReports(findings, probeCount)

            ' An empty list means no probe added a finding, so a single Info finding is added
            ' under the ScaledFactsFinite kind. The report therefore never carries zero findings,
            ' and a passing run holds exactly one.
            If findings.Count = 0 Then
                AddInfo(findings,
                        DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite,
                        "DRAVOLIOSizeLayout.Runtime.NoFindings",
                        "All Size/Layout runtime verification probes completed without warning or error findings.")
            End If

            ' The report receives the counted probes and the findings list built above.
            Return New DRAVOLIOSizeLayoutRuntimeVerificationReport(probeCount, findings)
        End Function

        ''' <summary>
        ''' Five sample sizes, each smaller than the one before, must map to Full, Dense, Compact,
        ''' Minimal and Collapsed in that order. Each sample is one probe and can add at most one
        ''' error.
        ''' </summary>
        Private Shared Sub VerifyResponsiveModeTransitions(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), ByRef probeCount As Integer)
            AssertMode(findings, probeCount, "full", New SKSize(360.0F, 260.0F), DRAVOLIOResponsiveLayoutMode.Full)
            AssertMode(findings, probeCount, "dense", New SKSize(300.0F, 230.0F), DRAVOLIOResponsiveLayoutMode.Dense)
            AssertMode(findings, probeCount, "compact", New SKSize(240.0F, 170.0F), DRAVOLIOResponsiveLayoutMode.Compact)
            AssertMode(findings, probeCount, "minimal", New SKSize(160.0F, 100.0F), DRAVOLIOResponsiveLayoutMode.Minimal)
            AssertMode(findings, probeCount, "collapsed", New SKSize(96.0F, 80.0F), DRAVOLIOResponsiveLayoutMode.Collapsed)
        End Sub

        Private Shared Sub AssertMode(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding),
                                      ByRef probeCount As Integer,
                                      name As String,
                                      sizeDip As SKSize,
                                      expected As DRAVOLIOResponsiveLayoutMode)
            ' The probe is counted before the resolver runs, so it counts whether the mode matches
            ' or not.
            probeCount += 1
            Dim actual As DRAVOLIOResponsiveLayoutMode = DRAVOLIOResponsiveLayoutResolver.ResolveMode(sizeDip, Nothing)

            ' The name is embedded in the code, for example DRAVOLIOSizeLayout.Runtime.Mode.dense, so
            ' each sample gets a distinct finding code.
            If actual <> expected Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ResponsiveModeTransition,
                         $"DRAVOLIOSizeLayout.Runtime.Mode.{name}",
                         "Expected responsive mode " & expected.ToString() & " for " & FormatSize(sizeDip) &
                         ", but resolver returned " & actual.ToString() & ".")
            End If
        End Sub

        ''' <summary>
        ''' For each of five profile kinds at a DPI of 1.75, checks that the responsive profile
        ''' keeps its size profile kind and DPI scale and converts DIP to pixels correctly. It then
        ''' checks the reverse pixel-to-DIP conversion once, at 2.0.
        ''' </summary>
        Private Shared Sub VerifyDpiAndRuntimeProfilePropagation(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), ByRef probeCount As Integer)
            Dim profileKinds() As DRAVOLIOSizeProfileKind = {
                DRAVOLIOSizeProfileKind.Compact,
                DRAVOLIOSizeProfileKind.Default,
                DRAVOLIOSizeProfileKind.Comfortable,
                DRAVOLIOSizeProfileKind.Large,
                DRAVOLIOSizeProfileKind.TouchFriendly
            }

            For Each kind As DRAVOLIOSizeProfileKind In profileKinds
                ' One probe per kind, although several checks below can each add findings for it:
                ' kind, DPI, bounds and the shared scale facts.
                probeCount += 1

                Dim profile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.FromKind(kind)
                Dim integration As DRAVOLIOSizeLayoutIntegrationContext =
                    DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, profile, 1.75F, Nothing)
                Dim responsive As DRAVOLIOResponsiveLayoutProfile =
                    DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(integration,
                                                                New SKSize(360.0F, 260.0F),
                                                                DRAVOLIOSize.Default,
                                                                Nothing)

                ' Finding codes embed the kind name, for example
                ' DRAVOLIOSizeLayout.Runtime.Profile.Large, so failures for different kinds stay
                ' distinct.
                If responsive.SizeProfile.Kind <> kind Then
                    AddError(findings,
                             DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.RuntimeSizeProfilePropagation,
                             $"DRAVOLIOSizeLayout.Runtime.Profile.{kind}",
                             "Responsive profile did not preserve DRAVOLIOSizeProfileKind " & kind.ToString() & ".")
                End If

                If Not NearlyEqual(responsive.DpiScale, 1.75F) Then
                    AddError(findings,
                             DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.DpiBoundsConversion,
                             $"DRAVOLIOSizeLayout.Runtime.Dpi.{kind}",
                             "Responsive profile did not preserve the requested DPI scale 1.75.")
                End If

                ' Width and height are compared separately within the float tolerance. Since 360 x
                ' 1.75 = 630 and 260 x 1.75 = 455, bounds of 630.02 x 455 pass while 629.9 x 455
                ' fail. FormatRect in the message prints edges, not width and height.
                If Not NearlyEqual(responsive.AvailableBoundsPx.Width, 360.0F * 1.75F) OrElse
                   Not NearlyEqual(responsive.AvailableBoundsPx.Height, 260.0F * 1.75F) Then
                    AddError(findings,
                             DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.DpiBoundsConversion,
                             $"DRAVOLIOSizeLayout.Runtime.BoundsFromLogical.{kind}",
                             "Logical size 360x260 DIP at 1.75 DPI did not resolve to 630x455 px bounds. Actual: " & FormatRect(responsive.AvailableBoundsPx) & ".")
                End If

                VerifyFiniteScaleFacts(findings, responsive, "Profile." & kind.ToString())
            Next

            ' The pixel-to-DIP direction is a single extra probe, run with the Default size
            ' profile only.
            probeCount += 1

            Dim pixelBoundsIntegration As DRAVOLIOSizeLayoutIntegrationContext =
                DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, DRAVOLIOSizeProfile.Default, 2.0F, Nothing)
            Dim pixelBoundsProfile As DRAVOLIOResponsiveLayoutProfile =
                DRAVOLIOResponsiveLayoutResolver.FromIntegration(pixelBoundsIntegration,
                                                            New SKRect(0.0F, 0.0F, 720.0F, 520.0F),
                                                            DRAVOLIOSize.Default,
                                                            Nothing)

            ' Pixel bounds of 720 x 520 at a DPI of 2.0 must come back as 720 / 2 = 360 by 520 / 2
            ' = 260 DIP, within the tolerance.
            If Not NearlyEqual(pixelBoundsProfile.AvailableSizeDip.Width, 360.0F) OrElse
               Not NearlyEqual(pixelBoundsProfile.AvailableSizeDip.Height, 260.0F) Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.DpiBoundsConversion,
                         "DRAVOLIOSizeLayout.Runtime.BoundsToDip",
                         "Pixel bounds 720x520 at 2.0 DPI did not resolve to 360x260 DIP. Actual: " & FormatSize(pixelBoundsProfile.AvailableSizeDip) & ".")
            End If

            VerifyFiniteScaleFacts(findings, pixelBoundsProfile, "PixelBounds")
        End Sub

        ''' <summary>
        ''' Checks shared by every responsive-profile probe. codeSuffix keeps finding codes distinct
        ''' per caller, for example DRAVOLIOSizeLayout.Runtime.ScaleFacts.Profile.Large. This method
        ''' counts no probe of its own; callers do.
        ''' </summary>
        Private Shared Sub VerifyFiniteScaleFacts(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding),
                                                  profile As DRAVOLIOResponsiveLayoutProfile,
                                                  codeSuffix As String)
            ' A missing profile yields one error and ends the checks, because none of the scale or
            ' pressure properties can be read without it.
            If profile Is Nothing Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite,
                         "DRAVOLIOSizeLayout.Runtime.Profile.Null." & codeSuffix,
                         "Responsive resolver returned no profile.")
                Return
            End If

            ' All four scales must be finite and strictly positive. A zero, negative, NaN or
            ' infinite value in any of them yields one combined error rather than one per scale.
            If HasInvalidPositiveScale(profile.DpiScale) OrElse
               HasInvalidPositiveScale(profile.ChromeScale) OrElse
               HasInvalidPositiveScale(profile.GapScale) OrElse
               HasInvalidPositiveScale(profile.ContentScale) Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite,
                         "DRAVOLIOSizeLayout.Runtime.ScaleFacts." & codeSuffix,
                         "Responsive profile returned invalid DPI/chrome/gap/content scale facts.")
            End If

            ' Both pressures must lie in the closed range 0 to 1, so exactly 0 and exactly 1 pass.
            ' One error covers both axes.
            If profile.WidthPressure < 0.0F OrElse profile.WidthPressure > 1.0F OrElse
               profile.HeightPressure < 0.0F OrElse profile.HeightPressure > 1.0F Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite,
                         "DRAVOLIOSizeLayout.Runtime.PressureFacts." & codeSuffix,
                         "Responsive profile pressure values must remain clamped to [0, 1].")
            End If
        End Sub

        ''' <summary>
        ''' Runs two probes. The first feeds fixed measured sizes and insets through the size
        ''' resolver and checks the result. The second checks that tiny bounds collapse under the
        ''' Compact profile.
        ''' </summary>
        Private Shared Sub VerifySizeResolverAndHitOverflowContracts(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding),
                                                                      ByRef probeCount As Integer)
            probeCount += 1

            ' The context uses 120 x 80 as its size, the Compact profile and a 1.25 DPI scale. It
            ' is passed to the resolver together with the three sizes and three insets below.
            Dim sizeContext As New DRAVOLIOSizeContext(New SKSize(120.0F, 80.0F), DRAVOLIOSizeProfile.Compact, 1.25F, Nothing)
            Dim sizeResult As DRAVOLIOSizeResult =
                DRAVOLIOSizeResolver.FromMeasured(New SKSize(96.0F, 32.0F),
                                             New SKSize(80.0F, 28.0F),
                                             New SKSize(160.0F, 60.0F),
                                             DRAVOLIOSize.Default,
                                             sizeContext,
                                             False,
                                             False,
                                             New DRAVOLIOLayoutInset(4.0F),
                                             New DRAVOLIOLayoutInset(2.0F),
                                             New DRAVOLIOLayoutInset(6.0F),
                                             False)

            ' Desired and minimum sizes must both be finite, with width and height above zero. A
            ' zero height on either size fails this check.
            If Not HasFiniteUsableSize(sizeResult.DesiredSize) OrElse
               Not HasFiniteUsableSize(sizeResult.MinSize) Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite,
                         "DRAVOLIOSizeLayout.Runtime.SizeResult.Finite",
                         "DRAVOLIOSizeResolver produced invalid compact desired/minimum size facts.")
            End If

            ' Compared axis by axis, so the desired size may equal the minimum but not fall below
            ' it in width or height.
            If sizeResult.DesiredSize.Width < sizeResult.MinSize.Width OrElse
               sizeResult.DesiredSize.Height < sizeResult.MinSize.Height Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite,
                         "DRAVOLIOSizeLayout.Runtime.SizeResult.Clamp",
                         "DRAVOLIOSizeResolver did not clamp desired size to the resolved minimum size.")
            End If

            ' The hit inset totals must be at least the visual inset totals on each axis; equal
            ' values pass.
            If sizeResult.HitOverflowInset.Horizontal < sizeResult.VisualOverflowInset.Horizontal OrElse
               sizeResult.HitOverflowInset.Vertical < sizeResult.VisualOverflowInset.Vertical Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.HitVisualOverflowContract,
                         "DRAVOLIOSizeLayout.Runtime.HitOverflow",
                         "Hit overflow inset must not shrink below visual overflow inset after profile scaling.")
            End If

            'Tiny bounds proxi nesmi clipovat/zmensovat ovladaci chrome; responsive vrstva je povinna ziskat Collapsed hranici.
            probeCount += 1

            Dim tinyIntegration As DRAVOLIOSizeLayoutIntegrationContext =
                DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, DRAVOLIOSizeProfile.Compact, 1.0F, Nothing)
            Dim tinyProfile As DRAVOLIOResponsiveLayoutProfile =
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(tinyIntegration,
                                                            New SKSize(64.0F, 40.0F),
                                                            DRAVOLIOSize.Compact,
                                                            Nothing)

            ' Mode and IsCollapsed are both checked, so the probe fails if either one disagrees
            ' with Collapsed, including when the two properties disagree with each other.
            If tinyProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed OrElse
               Not tinyProfile.IsCollapsed Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.TinyBoundsProtection,
                         "DRAVOLIOSizeLayout.Runtime.TinyCollapsed",
                         "Tiny 64x40 DIP bounds must resolve to Collapsed mode so components can hide/stack chrome instead of clipping it.")
            End If

            ' Scale facts are checked for the collapsed profile too, with TinyCollapsed in the
            ' finding codes.
            VerifyFiniteScaleFacts(findings, tinyProfile, "TinyCollapsed")
        End Sub

        ''' <summary>
        ''' Runs eight existing audits in a fixed order, one probe each. A Nothing report is treated
        ''' like an open one and yields the same error, with unknown in place of the count. OrElse
        ''' stops before any property of a missing report is read.
        ''' </summary>
        Private Shared Sub VerifyExistingSizeLayoutGovernanceReports(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding),
                                                                      ByRef probeCount As Integer)
            'Responsive consumption musi zustat uzavrena pro vsechny sledovane komponenty.
            probeCount += 1

            Dim responsiveConsumption As DRAVOLIOResponsiveLayoutConsumptionReport =
                DRAVOLIOResponsiveLayoutConsumptionAuditor.AuditConsumption()

            ' The count in the message is pending plus partial items; for example, 2 pending and 1
            ' partial prints 3.
            If responsiveConsumption Is Nothing OrElse Not responsiveConsumption.IsClosedForResponsiveLockdown Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ResponsiveConsumptionClosure,
                         "DRAVOLIOSizeLayout.Runtime.ResponsiveConsumption",
                         "Responsive consumption audit is not closed for every tracked component. Pending/needs-work items: " &
                         If(responsiveConsumption Is Nothing, "unknown", (responsiveConsumption.PendingItems + responsiveConsumption.PartialItems).ToString(CultureInfo.InvariantCulture)) & ".")
            End If

            'Bypass audit musi mit vsechny drive znamé hotspoty uzavrene.
            probeCount += 1

            Dim bypassReport As DRAVOLIOSizeLayoutBypassAuditReport = DRAVOLIOSizeLayoutBypassAuditor.AuditBypasses()
            If bypassReport Is Nothing OrElse Not bypassReport.IsClosedForRuntimeBypassLockdown Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.BypassClosure,
                         "DRAVOLIOSizeLayout.Runtime.BypassClosure",
                         "Known Size/Layout runtime bypass classes are not closed. Pending review items: " &
                         If(bypassReport Is Nothing, "unknown", bypassReport.PendingReviewItems.ToString(CultureInfo.InvariantCulture)) & ".")
            End If

            'Weak-path cleanup musi zustat uzavrena, jinak je typed source of truth rozpracovana.
            probeCount += 1

            Dim weakPathReport As DRAVOLIOSizeLayoutWeakPathAuditReport = DRAVOLIOSizeLayoutWeakPathAuditor.AuditWeakPaths()
            If weakPathReport Is Nothing OrElse Not weakPathReport.IsClosedForCleanupLockdown Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.WeakPathClosure,
                         "DRAVOLIOSizeLayout.Runtime.WeakPathClosure",
                         "Known Size/Layout weak paths are not closed. Pending review items: " &
                         If(weakPathReport Is Nothing, "unknown", weakPathReport.PendingReviewItems.ToString(CultureInfo.InvariantCulture)) & ".")
            End If

            probeCount += 1

            Dim behavioralReport As DRAVOLIOSizeLayoutBehavioralLockdownReport =
                DRAVOLIOSizeLayoutBehavioralLockdownAuditor.AuditBehavioralLockdown()

            ' Only this audit and the sellability audit can add warnings. The ElseIf runs only
            ' when the report exists and is locked, so warnings are reported only for an otherwise
            ' closed audit. An open audit reports its error count but not its warnings.
            If behavioralReport Is Nothing OrElse Not behavioralReport.IsBehaviorallyLocked Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.BehavioralLockdownClosure,
                         "DRAVOLIOSizeLayout.Runtime.BehavioralLockdown",
                         "Size/Layout behavioral lockdown is not closed. Errors: " &
                         If(behavioralReport Is Nothing, "unknown", behavioralReport.ErrorCount.ToString(CultureInfo.InvariantCulture)) & ".")
            ElseIf behavioralReport.WarningCount > 0 Then
                AddWarning(findings,
                           DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.BehavioralLockdownClosure,
                           "DRAVOLIOSizeLayout.Runtime.BehavioralLockdown.Warning",
                           "Size/Layout behavioral lockdown has " & behavioralReport.WarningCount.ToString(CultureInfo.InvariantCulture) & " monitored warning(s).")
            End If

            'Posledni source-contract strika musi byt uzavrena, jinak je layout-owned bypass zpet v runtime.
            probeCount += 1

            Dim sourceContractReport As DRAVOLIOSizeLayoutSourceContractAuditReport =
                DRAVOLIOSizeLayoutSourceContractAuditor.AuditFinalSourceContract()

            If sourceContractReport Is Nothing OrElse Not sourceContractReport.IsClosedForFinalLockdown Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.SourceContractClosure,
                         "DRAVOLIOSizeLayout.Runtime.SourceContract",
                         "Size/Layout source-contract lockdown is not closed. Pending review items: " &
                         If(sourceContractReport Is Nothing, "unknown", sourceContractReport.PendingReviewItems.ToString(CultureInfo.InvariantCulture)) & ".")
            End If

            'Final control migration musi byt bez pending polozek.
            probeCount += 1

            Dim migrationReport As DRAVOLIOSizeLayoutMigrationAuditReport =
                DRAVOLIOSizeLayoutMigrationAuditor.AuditFinalControlMigration()

            If migrationReport Is Nothing OrElse Not migrationReport.IsReadyForLockdown Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.MigrationClosure,
                         "DRAVOLIOSizeLayout.Runtime.Migration",
                         "Size/Layout control migration audit is not ready for lockdown. Pending items: " &
                         If(migrationReport Is Nothing, "unknown", migrationReport.PendingItems.ToString(CultureInfo.InvariantCulture)) & ".")
            End If

            'Soupisky povolenych surface/layout-owned boundaries musi zustat uzavrene.
            probeCount += 1

            Dim surfaceBoundaryReport As DRAVOLIOLayoutSurfaceBoundaryReport =
                DRAVOLIOLayoutSurfaceBoundaryAudit.BuildCurrent()

            If surfaceBoundaryReport Is Nothing OrElse Not surfaceBoundaryReport.IsComplete Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.SurfaceBoundaryClosure,
                         "DRAVOLIOSizeLayout.Runtime.SurfaceBoundary",
                         "Size/Layout surface-boundary audit is not complete. Status: " &
                         If(surfaceBoundaryReport Is Nothing, "unknown", surfaceBoundaryReport.Status.ToString()) & ".")
            End If

            'Sellability lockdown uzavira celou kampan; jen warning zustava uzavrene, ale smi se promitnout jako diagnostika.
            probeCount += 1

            Dim sellabilityReport As DRAVOLIOSizeLayoutLockdownReport =
                DRAVOLIOSizeLayoutLockdownAuditor.AuditSellabilityLockdown()

            ' Follows the behavioral pattern: a missing or not-ready report is one error carrying
            ' the error count, and a ready report with warnings adds one warning.
            If sellabilityReport Is Nothing OrElse Not sellabilityReport.IsReadyForSdkSellability Then
                AddError(findings,
                         DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.SellabilityLockdownClosure,
                         "DRAVOLIOSizeLayout.Runtime.SellabilityLockdown",
                         "Size/Layout sellability lockdown is not ready. Errors: " &
                         If(sellabilityReport Is Nothing, "unknown", sellabilityReport.ErrorCount.ToString(CultureInfo.InvariantCulture)) & ".")
            ElseIf sellabilityReport.WarningCount > 0 Then
                AddWarning(findings,
                           DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.SellabilityLockdownClosure,
                           "DRAVOLIOSizeLayout.Runtime.SellabilityLockdown.Warning",
                           "Size/Layout sellability lockdown has " & sellabilityReport.WarningCount.ToString(CultureInfo.InvariantCulture) & " monitored warning(s).")
            End If
        End Sub

        ''' <summary>
        ''' Requires both dimensions to be finite and strictly positive. IsFiniteNonNegative rules
        ''' out NaN, infinity and negatives, and the extra comparisons rule out zero.
        ''' </summary>
        Private Shared Function HasFiniteUsableSize(size As SKSize) As Boolean
            Return IsFiniteNonNegative(size.Width) AndAlso
                   IsFiniteNonNegative(size.Height) AndAlso
                   size.Width > 0.0F AndAlso
                   size.Height > 0.0F
        End Function

        Private Shared Function IsFiniteNonNegative(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso
                   Not Single.IsInfinity(value) AndAlso
                   value >= 0.0F
        End Function

        ''' <summary>
        ''' Inverted predicate: True means the scale is unusable, so zero and negatives count as
        ''' invalid along with NaN and infinity.
        ''' </summary>
        Private Shared Function HasInvalidPositiveScale(value As Single) As Boolean
            Return Single.IsNaN(value) OrElse
                   Single.IsInfinity(value) OrElse
                   value <= 0.0F
        End Function

        Private Shared Function NearlyEqual(left As Single, right As Single) As Boolean
            Return Math.Abs(left - right) <= FloatTolerance
        End Function

        ''' <summary>
        ''' Invariant culture keeps the decimal point whatever the system locale. The format 0.##
        ''' prints at most two decimals and no trailing zeros, so a 360 x 260 size reads 360x260 DIP
        ''' and 96.5 prints as 96.5.
        ''' </summary>
        Private Shared Function FormatSize(size As SKSize) As String
            Return size.Width.ToString("0.##", CultureInfo.InvariantCulture) & "x" &
                   size.Height.ToString("0.##", CultureInfo.InvariantCulture) & " DIP"
        End Function

        ''' <summary>
        ''' Prints Left, Top, Right and Bottom separated by commas rather than a size, so bounds
        ''' starting at the origin read 0,0,630,455.
        ''' </summary>
        Private Shared Function FormatRect(rect As SKRect) As String
            Return rect.Left.ToString("0.##", CultureInfo.InvariantCulture) & "," &
                   rect.Top.ToString("0.##", CultureInfo.InvariantCulture) & "," &
                   rect.Right.ToString("0.##", CultureInfo.InvariantCulture) & "," &
                   rect.Bottom.ToString("0.##", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' AddError, AddWarning and AddInfo differ only in the severity they attach. Each appends
        ''' exactly one finding to the shared list.
        ''' </summary>
        Private Shared Sub AddError(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding),
                                    kind As DRAVOLIOSizeLayoutRuntimeVerificationFindingKind,
                                    code As String,
                                    message As String)
            findings.Add(New DRAVOLIOSizeLayoutRuntimeVerificationFinding(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Error,
                                                                     kind,
                                                                     code,
                                                                     message))
        End Sub

        Private Shared Sub AddWarning(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding),
                                      kind As DRAVOLIOSizeLayoutRuntimeVerificationFindingKind,
                                      code As String,
                                      message As String)
            findings.Add(New DRAVOLIOSizeLayoutRuntimeVerificationFinding(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Warning,
                                                                     kind,
                                                                     code,
                                                                     message))
        End Sub

        Private Shared Sub AddInfo(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding),
                                   kind As DRAVOLIOSizeLayoutRuntimeVerificationFindingKind,
                                   code As String,
                                   message As String)
            findings.Add(New DRAVOLIOSizeLayoutRuntimeVerificationFinding(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Info,
                                                                     kind,
                                                                     code,
                                                                     message))
        End Sub
    End Class

End Namespace
