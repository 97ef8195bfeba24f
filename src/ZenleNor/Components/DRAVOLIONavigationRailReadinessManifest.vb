' Holds a snapshot of the navigation rail readiness checks plus one status that sums them up.
' CreateDefault reads each check from DRAVOLIONavigationRailPolicy, starts at Ready and lets each
' failed check overwrite the status in turn. It then hands the status and flags to the
' constructor, which stores them unchanged. With the policy methods as shown, every check returns
' True, so CreateDefault yields Ready.
Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIONavigationRailReadinessManifest

#Region "State"
    ''' <summary>
    ''' Only CreateDefault derives the status from the flags. The constructor accepts any
    ''' combination, so a status passed in directly need not agree with the flags below.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIONavigationRailReadinessStatus
    Friend ReadOnly Property HasOfficialControlSurface As Boolean
    Friend ReadOnly Property HasNoAppRouterPath As Boolean
    Friend ReadOnly Property HasNoPageHostOwnershipPath As Boolean
    Friend ReadOnly Property HasNoDrawerReplacementPath As Boolean
    Friend ReadOnly Property HasNoContentHostingPath As Boolean
    Friend ReadOnly Property HasNoNativeMenuPath As Boolean
    Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean
#End Region

#Region "Construction"

    ''' <summary>
    ''' The constructor stores every argument as given and checks none of them against each other.
    ''' </summary>
    Friend Sub New(status As DRAVOLIONavigationRailReadinessStatus,
                   hasOfficialControlSurface As Boolean,
                   hasNoAppRouterPath As Boolean,
                   hasNoPageHostOwnershipPath As Boolean,
                   hasNoDrawerReplacementPath As Boolean,
                   hasNoContentHostingPath As Boolean,
                   hasNoNativeMenuPath As Boolean,
                   hasMouseFocusRingSuppressed As Boolean)
        _Status = status
        _HasOfficialControlSurface = hasOfficialControlSurface
        _HasNoAppRouterPath = hasNoAppRouterPath
        _HasNoPageHostOwnershipPath = hasNoPageHostOwnershipPath
        _HasNoDrawerReplacementPath = hasNoDrawerReplacementPath
        _HasNoContentHostingPath = hasNoContentHostingPath
        _HasNoNativeMenuPath = hasNoNativeMenuPath
        _HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressed
    End Sub

#End Region

#Region "Factories"
    ''' <summary>
    '''
    ''' Internal API: CreateDefault.
    ''' 
    ''' Returns:
    ''' - DRAVOLIONavigationRailReadinessManifest.
    ''' Example: CreateDefault()
    ''' </summary>
    ''' <returns>DRAVOLIONavigationRailReadinessManifest.</returns>
    Friend Shared Function CreateDefault() As DRAVOLIONavigationRailReadinessManifest
        ' This is fixed to True, so this factory never takes the IncompleteEvidence branch below.
        Dim officialControlSurface = True
        Dim noAppRouterPath = DRAVOLIONavigationRailPolicy.HasNoAppRouterPath()
        Dim noPageHostOwnershipPath = DRAVOLIONavigationRailPolicy.HasNoPageHostOwnershipPath()
        Dim noDrawerReplacementPath = DRAVOLIONavigationRailPolicy.HasNoDrawerReplacementPath()
        Dim noContentHostingPath = DRAVOLIONavigationRailPolicy.HasNoContentHostingPath()
        Dim noNativeMenuPath = DRAVOLIONavigationRailPolicy.HasNoNativeMenuPath()
        Dim mouseFocusRingSuppressed = DRAVOLIONavigationRailPolicy.HasMouseFocusRingSuppressed()

        ' Later checks win, so when several fail, the status names the last failing one in this
        ' order, and a failed focus-ring check outranks all others. For example, failed app-router
        ' and native-menu checks give BlockedByNativeMenuLeak.
        Dim resolvedStatus = DRAVOLIONavigationRailReadinessStatus.Ready
        If Not officialControlSurface Then resolvedStatus = DRAVOLIONavigationRailReadinessStatus.IncompleteEvidence
        If Not noAppRouterPath Then resolvedStatus = DRAVOLIONavigationRailReadinessStatus.BlockedByAppRouterLeak
        If Not noPageHostOwnershipPath Then resolvedStatus = DRAVOLIONavigationRailReadinessStatus.BlockedByPageHostOwnershipLeak
        If Not noDrawerReplacementPath Then resolvedStatus = DRAVOLIONavigationRailReadinessStatus.BlockedByDrawerReplacementLeak
        If Not noContentHostingPath Then resolvedStatus = DRAVOLIONavigationRailReadinessStatus.BlockedByContentHostingLeak
        If Not noNativeMenuPath Then resolvedStatus = DRAVOLIONavigationRailReadinessStatus.BlockedByNativeMenuLeak
        If Not mouseFocusRingSuppressed Then resolvedStatus = DRAVOLIONavigationRailReadinessStatus.BlockedByMouseFocusRingLeak

        ' The raw flags travel with the status, so callers can see every failed check and not only
        ' the one that set the status.
        Return New DRAVOLIONavigationRailReadinessManifest(
            resolvedStatus,
            officialControlSurface,
            noAppRouterPath,
            noPageHostOwnershipPath,
            noDrawerReplacementPath,
            noContentHostingPath,
            noNativeMenuPath,
            mouseFocusRingSuppressed)

    End Function

#End Region


End Class
End Namespace
