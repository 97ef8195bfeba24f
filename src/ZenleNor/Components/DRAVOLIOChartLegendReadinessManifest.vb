' Records a readiness status for the chart legend together with six boolean checks, and derives an
' overall ready flag from them. CreateDefault collects the checks from the policy functions, picks
' a status from the failing ones and builds an immutable manifest. IsReady then requires the Ready
' status and every flag to be true.
Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOChartLegendReadinessManifest
        Friend Sub New(status As DRAVOLIOChartLegendReadinessStatus,
                   officialLegendSurface As Boolean,
                   hasNoChartRendererPath As Boolean,
                   hasNoAnalyticsPath As Boolean,
                   hasNoProviderPath As Boolean,
                   hasNoStoragePath As Boolean,
                   mouseFocusRingSuppressed As Boolean)
            _Status = status
            _OfficialLegendSurface = officialLegendSurface
            _HasNoChartRendererPath = hasNoChartRendererPath
            _HasNoAnalyticsPath = hasNoAnalyticsPath
            _HasNoProviderPath = hasNoProviderPath
            _HasNoStoragePath = hasNoStoragePath
            _MouseFocusRingSuppressed = mouseFocusRingSuppressed
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOChartLegendReadinessStatus
        Friend ReadOnly Property OfficialLegendSurface As Boolean
        Friend ReadOnly Property HasNoChartRendererPath As Boolean
        Friend ReadOnly Property HasNoAnalyticsPath As Boolean
        Friend ReadOnly Property HasNoProviderPath As Boolean
        Friend ReadOnly Property HasNoStoragePath As Boolean
        Friend ReadOnly Property MouseFocusRingSuppressed As Boolean
        ''' <summary>
        ''' Status alone is not enough: a manifest built directly with Ready but any false flag
        ''' still reports not ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOChartLegendReadinessStatus.Ready AndAlso
                    OfficialLegendSurface AndAlso
                    HasNoChartRendererPath AndAlso
                    HasNoAnalyticsPath AndAlso
                    HasNoProviderPath AndAlso
                    HasNoStoragePath AndAlso
                    MouseFocusRingSuppressed
            End Get
        End Property

        Friend Shared Function CreateDefault() As DRAVOLIOChartLegendReadinessManifest
            Dim officialLegendSurface = True
            Dim hasNoChartRendererPath = DRAVOLIOChartLegendPolicy.HasNoChartRendererPath()
            Dim hasNoAnalyticsPath = DRAVOLIOChartLegendPolicy.HasNoAnalyticsPath()
            Dim hasNoProviderPath = DRAVOLIOChartLegendPolicy.HasNoProviderPath()
            Dim hasNoStoragePath = DRAVOLIOChartLegendPolicy.HasNoStoragePath()
            Dim mouseFocusRingSuppressed = DRAVOLIOChartLegendPolicy.HasMouseFocusRingSuppressed()
            ' Status starts at Ready and each failing check overwrites it, so when several fail
            ' the later check wins. A missing mouse focus-ring suppression outranks every other
            ' cause, and a storage failure outranks provider, analytics and renderer failures.
            Dim status = DRAVOLIOChartLegendReadinessStatus.Ready

            If Not officialLegendSurface Then
                status = DRAVOLIOChartLegendReadinessStatus.IncompleteEvidence
            End If
            If Not hasNoChartRendererPath Then
                status = DRAVOLIOChartLegendReadinessStatus.BlockedByChartRendererLeak
            End If
            If Not hasNoAnalyticsPath Then
                status = DRAVOLIOChartLegendReadinessStatus.BlockedByAnalyticsLeak
            End If
            If Not hasNoProviderPath Then
                status = DRAVOLIOChartLegendReadinessStatus.BlockedByProviderLeak
            End If
            If Not hasNoStoragePath Then
                status = DRAVOLIOChartLegendReadinessStatus.BlockedByStorageLeak
            End If
            If Not mouseFocusRingSuppressed Then
                status = DRAVOLIOChartLegendReadinessStatus.BlockedByMouseFocusRingLeak
            End If

            ' The individual flags are stored with the status so IsReady can check them again and
            ' callers can see which checks failed.
            Return New DRAVOLIOChartLegendReadinessManifest(
            status,
            officialLegendSurface,
            hasNoChartRendererPath,
            hasNoAnalyticsPath,
            hasNoProviderPath,
            hasNoStoragePath,
            mouseFocusRingSuppressed)
        End Function
    End Class
End Namespace
