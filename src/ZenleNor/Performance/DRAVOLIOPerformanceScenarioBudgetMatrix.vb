' Holds fixed warning and maximum limits for each performance scenario kind and serves them from a
' read-only dictionary built once per process. Each budget's constructor normalizes its limits, so
' a warning limit is never negative and each maximum is never below its warning. The matrix fills
' its dictionary from a shared initializer, then copies the values into a shared read-only
' collection. Lookups for a kind with no entry fall back to the Generic budget.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace ZenleNor.Performance

    ''' <summary>
    ''' Immutable set of limits for one scenario; every property is assigned only in the
    ''' constructor.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceScenarioBudget

        ''' <summary>
        ''' A null name becomes empty. Each warning limit is clamped at zero, and each paired
        ''' maximum is raised to at least that clamped warning. For example, warning -3 with maximum
        ''' 5 gives 0 and 5, while warning 10 with maximum 4 gives 10 and 10.
        ''' </summary>
        Friend Sub New(kind As DRAVOLIOPerformanceScenarioKind, name As String,
                       warningInvalidationRequests As Long, maximumInvalidationRequests As Long,
                       warningConsumerPressureEvents As Long, maximumConsumerPressureEvents As Long,
                       warningCacheMisses As Long, maximumCacheMisses As Long,
                       warningSchedulerPosts As Long, maximumSchedulerPosts As Long,
                       maximumSlowFrames As Long, maximumSlowRenderStages As Long,
                       maximumMotionSlowAdvances As Long, maximumAsyncFailures As Long)
            _Kind = kind
            _Name = If(name, String.Empty)
            _WarningInvalidationRequests = Math.Max(0, warningInvalidationRequests)
            ' This compares against the already clamped field rather than the argument, so the
            ' maximum is also never negative; the warning must therefore be assigned first.
            _MaximumInvalidationRequests = Math.Max(_WarningInvalidationRequests, maximumInvalidationRequests)
            _WarningConsumerPressureEvents = Math.Max(0, warningConsumerPressureEvents)
            _MaximumConsumerPressureEvents = Math.Max(_WarningConsumerPressureEvents, maximumConsumerPressureEvents)
            _WarningCacheMisses = Math.Max(0, warningCacheMisses)
            _MaximumCacheMisses = Math.Max(_WarningCacheMisses, maximumCacheMisses)
            _WarningSchedulerPosts = Math.Max(0, warningSchedulerPosts)
            _MaximumSchedulerPosts = Math.Max(_WarningSchedulerPosts, maximumSchedulerPosts)
            ' These four counters have only a maximum, with no warning tier, and are clamped at
            ' zero.
            _MaximumSlowFrames = Math.Max(0, maximumSlowFrames)
            _MaximumSlowRenderStages = Math.Max(0, maximumSlowRenderStages)
            _MaximumMotionSlowAdvances = Math.Max(0, maximumMotionSlowAdvances)
            _MaximumAsyncFailures = Math.Max(0, maximumAsyncFailures)
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOPerformanceScenarioKind

        Friend ReadOnly Property Name As String

        Friend ReadOnly Property WarningInvalidationRequests As Long

        Friend ReadOnly Property MaximumInvalidationRequests As Long

        Friend ReadOnly Property WarningConsumerPressureEvents As Long

        Friend ReadOnly Property MaximumConsumerPressureEvents As Long

        Friend ReadOnly Property WarningCacheMisses As Long

        Friend ReadOnly Property MaximumCacheMisses As Long

        Friend ReadOnly Property WarningSchedulerPosts As Long

        Friend ReadOnly Property MaximumSchedulerPosts As Long

        Friend ReadOnly Property MaximumSlowFrames As Long

        Friend ReadOnly Property MaximumSlowRenderStages As Long

        Friend ReadOnly Property MaximumMotionSlowAdvances As Long

        Friend ReadOnly Property MaximumAsyncFailures As Long

    End Class

    Friend NotInheritable Class DRAVOLIOPerformanceScenarioBudgetMatrix

        ''' <summary>
        ''' Shared initializer, so CreateBudgetDictionary runs once, when the class is first
        ''' initialized.
        ''' </summary>
        Private Shared ReadOnly s_budgets As IReadOnlyDictionary(Of DRAVOLIOPerformanceScenarioKind, DRAVOLIOPerformanceScenarioBudget) =
            CreateBudgetDictionary()
        ''' <summary>
        ''' Depends on s_budgets being initialized first. Shared field initializers run in
        ''' declaration order, so moving this line above s_budgets would make it read Nothing.
        ''' </summary>
        Private Shared ReadOnly s_allBudgets As IReadOnlyCollection(Of DRAVOLIOPerformanceScenarioBudget) =
            New List(Of DRAVOLIOPerformanceScenarioBudget)(s_budgets.Values).AsReadOnly()

        ''' <summary>
        ''' Private constructor; the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' An unknown kind returns the Generic budget instead of failing. The fallback works only
        ''' because CreateBudgetDictionary adds a Generic entry; without it, the indexer would throw
        ''' KeyNotFoundException.
        ''' </summary>
        Friend Shared Function GetBudget(kind As DRAVOLIOPerformanceScenarioKind) As DRAVOLIOPerformanceScenarioBudget
            Dim budget As DRAVOLIOPerformanceScenarioBudget = Nothing
            If s_budgets.TryGetValue(kind, budget) Then
                Return budget
            End If
            Return s_budgets(DRAVOLIOPerformanceScenarioKind.Generic)
        End Function

        ''' <summary>
        ''' Returns the same shared read-only collection on every call, so callers cannot add or
        ''' remove budgets.
        ''' </summary>
        Friend Shared Function GetBudgets() As IReadOnlyCollection(Of DRAVOLIOPerformanceScenarioBudget)
            Return s_allBudgets
        End Function

        ''' <summary>
        ''' Each budget lists warning and maximum pairs in this order: invalidation requests,
        ''' consumer pressure events, cache misses and scheduler posts. Then come the maxima for
        ''' slow frames, slow render stages, motion slow advances and async failures. For example,
        ''' TileBox selection passes 4 and 14 for invalidation requests.
        ''' </summary>
        Private Shared Function CreateBudgetDictionary() As IReadOnlyDictionary(Of DRAVOLIOPerformanceScenarioKind, DRAVOLIOPerformanceScenarioBudget)
            Dim budgets As New Dictionary(Of DRAVOLIOPerformanceScenarioKind, DRAVOLIOPerformanceScenarioBudget)()
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.Generic, "Generic runtime pressure",
                12, 48,
                24, 96,
                12, 48,
                6, 20,
                0, 0, 0, 0))
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.TileBoxSelection, "TileBox selection",
                4, 14,
                8, 28,
                2, 8,
                2, 8,
                0, 0, 0, 0))
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.TileBoxScroll, "TileBox scroll",
                8, 28,
                14, 48,
                4, 16,
                3, 12,
                0, 0, 0, 0))
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.DropDownOpen, "DropDown open",
                6, 20,
                12, 42,
                4, 14,
                3, 12,
                0, 0, 0, 0))
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.ComboBoxScroll, "ComboBox scroll",
                8, 28,
                16, 54,
                4, 16,
                4, 14,
                0, 0, 0, 0))
            ' DataGrid scroll, FileExplorer load and Virtualization jump allow one slow render
            ' stage; every other entry here allows none of the four maxima-only counters.
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.DataGridScroll, "DataGrid scroll",
                12, 42,
                24, 82,
                8, 28,
                5, 18,
                0, 1, 0, 0))
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.TextInputTyping, "TextInput typing",
                6, 22,
                12, 42,
                3, 12,
                3, 10,
                0, 0, 0, 0))
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.FileExplorerLoad, "FileExplorer load",
                10, 36,
                20, 70,
                16, 54,
                5, 18,
                0, 1, 0, 0))
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.VirtualizationJump, "Virtualization jump",
                10, 34,
                18, 62,
                8, 26,
                4, 14,
                0, 1, 0, 0))
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.TopBarMenuMorph, "TopBar menu morph",
                6, 22,
                14, 46,
                3, 12,
                4, 14,
                0, 0, 0, 0))
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.MotionTransition, "Motion transition",
                8, 30,
                18, 66,
                3, 12,
                5, 18,
                0, 0, 0, 0))
            AddBudget(budgets, New DRAVOLIOPerformanceScenarioBudget(
                DRAVOLIOPerformanceScenarioKind.ThemeSwitch, "Theme switch",
                6, 22,
                12, 44,
                4, 14,
                4, 14,
                0, 0, 0, 0))
            ' Only this wrapper escapes the function, so the underlying Dictionary cannot be
            ' changed after construction.
            Return New ReadOnlyDictionary(Of DRAVOLIOPerformanceScenarioKind, DRAVOLIOPerformanceScenarioBudget)(budgets)
        End Function

        ''' <summary>
        ''' Assigning through the indexer means a second budget with the same Kind replaces the
        ''' earlier one instead of throwing, as Add would.
        ''' </summary>
        Private Shared Sub AddBudget(budgets As IDictionary(Of DRAVOLIOPerformanceScenarioKind, DRAVOLIOPerformanceScenarioBudget),
                                     budget As DRAVOLIOPerformanceScenarioBudget)
            budgets(budget.Kind) = budget
        End Sub

    End Class

End Namespace
