Option Strict On
Option Explicit On

Namespace ZenleNor.Components
    ''' <summary>
    '''     Readiness manifest for the official <see cref="DRAVOLIOKanbanBoard"/> control.
    '''     The manifest records that the board remains a reusable Runtime component with
    '''     ViewModel-owned task choices and no persistence, workflow, provider, or legacy
    '''     collection-control dependency. Platform-level OS drag/drop defaults to disabled.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOKanbanBoardReadinessManifest

        ''' <summary>
        ''' Holds whatever status the constructor is handed; the constructor never recomputes it
        ''' from the flags. Only CreateDefault derives it from them, so a manifest built elsewhere
        ''' can carry a status that disagrees with its booleans.
        ''' </summary>
        Private ReadOnly _Status As DRAVOLIOKanbanBoardReadinessStatus
        ''' <summary>
        ''' This is the only flag phrased positively. False maps to IncompleteEvidence in
        ''' CreateDefault rather than to a Blocked status.
        ''' </summary>
        Private ReadOnly _HasOfficialControlSurface As Boolean
        ''' <summary>
        ''' For each HasNo… flag, True means the path is absent and the check passes. False makes
        ''' CreateDefault pick the matching Blocked status.
        ''' </summary>
        Private ReadOnly _HasNoTaskPersistencePath As Boolean
        Private ReadOnly _HasNoWorkflowEnginePath As Boolean
        Private ReadOnly _HasNoRemoteProviderPath As Boolean
        Private ReadOnly _HasNoOsDragDropRuntimePath As Boolean
        Private ReadOnly _HasNoBackgroundSyncPath As Boolean
        Private ReadOnly _HasNoDataGridOrListViewWrapperPath As Boolean

        ''' <summary>
        ''' Copies each argument into a ReadOnly field without validation. With no setters, an
        ''' instance never changes after construction.
        ''' </summary>
        Friend Sub New(ByVal status As DRAVOLIOKanbanBoardReadinessStatus,
                       ByVal hasOfficialControlSurface As Boolean,
                       ByVal hasNoTaskPersistencePath As Boolean,
                       ByVal hasNoWorkflowEnginePath As Boolean,
                       ByVal hasNoRemoteProviderPath As Boolean,
                       ByVal hasNoOsDragDropRuntimePath As Boolean,
                       ByVal hasNoBackgroundSyncPath As Boolean,
                       ByVal hasNoDataGridOrListViewWrapperPath As Boolean)
            _Status = status
            _HasOfficialControlSurface = hasOfficialControlSurface
            _HasNoTaskPersistencePath = hasNoTaskPersistencePath
            _HasNoWorkflowEnginePath = hasNoWorkflowEnginePath
            _HasNoRemoteProviderPath = hasNoRemoteProviderPath
            _HasNoOsDragDropRuntimePath = hasNoOsDragDropRuntimePath
            _HasNoBackgroundSyncPath = hasNoBackgroundSyncPath
            _HasNoDataGridOrListViewWrapperPath = hasNoDataGridOrListViewWrapperPath
        End Sub

        ''' <summary>
        ''' For a manifest from CreateDefault, this is the result of the override order applied
        ''' there, not a summary of every failed flag. Read the individual flags to see all
        ''' failures.
        ''' </summary>
        Friend ReadOnly Property Status() As DRAVOLIOKanbanBoardReadinessStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property HasOfficialControlSurface() As Boolean
            Get
                Return _HasOfficialControlSurface
            End Get
        End Property

        Friend ReadOnly Property HasNoTaskPersistencePath() As Boolean
            Get
                Return _HasNoTaskPersistencePath
            End Get
        End Property

        Friend ReadOnly Property HasNoWorkflowEnginePath() As Boolean
            Get
                Return _HasNoWorkflowEnginePath
            End Get
        End Property

        Friend ReadOnly Property HasNoRemoteProviderPath() As Boolean
            Get
                Return _HasNoRemoteProviderPath
            End Get
        End Property

        Friend ReadOnly Property HasNoOsDragDropRuntimePath() As Boolean
            Get
                Return _HasNoOsDragDropRuntimePath
            End Get
        End Property

        Friend ReadOnly Property HasNoBackgroundSyncPath() As Boolean
            Get
                Return _HasNoBackgroundSyncPath
            End Get
        End Property

        Friend ReadOnly Property HasNoDataGridOrListViewWrapperPath() As Boolean
            Get
                Return _HasNoDataGridOrListViewWrapperPath
            End Get
        End Property

        ''' <summary>
        ''' Every check here comes from a fixed value, so the default manifest always reports Ready.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOKanbanBoardReadinessManifest
            ' Default posture: component-owned drawing, focus, and board
            ' behavior are represented as explicit booleans.
            Dim hasOfficialControlSurface As Boolean = True
            ' Each policy method is called exactly once, and that same value feeds both the status
            ' decision and the stored flag. This keeps the returned manifest's flags and status
            ' consistent with each other.
            Dim hasNoTaskPersistencePath As Boolean = DRAVOLIOKanbanBoardPolicy.HasNoTaskPersistencePath()
            Dim hasNoWorkflowEnginePath As Boolean = DRAVOLIOKanbanBoardPolicy.HasNoWorkflowEnginePath()
            Dim hasNoRemoteProviderPath As Boolean = DRAVOLIOKanbanBoardPolicy.HasNoRemoteProviderPath()
            Dim hasNoOsDragDropRuntimePath As Boolean = DRAVOLIOKanbanBoardPolicy.HasNoOsDragDropRuntimePath()
            Dim hasNoBackgroundSyncPath As Boolean = DRAVOLIOKanbanBoardPolicy.HasNoBackgroundSyncPath()
            Dim hasNoDataGridOrListViewWrapperPath As Boolean = DRAVOLIOKanbanBoardPolicy.HasNoDataGridOrListViewWrapperPath()

            ' Each failed check overwrites the status. When several fail, the last one in this
            ' order wins, and the DataGrid/ListView check outranks all the others.
            ' IncompleteEvidence only shows when no Blocked check fails. Reordering these blocks
            ' changes which status is reported.
            Dim status As DRAVOLIOKanbanBoardReadinessStatus = DRAVOLIOKanbanBoardReadinessStatus.Ready
            ' Every check runs even after an earlier one fails. For example, if task persistence
            ' and remote provider both fail, status moves from Ready to
            ' BlockedByTaskPersistenceLeak and then to BlockedByRemoteProviderLeak, which is what
            ' gets reported.
            If Not hasOfficialControlSurface Then
                ' hasOfficialControlSurface is the literal True above, so this assignment does not
                ' run in CreateDefault as written.
                status = DRAVOLIOKanbanBoardReadinessStatus.IncompleteEvidence
            End If

            ' Blocked checks start here. Any failure from this point on replaces an earlier
            ' IncompleteEvidence.
            If Not hasNoTaskPersistencePath Then
                status = DRAVOLIOKanbanBoardReadinessStatus.BlockedByTaskPersistenceLeak
            End If

            If Not hasNoWorkflowEnginePath Then
                status = DRAVOLIOKanbanBoardReadinessStatus.BlockedByWorkflowEngineLeak
            End If

            If Not hasNoRemoteProviderPath Then
                status = DRAVOLIOKanbanBoardReadinessStatus.BlockedByRemoteProviderLeak
            End If

            ' This check covers the platform-level OS drag/drop path. If it fails alongside the
            ' task persistence, workflow engine or remote provider checks, its status replaces
            ' theirs, but the background sync and DataGrid/ListView checks can still replace it.
            If Not hasNoOsDragDropRuntimePath Then
                status = DRAVOLIOKanbanBoardReadinessStatus.BlockedByOsDragDropRuntimeLeak
            End If

            If Not hasNoBackgroundSyncPath Then
                status = DRAVOLIOKanbanBoardReadinessStatus.BlockedByBackgroundSyncLeak
            End If

            ' Because this block runs last, its failure is always the one reported whenever it
            ' fails, whatever else failed before it.
            If Not hasNoDataGridOrListViewWrapperPath Then
                status = DRAVOLIOKanbanBoardReadinessStatus.BlockedByDataGridOrListViewWrapperLeak
            End If

            ' Builds a new manifest on every call. The arguments are positional, and the six flags
            ' all share the Boolean type, so swapping two of them compiles without error. Their
            ' order must match the constructor's parameter order.
            Return New DRAVOLIOKanbanBoardReadinessManifest(
                status,
                hasOfficialControlSurface,
                hasNoTaskPersistencePath,
                hasNoWorkflowEnginePath,
                hasNoRemoteProviderPath,
                hasNoOsDragDropRuntimePath,
                hasNoBackgroundSyncPath,
                hasNoDataGridOrListViewWrapperPath)
        End Function

    End Class

End Namespace
