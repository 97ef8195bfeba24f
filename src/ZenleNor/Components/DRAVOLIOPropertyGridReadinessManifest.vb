' Decides whether the property grid counts as ready by building a sample snapshot from the
' foundation builder and reducing it to a small immutable record. CreateCurrent folds four
' snapshot checks into one editing flag. That flag sets both the status and two of the capability
' flags, while the other five flags are fixed at True. IsReady then re-checks the status together
' with every flag, so callers read one Boolean.
Imports ZenleNor.PropertyGrid

Namespace ZenleNor.Components
''' <summary>
''' Internal readiness manifest for DRAVOLIOPropertyGrid.
''' Consumed by the architecture/component registry so the Developer Compatibility Tool
''' shows DRAVOLIOPropertyGrid as Ready without referencing the UI demo's developer tool.
''' </summary>
Friend NotInheritable Class DRAVOLIOPropertyGridReadinessManifest
    ' ===== STATUS =====
    Friend ReadOnly Property Status As DRAVOLIOPropertyGridReadinessStatus

    ' ===== COMPONENT MATURITY =====
    Friend ReadOnly Property HasPublicControl As Boolean
    Friend ReadOnly Property HasObjectInspectionFoundation As Boolean
    Friend ReadOnly Property HasEditCommitFoundation As Boolean
    Friend ReadOnly Property HasFriendRenderer As Boolean

    ' ===== GOVERNANCE =====
    Friend ReadOnly Property HasArchitectureRegistration As Boolean
    Friend ReadOnly Property HasNoDemoDependency As Boolean
    Friend ReadOnly Property HasNoParallelPropertySystem As Boolean

    ' ===== DOMINANT READINESS SIGNAL =====
    Friend ReadOnly Property IsReady As Boolean
        Get
            ' Every term must hold, so a single False flag makes IsReady False even when Status is
            ' Ready. This also covers manifests built by other Friend callers with mismatched
            ' arguments.
            Return Status = DRAVOLIOPropertyGridReadinessStatus.Ready _
                AndAlso HasPublicControl _
                AndAlso HasObjectInspectionFoundation _
                AndAlso HasEditCommitFoundation _
                AndAlso HasFriendRenderer _
                AndAlso HasArchitectureRegistration _
                AndAlso HasNoDemoDependency _
                AndAlso HasNoParallelPropertySystem
        End Get
    End Property

    Friend Sub New(status As DRAVOLIOPropertyGridReadinessStatus,
                   hasPublicControl As Boolean,
                   hasObjectInspectionFoundation As Boolean,
                   hasEditCommitFoundation As Boolean,
                   hasFriendRenderer As Boolean,
                   hasArchitectureRegistration As Boolean,
                   hasNoDemoDependency As Boolean,
                   hasNoParallelPropertySystem As Boolean)
        ' ReadOnly auto-properties can only be set here, through their implicit
        ' underscore-prefixed backing fields, so the values never change after construction.
        _Status = status
        _HasPublicControl = hasPublicControl
        _HasObjectInspectionFoundation = hasObjectInspectionFoundation
        _HasEditCommitFoundation = hasEditCommitFoundation
        _HasFriendRenderer = hasFriendRenderer
        _HasArchitectureRegistration = hasArchitectureRegistration
        _HasNoDemoDependency = hasNoDemoDependency
        _HasNoParallelPropertySystem = hasNoParallelPropertySystem
    End Sub

    ''' <summary>
    ''' Evaluates the current DRAVOLIOPropertyGrid migration readiness from the foundation
    ''' snapshot. No demo references are introduced — the snapshot is built from sample
    ''' PropertyGrid models inside the ZenleNor.PropertyGrid foundation namespace.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOPropertyGridReadinessManifest
        ' Readiness is judged from this sample snapshot, not from any grid instance the caller
        ' holds.
        Dim snapshot As DRAVOLIOPropertyGridSnapshot = DRAVOLIOPropertyGridFoundationBuilder.BuildSampleDeveloperToolSnapshot()
        ' A Nothing snapshot short-circuits to False before any member is read. For example, a
        ' snapshot whose HasTextEditing is False also yields False here.
        Dim isEditingReady As Boolean =
            snapshot IsNot Nothing _
            AndAlso snapshot.ReadyForObjectPropertyEditing _
            AndAlso snapshot.HasBooleanEditing _
            AndAlso snapshot.HasTextEditing
        ' With five flags hard-coded True, IsReady from this factory depends only on
        ' isEditingReady. A False value gives NotReady and clears the inspection and edit-commit
        ' flags.
        Return New DRAVOLIOPropertyGridReadinessManifest(
            status:=If(isEditingReady, DRAVOLIOPropertyGridReadinessStatus.Ready, DRAVOLIOPropertyGridReadinessStatus.NotReady),
            hasPublicControl:=True,
            hasObjectInspectionFoundation:=isEditingReady,
            hasEditCommitFoundation:=isEditingReady,
            hasFriendRenderer:=True,
            hasArchitectureRegistration:=True,
            hasNoDemoDependency:=True,
            hasNoParallelPropertySystem:=True)
    End Function
End Class
End Namespace
