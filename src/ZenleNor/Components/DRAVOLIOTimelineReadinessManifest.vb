' Records whether the timeline component meets a set of readiness conditions, as one status plus
' eight boolean flags fixed at construction. The constructor is private, and CreateCurrent is the
' member that builds an instance. IsReady reduces the record to one answer that holds only when
' the status is Ready and every flag is True. Two flags are read from DRAVOLIOTimelineVisualPolicy
' when CreateCurrent runs, so that class's properties directly decide readiness.
Namespace ZenleNor.Components
    ''' <summary>
    ''' سجل جاهزية المكون داخل المنصة.
    ''' يوفر فحصًا خفيفًا للسطح العام والربط المعماري والمسار الموحد بلا كسر للحزمة العامة.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTimelineReadinessManifest
        ''' <summary>
        ''' Stores each argument as given with no checks, so consistency depends on the values
        ''' CreateCurrent passes.
        ''' </summary>
        Private Sub New(status As DRAVOLIOTimelineReadinessStatus,
                        hasPublicControlSurface As Boolean,
                        hasArchitectureRegistration As Boolean,
                        hasApplicationFactoryRoute As Boolean,
                        hasVisualPolicy As Boolean,
                        hasKeyboardSelectionPolicy As Boolean,
                        hasLargeListCeiling As Boolean,
                        hasNoParallelHistoryPath As Boolean,
                        hasNoRunnerOrSchedulerPath As Boolean)
            _Status = status
            _HasPublicControlSurface = hasPublicControlSurface
            _HasArchitectureRegistration = hasArchitectureRegistration
            _HasApplicationFactoryRoute = hasApplicationFactoryRoute
            _HasVisualPolicy = hasVisualPolicy
            _HasKeyboardSelectionPolicy = hasKeyboardSelectionPolicy
            _HasLargeListCeiling = hasLargeListCeiling
            _HasNoParallelHistoryPath = hasNoParallelHistoryPath
            _HasNoRunnerOrSchedulerPath = hasNoRunnerOrSchedulerPath
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOTimelineReadinessStatus
        Friend ReadOnly Property HasPublicControlSurface As Boolean
        Friend ReadOnly Property HasArchitectureRegistration As Boolean
        Friend ReadOnly Property HasApplicationFactoryRoute As Boolean
        Friend ReadOnly Property HasVisualPolicy As Boolean
        Friend ReadOnly Property HasKeyboardSelectionPolicy As Boolean
        Friend ReadOnly Property HasLargeListCeiling As Boolean
        Friend ReadOnly Property HasNoParallelHistoryPath As Boolean
        Friend ReadOnly Property HasNoRunnerOrSchedulerPath As Boolean

        ''' <summary>
        ''' The status is checked first, and any single False flag makes the result False. A new
        ''' flag added to the manifest has no effect on readiness unless it is also added to this
        ''' chain.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOTimelineReadinessStatus.Ready AndAlso
                    HasPublicControlSurface AndAlso
                    HasArchitectureRegistration AndAlso
                    HasApplicationFactoryRoute AndAlso
                    HasVisualPolicy AndAlso
                    HasKeyboardSelectionPolicy AndAlso
                    HasLargeListCeiling AndAlso
                    HasNoParallelHistoryPath AndAlso
                    HasNoRunnerOrSchedulerPath
            End Get
        End Property

        ''' <summary>
        ''' Six flags are fixed at True here. The last two come from DRAVOLIOTimelineVisualPolicy, so
        ''' changing those properties to False changes IsReady.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOTimelineReadinessManifest
            ' The arguments are positional and must follow the constructor's order: status,
            ' surface, registration, factory route, visual policy, keyboard selection, large-list
            ' ceiling, then the two policy-derived flags. A swap among the True literals changes
            ' nothing today, but it would once any of them became a computed value.
            Return New DRAVOLIOTimelineReadinessManifest(
                DRAVOLIOTimelineReadinessStatus.Ready,
                True,
                True,
                True,
                True,
                True,
                True,
                DRAVOLIOTimelineVisualPolicy.HasNoParallelHistoryPath,
                DRAVOLIOTimelineVisualPolicy.HasNoRunnerOrSchedulerPath)
        End Function
    End Class
End Namespace
