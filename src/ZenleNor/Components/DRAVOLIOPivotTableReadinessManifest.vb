Option Strict On
Option Explicit On

Namespace ZenleNor.Components

    ''' <summary>Readiness gate summary for DRAVOLIOPivotTable.</summary>
    Friend NotInheritable Class DRAVOLIOPivotTableReadinessManifest

        #Region "State"

        ''' <summary>
        ''' Stored exactly as passed to the constructor. The status is not recomputed from the
        ''' flags, so callers must keep it consistent with them.
        ''' </summary>
        Private _Status As DRAVOLIOPivotTableReadinessStatus
        ''' <summary>
        ''' When False, CreateDefault reports IncompleteEvidence unless any gate failure overrides
        ''' it; the constructor itself accepts any value without checking it.
        ''' </summary>
        Private _OfficialSurface As Boolean
        ''' <summary>
        ''' Each No-prefixed field is True when its matching policy check passed; a False value is
        ''' what drives the corresponding Blocked status in CreateDefault.
        ''' </summary>
        Private _NoDatabase As Boolean
        Private _NoQueryEngine As Boolean
        Private _NoExcelEngine As Boolean
        Private _NoOlapEngine As Boolean
        Private _NoProvider As Boolean
        Private _NoDataGridWrapper As Boolean

        #End Region

        #Region "Properties"

        ''' <summary>
        ''' All backing fields are assigned only in the constructor and exposed through getters
        ''' alone, so a manifest does not change after it is built.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOPivotTableReadinessStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property OfficialSurface As Boolean
            Get
                Return _OfficialSurface
            End Get
        End Property

        Friend ReadOnly Property NoDatabase As Boolean
            Get
                Return _NoDatabase
            End Get
        End Property

        Friend ReadOnly Property NoQueryEngine As Boolean
            Get
                Return _NoQueryEngine
            End Get
        End Property

        Friend ReadOnly Property NoExcelEngine As Boolean
            Get
                Return _NoExcelEngine
            End Get
        End Property

        Friend ReadOnly Property NoOlapEngine As Boolean
            Get
                Return _NoOlapEngine
            End Get
        End Property

        Friend ReadOnly Property NoProvider As Boolean
            Get
                Return _NoProvider
            End Get
        End Property

        Friend ReadOnly Property NoDataGridWrapper As Boolean
            Get
                Return _NoDataGridWrapper
            End Get
        End Property

        ''' <summary>
        ''' True only for Ready. Every Blocked status and IncompleteEvidence count as not ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' The comparison reads only the stored status, never the flags, so readiness is
                ' exactly what the creator of the manifest decided.
                Return Status = DRAVOLIOPivotTableReadinessStatus.Ready
            End Get
        End Property

        #End Region

        #Region "Constructor"

        ''' <summary>
        ''' The constructor performs no validation and accepts any combination of status and flags;
        ''' CreateDefault is the path that derives the status from the flags.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOPivotTableReadinessStatus,
                       officialSurface As Boolean,
                       noDatabase As Boolean,
                       noQueryEngine As Boolean,
                       noExcelEngine As Boolean,
                       noOlapEngine As Boolean,
                       noProvider As Boolean,
                       noDataGridWrapper As Boolean)
            _Status = status
            _OfficialSurface = officialSurface
            _NoDatabase = noDatabase
            _NoQueryEngine = noQueryEngine
            _NoExcelEngine = noExcelEngine
            _NoOlapEngine = noOlapEngine
            _NoProvider = noProvider
            _NoDataGridWrapper = noDataGridWrapper
        End Sub

        #End Region

        #Region "Factory"

        ''' <summary>
        ''' With the gates returning True and officialSurface fixed at True, the status built here
        ''' is Ready.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOPivotTableReadinessManifest
            ' Because this is a constant True, the IncompleteEvidence branch below never changes
            ' the status in this method.
            Dim officialSurface As Boolean = True

            ' All six policy gates are queried unconditionally and in this order, so every result
            ' is known even when an earlier gate already fails.
            Dim noDatabase As Boolean = DRAVOLIOPivotTablePolicy.HasNoDatabasePath()
            Dim noQueryEngine As Boolean = DRAVOLIOPivotTablePolicy.HasNoQueryEnginePath()
            Dim noExcelEngine As Boolean = DRAVOLIOPivotTablePolicy.HasNoExcelEnginePath()
            Dim noOlapEngine As Boolean = DRAVOLIOPivotTablePolicy.HasNoOlapEnginePath()
            Dim noProvider As Boolean = DRAVOLIOPivotTablePolicy.HasNoExternalProviderPath()
            Dim noDataGridWrapper As Boolean = DRAVOLIOPivotTablePolicy.HasNoDataGridWrapperPath()

            ' Each failed check overwrites the status, so the last failing check wins. The
            ' priority runs DataGridWrapper, then Provider, Olap, Excel, Query, Database, and
            ' IncompleteEvidence last. Reordering these lines changes which block is reported.
            Dim status As DRAVOLIOPivotTableReadinessStatus = DRAVOLIOPivotTableReadinessStatus.Ready
            ' Worked example: with noDatabase and noProvider both False and the rest True, status
            ' becomes BlockedByDatabaseLeak here, then BlockedByExternalProviderLeak overwrites
            ' it, and that is the status returned.
            If Not officialSurface Then status = DRAVOLIOPivotTableReadinessStatus.IncompleteEvidence
            If Not noDatabase Then status = DRAVOLIOPivotTableReadinessStatus.BlockedByDatabaseLeak
            If Not noQueryEngine Then status = DRAVOLIOPivotTableReadinessStatus.BlockedByQueryEngineLeak
            If Not noExcelEngine Then status = DRAVOLIOPivotTableReadinessStatus.BlockedByExcelEngineLeak
            If Not noOlapEngine Then status = DRAVOLIOPivotTableReadinessStatus.BlockedByOlapEngineLeak
            If Not noProvider Then status = DRAVOLIOPivotTableReadinessStatus.BlockedByExternalProviderLeak
            ' Checked last, so a DataGridWrapper failure is reported whatever other gates failed.
            If Not noDataGridWrapper Then status = DRAVOLIOPivotTableReadinessStatus.BlockedByDataGridWrapperLeak

            ' Every gate result is passed along with the single derived status, so callers can
            ' inspect all failing gates through the flag properties even though Status names only
            ' one of them.
            Return New DRAVOLIOPivotTableReadinessManifest(
                status,
                officialSurface,
                noDatabase,
                noQueryEngine,
                noExcelEngine,
                noOlapEngine,
                noProvider,
                noDataGridWrapper)
        End Function

        #End Region

    End Class

End Namespace
