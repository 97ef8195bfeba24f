' Runs four probes in a fixed order against the DRAVOLIOLocalization entry point and folds their
' results into one runtime ownership report. A single snapshot is taken up front; it supplies the
' culture and string counts and is also the source of the entries whose resolved text is checked,
' so both come from the same catalog state. The probes share a findings list and a probe counter
' passed ByRef, and each probe adds one to the counter before any early return. Readiness, text
' lookup and culture failures are raised as Error findings, and readiness warnings are passed on
' as Warning findings. When no probe reports anything, a single Info finding is added so the
' report always holds at least one finding.
Imports System.Reflection

Namespace ZenleNor.Localization

''' <summary>
''' Structural runtime ownership audit for the Localization / RTL system.
''' The audit verifies runtime text ownership, catalog text lookup, fallback,
''' RTL culture facts, readiness findings and the tiny public RTL gateway
''' boundary. It does not mutate catalogs, change cultures, localize UI,
''' persist settings or re-implement RTL layout behavior.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationRuntimeOwnershipAudit

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The probe counter ends at 4 on every run that returns, because each Verify step adds exactly
    ''' one even when it returns early. No step catches exceptions, so an exception thrown by any
    ''' DRAVOLIOLocalization call propagates out of this method and no report is built.
    ''' </summary>
    Friend Shared Function VerifyCurrent() As DRAVOLIOLocalizationRuntimeOwnershipReport
        Dim findings As New List(Of DRAVOLIOLocalizationRuntimeOwnershipFinding)()
        Dim probeCount As Integer = 0
        Dim snapshot As DRAVOLIOLocalizationSnapshot = DRAVOLIOLocalization.CreateSnapshot()
        ' A missing snapshot gives counts of 0 rather than throwing. The text resolver probe then
        ' reports it as SnapshotMissing.
        Dim cultureCount As Integer = If(snapshot Is Nothing, 0, snapshot.CultureCount)
        Dim stringCount As Integer = If(snapshot Is Nothing, 0, snapshot.LocalizedStringCount)

        VerifyReadiness(findings, probeCount)
        VerifyRuntimeTextResolver(snapshot, findings, probeCount)
        VerifyRtlCultureFacts(findings, probeCount)
        Dim publicMethodCount As Integer = VerifyPublicBoundary(findings, probeCount)
        ' Every finding added by the probes is an Error or a Warning, so this Info entry appears
        ' only when the run is completely clean.
        If findings.Count = 0 Then
            findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Info(
                "DRAVOLIOLocalizationRuntimeOwnership.NoFindings",
                "LocalizationSystem",
                "Localization / RTL runtime ownership probes completed without warning or error findings."))
        End If

        Return New DRAVOLIOLocalizationRuntimeOwnershipReport(
            cultureCount,
            stringCount,
            probeCount,
            publicMethodCount,
            findings)
    End Function

    ''' <summary>
    ''' Copies the gate's Error and Warning findings with their original codes and messages and
    ''' gives each the readiness gate as its source; findings of any other severity are dropped. A
    ''' report that is not ReadyForFoundation gets its own ReadinessBlocked error on top of the
    ''' copied findings, so a single problem can appear twice.
    ''' </summary>
    Private Shared Sub VerifyReadiness(findings As IList(Of DRAVOLIOLocalizationRuntimeOwnershipFinding), ByRef probeCount As Integer)
        probeCount += 1
        Dim report As DRAVOLIOLocalizationReadinessReport = DRAVOLIOLocalization.EvaluateReadiness()
        If report Is Nothing Then
            findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                "DRAVOLIOLocalizationRuntimeOwnership.ReadinessMissing",
                "DRAVOLIOLocalization.EvaluateReadiness",
                "Localization readiness returned no report, so runtime ownership cannot be trusted."))
            Return
        End If

        If Not report.ReadyForFoundation Then
            findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                "DRAVOLIOLocalizationRuntimeOwnership.ReadinessBlocked",
                "DRAVOLIOLocalizationReadinessGate",
                "Localization readiness is not complete enough for runtime text and RTL ownership."))
        End If
        For Each readinessFinding As DRAVOLIOLocalizationReadinessFinding In report.Findings
            ' Null entries in the readiness findings are skipped instead of causing a failure.
            If readinessFinding Is Nothing Then
                Continue For
            End If
            If readinessFinding.Severity = DRAVOLIOLocalizationReadinessSeverity.Error Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                    readinessFinding.Code,
                    "DRAVOLIOLocalizationReadinessGate",
                    readinessFinding.Message))
            ElseIf readinessFinding.Severity = DRAVOLIOLocalizationReadinessSeverity.Warning Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Warning(
                    readinessFinding.Code,
                    "DRAVOLIOLocalizationReadinessGate",
                    readinessFinding.Message))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks every snapshot entry against ResolveText for four cultures and then checks caller
    ''' fallback for an unknown key. A null snapshot stops the probe after a single error.
    ''' </summary>
    Private Shared Sub VerifyRuntimeTextResolver(snapshot As DRAVOLIOLocalizationSnapshot, findings As IList(Of DRAVOLIOLocalizationRuntimeOwnershipFinding), ByRef probeCount As Integer)
        probeCount += 1
        If snapshot Is Nothing Then
            findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                "DRAVOLIOLocalizationRuntimeOwnership.SnapshotMissing",
                "DRAVOLIOLocalization.CreateSnapshot",
                "Localization snapshot is required before runtime text lookup can be verified."))
            Return
        End If

        ' Keys are compared case-insensitively, so "Home.Title" and "home.title" count as
        ' duplicates. Each repeat after the first adds its own DuplicateKey error.
        Dim seenKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each entry As DRAVOLIOLocalizationStringEntry In snapshot.LocalizedStrings
            If entry Is Nothing Then
                Continue For
            End If
            ' A duplicate key is still checked for text below, so a collision can also show up as
            ' TextMismatch errors for the same key.
            If Not seenKeys.Add(entry.Key) Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                    "DRAVOLIOLocalizationRuntimeOwnership.DuplicateKey",
                    entry.Key,
                    "Localization string keys must be unique so runtime lookup has one owner."))
            End If

            AssertResolvedText(findings, entry.Key, "en-US", entry.EnglishText)
            AssertResolvedText(findings, entry.Key, "de-DE", entry.GermanText)
            ' Both Arabic cultures must resolve to the same ArabicText, so ar-SA is expected to
            ' share the Arabic catalog column with ar-SY.
            AssertResolvedText(findings, entry.Key, "ar-SY", entry.ArabicText)
            AssertResolvedText(findings, entry.Key, "ar-SA", entry.ArabicText)
        Next

        ' This check depends on "Product.Unknown.Key" being absent from the catalog; if it were
        ' present, its catalog text would be returned and FallbackBroken would be reported.
        If Not String.Equals(DRAVOLIOLocalization.ResolveText("Product.Unknown.Key", "de-DE", "Fallback text"), "Fallback text", StringComparison.Ordinal) Then
            findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                "DRAVOLIOLocalizationRuntimeOwnership.FallbackBroken",
                "DRAVOLIOLocalization.ResolveText",
                "Unknown localization keys must return caller fallback text before returning the key."))
        End If
    End Sub

    Private Shared Sub AssertResolvedText(
            findings As IList(Of DRAVOLIOLocalizationRuntimeOwnershipFinding),
            key As String,
            cultureName As String,
            expectedText As String)
        ' The fallback is String.Empty, so for a key the resolver cannot find, the value compared
        ' is whatever ResolveText returns for that empty fallback. The comparison is ordinal, so a
        ' difference only in case or whitespace still counts as a mismatch. The finding's source
        ' is written as "key @ culture", for example "Home.Title @ de-DE".
        Dim actual As String = DRAVOLIOLocalization.ResolveText(key, cultureName, String.Empty)
        If Not String.Equals(actual, expectedText, StringComparison.Ordinal) Then
            findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                "DRAVOLIOLocalizationRuntimeOwnership.TextMismatch",
                key & " @ " & cultureName,
                "Runtime text resolver returned a value different from the catalog-owned localized string."))
        End If
    End Sub

    Private Shared Sub VerifyRtlCultureFacts(findings As IList(Of DRAVOLIOLocalizationRuntimeOwnershipFinding), ByRef probeCount As Integer)
        probeCount += 1
        ' A Nothing result fails both checks below, so a missing Arabic culture produces two
        ' errors, one from each check.
        Dim arabic As DRAVOLIOLocalizationCultureEntry = DRAVOLIOLocalization.ResolveCulture("ar-SY")
        If arabic Is Nothing OrElse Not arabic.IsRightToLeft Then
            findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                "DRAVOLIOLocalizationRuntimeOwnership.RtlCultureMissing",
                "ar-SY",
                "Arabic product culture must resolve as right-to-left."))
        End If
        If arabic Is Nothing OrElse Not arabic.UsesMirroredLayout Then
            findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                "DRAVOLIOLocalizationRuntimeOwnership.MirroredLayoutMissing",
                "ar-SY",
                "Arabic product culture must request mirrored layout facts."))
        End If

        Dim unknown As DRAVOLIOLocalizationCultureEntry = DRAVOLIOLocalization.ResolveCulture("unknown-culture")
        ' The culture name is compared case-insensitively, so "EN-us" passes. A Nothing result
        ' counts as a fallback failure.
        If unknown Is Nothing OrElse Not String.Equals(unknown.CultureName, "en-US", StringComparison.OrdinalIgnoreCase) Then
            findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                "DRAVOLIOLocalizationRuntimeOwnership.CultureFallbackBroken",
                "DRAVOLIOLocalization.ResolveCulture",
                "Unknown cultures must resolve to the English product profile without throwing."))
        End If
    End Sub

    ''' <summary>
    ''' Counts the public static methods declared on DRAVOLIOLocalizationRtl itself. Every name other
    ''' than AttachPage is an error. Overloads of AttachPage each add to the returned count, and a
    ''' type with no such methods returns 0 with no finding.
    ''' </summary>
    Private Shared Function VerifyPublicBoundary(findings As IList(Of DRAVOLIOLocalizationRuntimeOwnershipFinding), ByRef probeCount As Integer) As Integer
        probeCount += 1
        Dim methods As MethodInfo() = GetType(DRAVOLIOLocalizationRtl).GetMethods(BindingFlags.Static Or BindingFlags.Public)
        Dim publicCount As Integer = 0
        For Each method As MethodInfo In methods
            ' IsSpecialName excludes property accessors and operator methods, so a public Shared
            ' property on the gateway is neither counted nor flagged.
            If method Is Nothing OrElse method.IsSpecialName OrElse Not ReferenceEquals(method.DeclaringType, GetType(DRAVOLIOLocalizationRtl)) Then
                Continue For
            End If
            publicCount += 1
            Dim name As String = method.Name
            If Not String.Equals(name, "AttachPage", StringComparison.Ordinal) Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                    "DRAVOLIOLocalizationRuntimeOwnership.PublicBoundaryLeak",
                    "DRAVOLIOLocalizationRtl." & name,
                    "The public Localization / RTL gateway may expose host attachment only; runtime text lookup and catalogs must remain Friend-owned."))
            End If
        Next
        Return publicCount
    End Function

End Class

End Namespace
