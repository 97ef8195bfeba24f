' Builds a fixed readiness report for the app layout. The report holds three evidence flags set
' inline, six guard results from DRAVOLIOAppLayoutPolicy, and a status derived from all of them.
' CreateDefault gathers the flags, picks the status and passes everything to the constructor,
' which stores each value in a read-only property. With the evidence flags and the shown guards
' all True, CreateDefault yields Ready.
Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOAppLayoutReadinessManifest

        Friend Shared Function CreateDefault() As DRAVOLIOAppLayoutReadinessManifest
            Dim hasSurface As Boolean = True
            Dim hasBreakpoints As Boolean = True
            Dim hasRtl As Boolean = True
            Dim hasNoRouterPath As Boolean = DRAVOLIOAppLayoutPolicy.HasNoRouterPath()
            Dim hasNoPageHostOwnershipPath As Boolean = DRAVOLIOAppLayoutPolicy.HasNoPageHostOwnershipPath()
            Dim hasNoChildHostingPath As Boolean = DRAVOLIOAppLayoutPolicy.HasNoChildHostingPath()
            Dim hasNoPersistencePath As Boolean = DRAVOLIOAppLayoutPolicy.HasNoPersistencePath()
            Dim hasNoNativeShellPath As Boolean = DRAVOLIOAppLayoutPolicy.HasNoNativeShellPath()
            Dim hasMouseFocus As Boolean = DRAVOLIOAppLayoutPolicy.HasMouseFocusRingSuppressed()

            ' Status starts as Ready, and missing evidence sets IncompleteEvidence. Each failed
            ' guard after that overwrites it, so any blocked status outranks missing evidence and
            ' the last failing check wins. If both the router and persistence guards failed, the
            ' status would be BlockedByPersistenceLeak.
            Dim status As DRAVOLIOAppLayoutReadinessStatus = DRAVOLIOAppLayoutReadinessStatus.Ready
            If Not hasSurface OrElse Not hasBreakpoints OrElse Not hasRtl Then status = DRAVOLIOAppLayoutReadinessStatus.IncompleteEvidence
            If Not hasNoRouterPath Then status = DRAVOLIOAppLayoutReadinessStatus.BlockedByRouterLeak
            If Not hasNoPageHostOwnershipPath Then status = DRAVOLIOAppLayoutReadinessStatus.BlockedByPageHostOwnershipLeak
            If Not hasNoChildHostingPath Then status = DRAVOLIOAppLayoutReadinessStatus.BlockedByChildHostingLeak
            If Not hasNoPersistencePath Then status = DRAVOLIOAppLayoutReadinessStatus.BlockedByPersistenceLeak
            If Not hasNoNativeShellPath Then status = DRAVOLIOAppLayoutReadinessStatus.BlockedByNativeShellLeak
            If Not hasMouseFocus Then status = DRAVOLIOAppLayoutReadinessStatus.BlockedByMouseFocusRingLeak

            ' The arguments are positional Booleans in the constructor's parameter order, so
            ' swapping two of them would still compile. hasMouseFocus becomes
            ' HasMouseFocusRingSuppressed.
            Return New DRAVOLIOAppLayoutReadinessManifest(
                status,
                hasSurface,
                hasBreakpoints,
                hasRtl,
                hasNoRouterPath,
                hasNoPageHostOwnershipPath,
                hasNoChildHostingPath,
                hasNoPersistencePath,
                hasNoNativeShellPath,
                hasMouseFocus)

        End Function

        ''' <summary>
        ''' Values are stored exactly as given, and status is not rechecked against the flags. A
        ''' manifest built here directly can therefore carry a status that differs from what
        ''' CreateDefault would derive.
        ''' </summary>
        Friend Sub New(
            status As DRAVOLIOAppLayoutReadinessStatus,
            hasOfficialSurface As Boolean,
            hasResponsiveBreakpoints As Boolean,
            hasRtlAwareGeometry As Boolean,
            hasNoRouterPath As Boolean,
            hasNoPageHostOwnershipPath As Boolean,
            hasNoChildHostingPath As Boolean,
            hasNoPersistencePath As Boolean,
            hasNoNativeShellPath As Boolean,
            hasMouseFocusRingSuppressed As Boolean)

            _Status = status
            _HasOfficialSurface = hasOfficialSurface
            _HasResponsiveBreakpoints = hasResponsiveBreakpoints
            _HasRtlAwareGeometry = hasRtlAwareGeometry
            _HasNoRouterPath = hasNoRouterPath
            _HasNoPageHostOwnershipPath = hasNoPageHostOwnershipPath
            _HasNoChildHostingPath = hasNoChildHostingPath
            _HasNoPersistencePath = hasNoPersistencePath
            _HasNoNativeShellPath = hasNoNativeShellPath
            _HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressed

        End Sub

        ''' <summary>
        ''' Every property is set only in the constructor, so a manifest does not change after
        ''' creation.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOAppLayoutReadinessStatus

        Friend ReadOnly Property HasOfficialSurface As Boolean

        Friend ReadOnly Property HasResponsiveBreakpoints As Boolean

        Friend ReadOnly Property HasRtlAwareGeometry As Boolean

        Friend ReadOnly Property HasNoRouterPath As Boolean

        Friend ReadOnly Property HasNoPageHostOwnershipPath As Boolean

        Friend ReadOnly Property HasNoChildHostingPath As Boolean

        Friend ReadOnly Property HasNoPersistencePath As Boolean

        Friend ReadOnly Property HasNoNativeShellPath As Boolean

        Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean

    End Class

End Namespace
