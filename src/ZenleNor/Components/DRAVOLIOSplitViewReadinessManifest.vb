Option Strict On
Option Explicit On

Namespace ZenleNor.Components
    ''' <summary>
    ''' Immutable snapshot of readiness flags together with a single summary status.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSplitViewReadinessManifest
        ''' <summary>
        ''' Status is the one summary value, but the constructor stores it as given, so it is
        ''' derived from the flags only when the manifest comes from CreateDefault.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOSplitViewReadinessStatus
        ''' <summary>
        ''' The first three flags are evidence flags: in CreateDefault, a False value among them
        ''' leads to IncompleteEvidence rather than to a Blocked status.
        ''' </summary>
        Friend ReadOnly Property HasOfficialSurface As Boolean
        Friend ReadOnly Property HasBoundedRatios As Boolean
        Friend ReadOnly Property HasRtlAwareGeometry As Boolean
        ''' <summary>
        ''' This flag and the five after it are leak checks; in CreateDefault, each False value maps
        ''' to its own Blocked status, and any of those replaces IncompleteEvidence.
        ''' </summary>
        Friend ReadOnly Property HasNoDockLayoutEnginePath As Boolean
        Friend ReadOnly Property HasNoChildHostingPath As Boolean
        Friend ReadOnly Property HasNoShellRouterPath As Boolean
        Friend ReadOnly Property HasNoPersistencePath As Boolean
        Friend ReadOnly Property HasNoNativePanelPath As Boolean
        ''' <summary>
        ''' In CreateDefault, False here always ends as BlockedByMouseFocusRingLeak, whatever the
        ''' other flags hold, because this check runs last.
        ''' </summary>
        Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean

        ''' <summary>
        ''' Values are stored exactly as given. Status is not recomputed from the flags here.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOSplitViewReadinessStatus,
                         hasOfficialSurface As Boolean,
                         hasBoundedRatios As Boolean,
                         hasRtlAwareGeometry As Boolean,
                         hasNoDockLayoutEnginePath As Boolean,
                         hasNoChildHostingPath As Boolean,
                         hasNoShellRouterPath As Boolean,
                         hasNoPersistencePath As Boolean,
                         hasNoNativePanelPath As Boolean,
                         hasMouseFocusRingSuppressed As Boolean)
            ' The properties are read-only auto-properties, so they can be set only here, and the
            ' snapshot cannot change after construction.
            Me.Status = status
            Me.HasOfficialSurface = hasOfficialSurface
            Me.HasBoundedRatios = hasBoundedRatios
            Me.HasRtlAwareGeometry = hasRtlAwareGeometry
            Me.HasNoDockLayoutEnginePath = hasNoDockLayoutEnginePath
            Me.HasNoChildHostingPath = hasNoChildHostingPath
            Me.HasNoShellRouterPath = hasNoShellRouterPath
            Me.HasNoPersistencePath = hasNoPersistencePath
            Me.HasNoNativePanelPath = hasNoNativePanelPath
            Me.HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressed
        End Sub

        ''' <summary>
        ''' Gathers each flag once, derives status from those same values, and passes both to the
        ''' constructor, so the stored status and flags agree.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOSplitViewReadinessManifest
            ' With the policy flags shown, every input is True, so CreateDefault yields Ready.
            Dim hasOfficialSurface = True
            Dim hasBoundedRatios = True
            Dim hasRtlAwareGeometry = True
            ' Each policy result is read once into a local, so the value stored in the manifest is
            ' the same one used to derive status.
            Dim hasNoDockLayoutEnginePath = DRAVOLIOSplitViewPolicy.HasNoDockLayoutEnginePath()
            Dim hasNoChildHostingPath = DRAVOLIOSplitViewPolicy.HasNoChildHostingPath()
            Dim hasNoShellRouterPath = DRAVOLIOSplitViewPolicy.HasNoShellRouterPath()
            Dim hasNoPersistencePath = DRAVOLIOSplitViewPolicy.HasNoPersistencePath()
            Dim hasNoNativePanelPath = DRAVOLIOSplitViewPolicy.HasNoNativePanelPath()
            Dim hasMouseFocusRingSuppressed = DRAVOLIOSplitViewPolicy.HasMouseFocusRingSuppressed()
            ' Ready stays the result only if none of the branches below assigns status.
            Dim status = DRAVOLIOSplitViewReadinessStatus.Ready

            ' IncompleteEvidence is only provisional: any failing block check below overwrites it.
            If Not (hasOfficialSurface AndAlso hasBoundedRatios AndAlso hasRtlAwareGeometry) Then
                ' For example, if hasBoundedRatios is False and every leak flag is True, no later
                ' branch runs and IncompleteEvidence is returned.
                status = DRAVOLIOSplitViewReadinessStatus.IncompleteEvidence
            End If
            ' The order matters because every failing check overwrites status, so the last one
            ' wins. A mouse focus ring leak therefore outranks all others when several fail.
            If Not hasNoDockLayoutEnginePath Then status = DRAVOLIOSplitViewReadinessStatus.BlockedByDockEngineLeak
            If Not hasNoChildHostingPath Then status = DRAVOLIOSplitViewReadinessStatus.BlockedByChildHostingLeak
            If Not hasNoShellRouterPath Then status = DRAVOLIOSplitViewReadinessStatus.BlockedByShellRouterLeak
            If Not hasNoPersistencePath Then status = DRAVOLIOSplitViewReadinessStatus.BlockedByPersistenceLeak
            If Not hasNoNativePanelPath Then status = DRAVOLIOSplitViewReadinessStatus.BlockedByNativePanelLeak
            If Not hasMouseFocusRingSuppressed Then status = DRAVOLIOSplitViewReadinessStatus.BlockedByMouseFocusRingLeak

            ' All flags are kept next to the status, so a caller can still see every failing check
            ' even though status names only the last one.
            Return New DRAVOLIOSplitViewReadinessManifest(
                status,
                hasOfficialSurface,
                hasBoundedRatios,
                hasRtlAwareGeometry,
                hasNoDockLayoutEnginePath,
                hasNoChildHostingPath,
                hasNoShellRouterPath,
                hasNoPersistencePath,
                hasNoNativePanelPath,
                hasMouseFocusRingSuppressed)
        End Function
    End Class
End Namespace
