' Holds the shared normalization, formatting and color rules for a metric card, plus a readiness
' record built from those rules. Incoming title, value, subtitle, trend and suffix text all pass
' through one text cleaner that flattens line breaks, collapses whitespace, trims and truncates.
' Number formatting, sparkline sample filtering and tone-to-color lookup each fall back to a fixed
' default rather than failing. The readiness manifest calls the policy's constant checks and folds
' their results into a single status value.
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

    ''' <summary>
    ''' Static-only holder; the private constructor stops instances, so every member is called
    ''' through the type name.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMetricCardPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Character caps applied after whitespace cleanup; MaxSparklineSamples caps the number of
        ''' kept samples, not characters.
        ''' </summary>
        Friend Const MaxTitleLength As Integer = 96
        Friend Const MaxValueLength As Integer = 64
        Friend Const MaxSubtitleLength As Integer = 160
        Friend Const MaxTrendLength As Integer = 64
        Friend Const MaxSparklineSamples As Integer = 48

        ''' <summary>
        ''' A blank or whitespace-only title becomes "Metric" so the card never shows an empty
        ''' heading.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim text = NormalizeText(value, MaxTitleLength)
            Return If(text.Length = 0, "Metric", text)
        End Function

        ''' <summary>
        ''' Empty value text falls back to "0" rather than an empty string.
        ''' </summary>
        Friend Shared Function NormalizeValueText(value As String) As String
            Dim text = NormalizeText(value, MaxValueLength)
            Return If(text.Length = 0, "0", text)
        End Function

        Friend Shared Function NormalizeSubtitle(value As String) As String
            Return NormalizeText(value, MaxSubtitleLength)
        End Function

        Friend Shared Function NormalizeTrendText(value As String) As String
            Return NormalizeText(value, MaxTrendLength)
        End Function

        ''' <summary>
        ''' Nothing becomes empty, CR/LF pairs and lone CR or LF become spaces, whitespace runs
        ''' collapse, and the result is trimmed before truncation. A maxLength of zero or less
        ''' disables truncation. For example, "  Sales\r\n  Q1 " with a cap of 5 cleans to "Sales
        ''' Q1" and returns "Sales".
        ''' </summary>
        Friend Shared Function NormalizeText(value As String, maxLength As Integer) As String
            Dim sanitized = CollapseSpaces((If(value, String.Empty)).Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")).Trim()
            Dim limit = Math.Max(0, maxLength)
            If limit > 0 AndAlso sanitized.Length > limit Then
                Return sanitized.Substring(0, limit)
            End If
            Return sanitized
        End Function

        ''' <summary>
        ''' Every whitespace character, including tabs, counts as a space, and each run becomes one
        ''' " ". For example, "a\t\t b" returns "a b". Leading and trailing single spaces survive
        ''' here and are removed by the caller's Trim.
        ''' </summary>
        Private Shared Function CollapseSpaces(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Dim builder As New List(Of Char)(value.Length)
            Dim lastWasSpace As Boolean
            For Each c As Char In value
                Dim isSpace = Char.IsWhiteSpace(c)
                If isSpace Then
                    If Not lastWasSpace Then
                        builder.Add(" "c)
                    End If
                Else
                    builder.Add(c)
                End If
                lastWasSpace = isSpace
            Next

            Return New String(builder.ToArray())
        End Function

        ''' <summary>
        ''' Any enum value outside the five named tones, such as an integer cast into the type, maps
        ''' to Info.
        ''' </summary>
        Friend Shared Function NormalizeTone(value As DRAVOLIOToastTone) As DRAVOLIOToastTone
            Select Case value
                Case DRAVOLIOToastTone.Neutral, DRAVOLIOToastTone.Success, DRAVOLIOToastTone.Warning, DRAVOLIOToastTone.Danger, DRAVOLIOToastTone.Info
                    Return value
                Case Else
                    Return DRAVOLIOToastTone.Info
            End Select
        End Function

        ''' <summary>
        ''' The trend shows only when the flag is set and the cleaned text is non-empty, so
        ''' whitespace-only trend text hides it.
        ''' </summary>
        Friend Shared Function NormalizeTrendVisible(showTrend As Boolean, trendText As String) As Boolean
            Return showTrend AndAlso NormalizeTrendText(trendText).Length > 0
        End Function

        ''' <summary>
        ''' Never returns Nothing. NaN and infinite samples are skipped without counting toward the
        ''' cap, and iteration stops once 48 finite samples are kept, so any later items are not
        ''' enumerated.
        ''' </summary>
        Friend Shared Function NormalizeSparklineSamples(samples As IEnumerable(Of Double)) As List(Of Double)
            Dim normalized As New List(Of Double)()
            If samples Is Nothing Then Return normalized

            For Each sample In samples
                If Double.IsNaN(sample) OrElse Double.IsInfinity(sample) Then Continue For
                normalized.Add(sample)
                If normalized.Count >= MaxSparklineSamples Then Exit For
            Next

            Return normalized
        End Function

        ''' <summary>
        ''' Non-finite input renders as 0. Magnitudes of 1000 or more use grouped whole numbers,
        ''' values within 0.001 of a whole number drop decimals, and other values keep up to two
        ''' decimals. For example, 1234.7 with "ms" gives "1,235 ms" in en-US, 12.0004 gives "12",
        ''' and 3.456 gives "3.46".
        ''' </summary>
        Friend Shared Function BuildFormattedValue(value As Double, Optional suffix As String = Nothing) As String
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                value = 0
            End If

            Dim format As String
            If Math.Abs(value) >= 1000 Then
                format = "N0"
            ElseIf Math.Abs(value - Math.Truncate(value)) < 0.001 Then
                format = "0"
            Else
                format = "0.##"
            End If

            Return value.ToString(format, Globalization.CultureInfo.CurrentCulture) & NormalizeSuffix(suffix)
        End Function

        ''' <summary>
        ''' The suffix is capped at 12 characters, and the separating space is added only when
        ''' something remains.
        ''' </summary>
        Friend Shared Function NormalizeSuffix(value As String) As String
            Dim suffix = NormalizeText(value, 12)
            Return If(suffix.Length = 0, String.Empty, " " & suffix)
        End Function

        ''' <summary>
        ''' Any exception from the localization lookup is handed to the silencer and treated as
        ''' left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMetricCardPolicy.ResolveRightToLeft")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Neutral has no semantic case, so it falls through to the brand primary color, as do all
        ''' tones when the semantic theme is absent. The fixed RGB color is used only when there is
        ''' no brand theme either.
        ''' </summary>
        Friend Shared Function ResolveToneColor(ctx As JalriRexContext, tone As DRAVOLIOToastTone) As SkiaSharp.SKColor
            Dim normalizedTone = NormalizeTone(tone)
            If ctx?.SemanticTheme IsNot Nothing Then
                Select Case normalizedTone
                    Case DRAVOLIOToastTone.Success
                        Return ctx.SemanticTheme.Success
                    Case DRAVOLIOToastTone.Warning
                        Return ctx.SemanticTheme.Warning
                    Case DRAVOLIOToastTone.Danger
                        Return ctx.SemanticTheme.Danger
                    Case DRAVOLIOToastTone.Info
                        Return ctx.SemanticTheme.Info
                End Select
            End If
            Return If(ctx?.BrandTheme IsNot Nothing, ctx.BrandTheme.BrandPrimary, New SkiaSharp.SKColor(64, 132, 246))
        End Function

        ''' <summary>
        ''' Title, value and subtitle colors share one pattern: the context's text theme if present,
        ''' otherwise the static palette, each with its own alpha token.
        ''' </summary>
        Friend Shared Function ResolveTitleColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            Return If(ctx?.TextColorTheme IsNot Nothing, ctx.TextColorTheme.SecondaryText.WithAlpha(MetricCardTokens.TitleTextAlpha), Color.Text.Secondary.WithAlpha(MetricCardTokens.TitleTextAlpha))
        End Function

        Friend Shared Function ResolveValueColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            Return If(ctx?.TextColorTheme IsNot Nothing, ctx.TextColorTheme.PrimaryText.WithAlpha(MetricCardTokens.ValueTextAlpha), Color.Text.Primary.WithAlpha(MetricCardTokens.ValueTextAlpha))
        End Function

        Friend Shared Function ResolveSubtitleColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            Return If(ctx?.TextColorTheme IsNot Nothing, ctx.TextColorTheme.SecondaryText.WithAlpha(MetricCardTokens.SubtitleTextAlpha), Color.Text.Secondary.WithAlpha(MetricCardTokens.SubtitleTextAlpha))
        End Function

        ''' <summary>
        ''' These checks are constants that always return True; CreateDefault reads them to derive
        ''' its status.
        ''' </summary>
        Friend Shared Function HasNoMetricStoragePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoAnalyticsCollectionPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoTelemetryRefreshLoop() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoChartEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDashboardCompositionPath() As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' An immutable snapshot of the readiness flags together with the status derived from them.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMetricCardReadinessManifest
        Friend ReadOnly Property HasOfficialControlSurface As Boolean
        Friend ReadOnly Property HasNoMetricStoragePath As Boolean
        Friend ReadOnly Property HasNoAnalyticsCollectionPath As Boolean
        Friend ReadOnly Property HasNoTelemetryRefreshLoop As Boolean
        Friend ReadOnly Property HasNoChartEnginePath As Boolean
        Friend ReadOnly Property HasNoDashboardCompositionPath As Boolean

        ''' <summary>
        ''' Checks run in sequence, so a later failing check overwrites an earlier status. A
        ''' chart-engine block outranks telemetry, analytics and storage blocks, and
        ''' IncompleteEvidence survives only when no block applies. With every input currently True,
        ''' the result is Ready.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOMetricCardReadinessManifest
            Dim officialControlSurface = True
            Dim metricStorage = DRAVOLIOMetricCardPolicy.HasNoMetricStoragePath()
            Dim analyticsCollection = DRAVOLIOMetricCardPolicy.HasNoAnalyticsCollectionPath()
            Dim telemetryRefresh = DRAVOLIOMetricCardPolicy.HasNoTelemetryRefreshLoop()
            Dim chartEngine = DRAVOLIOMetricCardPolicy.HasNoChartEnginePath()
            Dim dashboardComposition = DRAVOLIOMetricCardPolicy.HasNoDashboardCompositionPath()

            Dim status = DRAVOLIOMetricCardReadinessStatus.Ready
            If Not officialControlSurface OrElse Not dashboardComposition Then status = DRAVOLIOMetricCardReadinessStatus.IncompleteEvidence
            If Not metricStorage Then status = DRAVOLIOMetricCardReadinessStatus.BlockedByMetricStorageLeak
            If Not analyticsCollection Then status = DRAVOLIOMetricCardReadinessStatus.BlockedByAnalyticsCollectionLeak
            If Not telemetryRefresh Then status = DRAVOLIOMetricCardReadinessStatus.BlockedByTelemetryRefreshLoop
            If Not chartEngine Then status = DRAVOLIOMetricCardReadinessStatus.BlockedByChartEngineLeak

            Return New DRAVOLIOMetricCardReadinessManifest(status, officialControlSurface, metricStorage, analyticsCollection, telemetryRefresh, chartEngine, dashboardComposition)
        End Function

        Friend ReadOnly Property Status As DRAVOLIOMetricCardReadinessStatus

        ''' <summary>
        ''' Stores its arguments as given without recomputing the status, so a direct caller must
        ''' pass a status that matches the flags.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOMetricCardReadinessStatus, hasOfficialControlSurface As Boolean, hasNoMetricStoragePath As Boolean, hasNoAnalyticsCollectionPath As Boolean, hasNoTelemetryRefreshLoop As Boolean, hasNoChartEnginePath As Boolean, hasNoDashboardCompositionPath As Boolean)
            Me.Status = status
            Me.HasOfficialControlSurface = hasOfficialControlSurface
            Me.HasNoMetricStoragePath = hasNoMetricStoragePath
            Me.HasNoAnalyticsCollectionPath = hasNoAnalyticsCollectionPath
            Me.HasNoTelemetryRefreshLoop = hasNoTelemetryRefreshLoop
            Me.HasNoChartEnginePath = hasNoChartEnginePath
            Me.HasNoDashboardCompositionPath = hasNoDashboardCompositionPath
        End Sub
    End Class
End Namespace
