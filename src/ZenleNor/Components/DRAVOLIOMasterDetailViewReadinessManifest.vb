' Records readiness evidence for the master-detail view as an immutable status plus seven boolean
' checks. CreateDefault gathers the checks from the policy class's constant Has functions and
' derives a status from them. IsReady answers True only when that status is Ready and every check
' also holds.
Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOMasterDetailViewReadinessManifest
        ''' <summary>
        ''' Stores the status and flags as given, without checking that they agree. Because IsReady
        ''' tests both, a Ready status paired with a false flag still reads as not ready.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOMasterDetailViewReadinessStatus,
                       officialSurfaceRoute As Boolean,
                       noDataBindingPath As Boolean,
                       noObjectInspectorPath As Boolean,
                       noStoragePath As Boolean,
                       noProviderPath As Boolean,
                       noRouterPath As Boolean,
                       mouseFocusRingSuppressed As Boolean)
            Me.Status = status
            Me.OfficialSurfaceRoute = officialSurfaceRoute
            Me.NoDataBindingPath = noDataBindingPath
            Me.NoObjectInspectorPath = noObjectInspectorPath
            Me.NoStoragePath = noStoragePath
            Me.NoProviderPath = noProviderPath
            Me.NoRouterPath = noRouterPath
            Me.MouseFocusRingSuppressed = mouseFocusRingSuppressed
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOMasterDetailViewReadinessStatus
        Friend ReadOnly Property OfficialSurfaceRoute As Boolean
        Friend ReadOnly Property NoDataBindingPath As Boolean
        Friend ReadOnly Property NoObjectInspectorPath As Boolean
        Friend ReadOnly Property NoStoragePath As Boolean
        Friend ReadOnly Property NoProviderPath As Boolean
        Friend ReadOnly Property NoRouterPath As Boolean
        Friend ReadOnly Property MouseFocusRingSuppressed As Boolean

        ''' <summary>
        ''' All eight conditions must hold; the first False ends the evaluation.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOMasterDetailViewReadinessStatus.Ready AndAlso
                    OfficialSurfaceRoute AndAlso
                    NoDataBindingPath AndAlso
                    NoObjectInspectorPath AndAlso
                    NoStoragePath AndAlso
                    NoProviderPath AndAlso
                    NoRouterPath AndAlso
                    MouseFocusRingSuppressed
            End Get
        End Property

        ''' <summary>
        ''' Status starts as Ready and each failed check overwrites it, so when several fail, the
        ''' last one listed wins. Failing both the storage and router checks yields
        ''' BlockedByRouterLeak. The surface-route flag is fixed True here, so this method never
        ''' reports IncompleteEvidence.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOMasterDetailViewReadinessManifest
            Dim officialSurfaceRoute = True
            Dim noDataBindingPath = DRAVOLIOMasterDetailViewPolicy.HasNoDataBindingPath()
            Dim noObjectInspectorPath = DRAVOLIOMasterDetailViewPolicy.HasNoObjectInspectorPath()
            Dim noStoragePath = DRAVOLIOMasterDetailViewPolicy.HasNoStoragePath()
            Dim noProviderPath = DRAVOLIOMasterDetailViewPolicy.HasNoProviderPath()
            Dim noRouterPath = DRAVOLIOMasterDetailViewPolicy.HasNoRouterPath()
            Dim mouseFocusRingSuppressed = DRAVOLIOMasterDetailViewPolicy.HasMouseFocusRingSuppressed()
            Dim status = DRAVOLIOMasterDetailViewReadinessStatus.Ready
            If Not officialSurfaceRoute Then status = DRAVOLIOMasterDetailViewReadinessStatus.IncompleteEvidence
            If Not noDataBindingPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByDataBindingLeak
            If Not noObjectInspectorPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByObjectInspectorLeak
            If Not noStoragePath Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByStorageLeak
            If Not noProviderPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByProviderLeak
            If Not noRouterPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByRouterLeak
            If Not mouseFocusRingSuppressed Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByMouseFocusRingLeak
            Return New DRAVOLIOMasterDetailViewReadinessManifest(status, officialSurfaceRoute, noDataBindingPath, noObjectInspectorPath, noStoragePath, noProviderPath, noRouterPath, mouseFocusRingSuppressed)
        End Function

    End Class
End Namespace
