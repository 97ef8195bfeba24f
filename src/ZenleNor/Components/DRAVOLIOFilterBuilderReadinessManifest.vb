Imports System

Namespace ZenleNor.Components
    ''' <summary>
    ''' This holds the readiness status together with each policy check that produced it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilterBuilderReadinessManifest
        ''' <summary>
        ''' Bundles one readiness status for a filter builder with the individual check results
        ''' behind it. The constructor stores whatever it is handed in read-only properties.
        ''' CreateDefault is the usual source: it takes five Has-No results from
        ''' DRAVOLIOFilterBuilderPolicy, sets the control-surface flag itself, folds all six into
        ''' one status, and passes everything to the constructor. Nothing changes after
        ''' construction, so a manifest is a snapshot of the policy answers at the moment it was
        ''' built.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOFilterBuilderReadinessStatus, hasOfficialControlSurface As Boolean, hasNoQueryExecutionPath As Boolean, hasNoSqlOrLinqTranslatorPath As Boolean, hasNoDataBindingEnginePath As Boolean, hasNoProviderSyncPath As Boolean, hasNoDataGridWrapperPath As Boolean)
            Me.Status = status
            Me.HasOfficialControlSurface = hasOfficialControlSurface
            Me.HasNoQueryExecutionPath = hasNoQueryExecutionPath
            Me.HasNoSqlOrLinqTranslatorPath = hasNoSqlOrLinqTranslatorPath
            Me.HasNoDataBindingEnginePath = hasNoDataBindingEnginePath
            Me.HasNoProviderSyncPath = hasNoProviderSyncPath
            Me.HasNoDataGridWrapperPath = hasNoDataGridWrapperPath
        End Sub

        ''' <summary>
        ''' Status is stored exactly as given and is never recomputed from the flags, so a caller
        ''' using the constructor directly can pass a status that disagrees with them.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOFilterBuilderReadinessStatus
        Friend ReadOnly Property HasOfficialControlSurface As Boolean
        Friend ReadOnly Property HasNoQueryExecutionPath As Boolean
        Friend ReadOnly Property HasNoSqlOrLinqTranslatorPath As Boolean
        Friend ReadOnly Property HasNoDataBindingEnginePath As Boolean
        Friend ReadOnly Property HasNoProviderSyncPath As Boolean
        Friend ReadOnly Property HasNoDataGridWrapperPath As Boolean

        Friend Shared Function CreateDefault() As DRAVOLIOFilterBuilderReadinessManifest
            ' This flag is set here rather than asked of the policy, and it is the only input that
            ' can produce IncompleteEvidence.
            Dim hasOfficialControlSurface As Boolean = True
            ' Each Has-No result is True when the policy reports that path absent, so a False
            ' value is what drives a blocked status below.
            Dim hasNoQueryExecutionPath As Boolean = DRAVOLIOFilterBuilderPolicy.HasNoQueryExecutionPath()
            Dim hasNoSqlOrLinqTranslatorPath As Boolean = DRAVOLIOFilterBuilderPolicy.HasNoSqlOrLinqTranslatorPath()
            Dim hasNoDataBindingEnginePath As Boolean = DRAVOLIOFilterBuilderPolicy.HasNoDataBindingEnginePath()
            Dim hasNoProviderSyncPath As Boolean = DRAVOLIOFilterBuilderPolicy.HasNoProviderSyncPath()
            Dim hasNoDataGridWrapperPath As Boolean = DRAVOLIOFilterBuilderPolicy.HasNoDataGridWrapperPath()
            ' Status starts as Ready and each failing check overwrites it. So the last failing
            ' check in this order decides the status, and a data-grid wrapper leak outranks all
            ' the others. IncompleteEvidence survives only if no leak check fails.
            Dim status As DRAVOLIOFilterBuilderReadinessStatus = DRAVOLIOFilterBuilderReadinessStatus.Ready
            If Not hasOfficialControlSurface Then status = DRAVOLIOFilterBuilderReadinessStatus.IncompleteEvidence
            If Not hasNoQueryExecutionPath Then status = DRAVOLIOFilterBuilderReadinessStatus.BlockedByQueryExecutionLeak
            If Not hasNoSqlOrLinqTranslatorPath Then status = DRAVOLIOFilterBuilderReadinessStatus.BlockedBySqlOrLinqTranslatorLeak
            If Not hasNoDataBindingEnginePath Then status = DRAVOLIOFilterBuilderReadinessStatus.BlockedByDataBindingEngineLeak
            If Not hasNoProviderSyncPath Then status = DRAVOLIOFilterBuilderReadinessStatus.BlockedByProviderSyncLeak
            If Not hasNoDataGridWrapperPath Then status = DRAVOLIOFilterBuilderReadinessStatus.BlockedByDataGridWrapperLeak
            ' The manifest keeps every flag even though Status names only one failure: if the
            ' query and provider-sync checks both return False, Status becomes
            ' BlockedByProviderSyncLeak while HasNoQueryExecutionPath stays False.
            Return New DRAVOLIOFilterBuilderReadinessManifest(status, hasOfficialControlSurface, hasNoQueryExecutionPath, hasNoSqlOrLinqTranslatorPath, hasNoDataBindingEnginePath, hasNoProviderSyncPath, hasNoDataGridWrapperPath)
        End Function
    End Class
End Namespace
