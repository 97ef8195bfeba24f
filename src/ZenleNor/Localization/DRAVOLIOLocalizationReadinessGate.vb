' Builds a localization snapshot and checks it against fixed readiness rules, turning each failed
' rule into a finding. It then packs the snapshot's counts and all findings into a report. Every
' rule is evaluated independently, so one call can report several errors at once. Only strong text
' expansion is a warning; every other rule raises an error. The report, not this class, derives
' overall readiness from the findings and counts.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Globalization
Imports System.Linq

Namespace ZenleNor.Localization

    Friend NotInheritable Class DRAVOLIOLocalizationReadinessGate

        Private Sub New()

        End Sub

        Friend Shared Function Evaluate() As DRAVOLIOLocalizationReadinessReport
            ' The snapshot is built afresh on each call; nothing is kept between evaluations.
            Dim snapshot As DRAVOLIOLocalizationSnapshot = DRAVOLIOLocalizationSnapshotBuilder.Build()
            Dim findings As New List(Of DRAVOLIOLocalizationReadinessFinding)()

            ' Any mismatch counts as an error, whether the snapshot's version is older or newer.
            If snapshot.ContractVersion <> DRAVOLIOLocalizationContractVersion.Current Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.ContractVersion", "Localization snapshot contract version is not current.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            ' Only the count is checked here; the presence of a right-to-left and a mirrored
            ' culture is judged by the separate rules below.
            If snapshot.CultureCount < 3 Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.CultureCoverage", "Phase 6 requires English, German, and Arabic culture profiles.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            If Not snapshot.HasRightToLeftCulture Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.MissingRtlCulture", "Phase 6 requires at least one RTL culture profile.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            If Not snapshot.HasMirroredLayoutCulture Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.MissingMirroredLayout", "Phase 6 requires a culture profile that requests mirrored layout.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            If snapshot.LocalizedStringCount < 3 Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.StringCoverage", "Phase 6 requires localizable product string samples.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            ' A null entry is treated the same as an incomplete one. An empty list passes this
            ' rule and is caught only by the count rule above.
            If snapshot.LocalizedStrings.Any(Function(entry) entry Is Nothing OrElse Not entry.IsComplete) Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.IncompleteStrings", "All Phase 6 sample strings must contain English, German, and Arabic text.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            ' Fewer samples than cultures, or any null or incomplete sample, raises the single
            ' FormatSamples finding; extra samples are allowed.
            If snapshot.FormatSampleCount < snapshot.CultureCount OrElse
               snapshot.FormatSamples.Any(Function(sample) sample Is Nothing OrElse Not sample.IsComplete) Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.FormatSamples", "Every supported culture requires number, currency, percent, and date preview samples.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            Dim maxExpansion As Double = 0R
            ' Max throws on an empty sequence, so this guard leaves the ratio at 0 when there are
            ' no expansion samples, and 0 never triggers the warning.
            If snapshot.ExpansionSamples.Count > 0 Then
                maxExpansion = snapshot.ExpansionSamples.Max(Function(sample) sample.ExpansionRatio)
            End If

            ' The threshold is inclusive: a largest ratio of exactly 1.8 already raises the
            ' warning, while 1.79 does not.
            If maxExpansion >= 1.8R Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.TextExpansionPressure", "At least one localized sample expands strongly and must be hosted by flexible layouts.", DRAVOLIOLocalizationReadinessSeverity.Warning))
            End If

            If CultureInfo.CurrentCulture Is Nothing OrElse CultureInfo.CurrentUICulture Is Nothing Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.CultureRuntimeUnavailable", "Current culture runtime facts are unavailable.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            ' The findings list is handed over as is; the report copies it, so later changes to
            ' this list would not reach the report.
            Return New DRAVOLIOLocalizationReadinessReport(
                snapshot.CultureCount,
                snapshot.LocalizedStringCount,
                snapshot.FormatSampleCount,
                snapshot.ExpansionSampleCount,
                snapshot.HasRightToLeftCulture,
                snapshot.HasMirroredLayoutCulture,
                findings)
        End Function

    End Class

End Namespace
