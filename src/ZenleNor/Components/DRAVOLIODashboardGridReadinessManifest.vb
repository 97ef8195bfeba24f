' Records whether the dashboard grid passes a fixed set of readiness checks: one status value plus
' seven boolean flags, all set once in the constructor. CreateDefault gathers the flags from the
' policy's Has… functions, fixes the surface-route flag to True, and derives the status from the
' flags. IsReady combines the status with every flag, so both must agree before the grid counts as
' ready.
Option Explicit On
Option Strict On

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIODashboardGridReadinessManifest
        ''' <summary>
        ''' Stores the status and flags exactly as given, without checking them against each other.
        ''' A Ready status with a False flag is accepted here, and only IsReady reports such a
        ''' manifest as not ready.
        ''' </summary>
        Friend Sub New(status As DRAVOLIODashboardGridReadinessStatus,
                       officialSurfaceRoute As Boolean,
                       noDataRefreshPath As Boolean,
                       noChartEnginePath As Boolean,
                       noStoragePath As Boolean,
                       noProviderPath As Boolean,
                       noResponsiveShellOwnershipPath As Boolean,
                       mouseFocusRingSuppressed As Boolean)
            Me.Status = status
            Me.OfficialSurfaceRoute = officialSurfaceRoute
            Me.NoDataRefreshPath = noDataRefreshPath
            Me.NoChartEnginePath = noChartEnginePath
            Me.NoStoragePath = noStoragePath
            Me.NoProviderPath = noProviderPath
            Me.NoResponsiveShellOwnershipPath = noResponsiveShellOwnershipPath
            Me.MouseFocusRingSuppressed = mouseFocusRingSuppressed
        End Sub

        Friend ReadOnly Property Status As DRAVOLIODashboardGridReadinessStatus
        Friend ReadOnly Property OfficialSurfaceRoute As Boolean
        Friend ReadOnly Property NoDataRefreshPath As Boolean
        Friend ReadOnly Property NoChartEnginePath As Boolean
        Friend ReadOnly Property NoStoragePath As Boolean
        Friend ReadOnly Property NoProviderPath As Boolean
        Friend ReadOnly Property NoResponsiveShellOwnershipPath As Boolean
        Friend ReadOnly Property MouseFocusRingSuppressed As Boolean

        ''' <summary>
        ''' True only when Status is Ready and all seven flags are True; any single False flag makes
        ''' it False whatever the status says.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIODashboardGridReadinessStatus.Ready AndAlso
                       OfficialSurfaceRoute AndAlso
                       NoDataRefreshPath AndAlso
                       NoChartEnginePath AndAlso
                       NoStoragePath AndAlso
                       NoProviderPath AndAlso
                       NoResponsiveShellOwnershipPath AndAlso
                       MouseFocusRingSuppressed
            End Get
        End Property

        ''' <summary>
        ''' With the current policy answers, every flag is True and the status stays Ready.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIODashboardGridReadinessManifest
            ' The surface-route flag is not asked of the policy; this method always sets it to
            ' True.
            Dim hasOfficialSurfaceRoute = True
            Dim hasNoDataRefreshPath = DRAVOLIODashboardGridPolicy.HasNoDataRefreshPath()
            Dim hasNoChartEnginePath = DRAVOLIODashboardGridPolicy.HasNoChartEnginePath()
            Dim hasNoStoragePath = DRAVOLIODashboardGridPolicy.HasNoStoragePath()
            Dim hasNoProviderPath = DRAVOLIODashboardGridPolicy.HasNoProviderPath()
            Dim hasNoResponsiveShellOwnershipPath = DRAVOLIODashboardGridPolicy.HasNoResponsiveShellOwnershipPath()
            Dim hasMouseFocusRingSuppressed = DRAVOLIODashboardGridPolicy.HasMouseFocusRingSuppressed()
            Dim resolvedStatus = DRAVOLIODashboardGridReadinessStatus.Ready

            ' The checks run in this order and each failure overwrites the status, so the last
            ' failing check wins. If both the storage and provider checks failed, the status would
            ' be BlockedByProviderLeak, and a mouse focus ring failure outranks all the others.
            If Not hasOfficialSurfaceRoute Then resolvedStatus = DRAVOLIODashboardGridReadinessStatus.IncompleteEvidence
            If Not hasNoDataRefreshPath Then resolvedStatus = DRAVOLIODashboardGridReadinessStatus.BlockedByDataRefreshLeak
            If Not hasNoChartEnginePath Then resolvedStatus = DRAVOLIODashboardGridReadinessStatus.BlockedByChartEngineLeak
            If Not hasNoStoragePath Then resolvedStatus = DRAVOLIODashboardGridReadinessStatus.BlockedByStorageLeak
            If Not hasNoProviderPath Then resolvedStatus = DRAVOLIODashboardGridReadinessStatus.BlockedByProviderLeak
            If Not hasNoResponsiveShellOwnershipPath Then resolvedStatus = DRAVOLIODashboardGridReadinessStatus.BlockedByResponsiveShellLeak
            If Not hasMouseFocusRingSuppressed Then resolvedStatus = DRAVOLIODashboardGridReadinessStatus.BlockedByMouseFocusRingLeak

            Return New DRAVOLIODashboardGridReadinessManifest(
                status:=resolvedStatus,
                officialSurfaceRoute:=hasOfficialSurfaceRoute,
                noDataRefreshPath:=hasNoDataRefreshPath,
                noChartEnginePath:=hasNoChartEnginePath,
                noStoragePath:=hasNoStoragePath,
                noProviderPath:=hasNoProviderPath,
                noResponsiveShellOwnershipPath:=hasNoResponsiveShellOwnershipPath,
                mouseFocusRingSuppressed:=hasMouseFocusRingSuppressed)
        End Function
    End Class

End Namespace
